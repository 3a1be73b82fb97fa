' Renders a searchable, sortable, paged list of pro-forma sales invoices, driven entirely by the
' azione request value. A first request with no azione lays out only three empty DIV containers
' and a script that posts back with azione=showtable. Every later request comes through
' AjaxExecute and rebuilds the toolbar, title banner, search and sort header, result rows and
' pager. List state (filters, sort, current and total page, container ids, modalita) lives only in
' the request: GeneraUrl writes it into every button URL and InizializzaValori reads it back.
' TableBody recounts TotalPage, so anything depending on the page count is built after it.
Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniVocabolari
Imports PWKernel.FunzioniCommesse
Imports PWKernel.FunzioniArticoli
Imports PWKernel.FunzioniPartitario


''' <summary>
''' State is shared through the private fields below. Page_Load fills Login, Utility and the three
''' configuration dictionaries, InizializzaValori fills the rest, and every builder method reads
''' them. All of them are refilled on each request from the session and the request values.
''' </summary>
Public Class RicercaFattureProforma
    Inherits System.Web.UI.UserControl
    Private Utility As TelnoVan.TelnoVan
    Private Language As Dictionary(Of String, String)
    Private ListaFunzioni As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Read from the session item PWLOGIN in Page_Load. Its SessionID is compared with the
    ''' USERINUSE column to tell rows locked by this session from rows locked by others. Its Azienda
    ''' is placed in every query and picker filter as the DITTA condition.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniDocumentale As PWKernel.FunzioniDocumentale
    ''' <summary>
    ''' Rows per page: 20 unless the RIGHEPERPAGINA function value overrides it. TableBody uses the
    ''' same value for the SQL page slice and as the divisor of the record count, so the pager and
    ''' the slice agree.
    ''' </summary>
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' Starts from the totalpage request value, which PageForward, PageEnd and PageGo clamp
    ''' against. TableBody then overwrites it with the recounted value, so URLs built before
    ''' TableBody carry the request value and URLs built after it carry the recount.
    ''' </summary>
    Private TotalPage As Integer
    ''' <summary>
    ''' One-based page to show. A paging action adjusts it before StampaCorpo runs, TableBody uses
    ''' it for the SQL slice, and GeneraUrl writes it back into URLs as actualpage.
    ''' </summary>
    Private ActualPage As Integer
    ''' <summary>
    ''' Sort column as shown by the header arrows. CreaStringOrder re-reads the request and uses
    ''' this field only when the request carries no column and a default is configured.
    ''' </summary>
    Private Ord_Dettaglio As String
    ''' <summary>
    ''' Sort direction, expected as crescente or decrescente; the header arrows and the ORDER BY
    ''' both depend on these two words.
    ''' </summary>
    Private Ord_Verso As String
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Fixed at 2 and applied to both money columns of every result row.
    ''' </summary>
    Private NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Number of options shown by each PopupRicerca picker in the search row, 4 unless
    ''' RIGHEXAUTOCOMPLETAMENTO sets it.
    ''' </summary>
    Private NumeroRigheAutocompletamento As Integer
    ''' <summary>
    ''' Text returned for the sales invoice document authorisation. The code only tests whether it
    ''' contains FATTURAPROFORMA. That single test adds the send-state column to the header, the
    ''' search row and every result row together, and narrows the intestatario column by 2 percent.
    ''' </summary>
    Private ListaTipiDocAutorizzati As String

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ID = "RicercaFattureProforma"
    End Sub


    ''' <summary>
    ''' Loads the session login and configuration, then dispatches on azione. Empty builds only the
    ''' container shell. The five paging actions move ActualPage and redraw. Any other value, such
    ''' as showtable from the shell script or the search and sort buttons, redraws after the two
    ''' unlock calls. An exception anywhere is logged, and whatever was added before it still
    ''' renders.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Inizializzo le librerie
        Login = Session.Item("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)


        Try
            ' Maps label keys to translated texts. Most lookups below test ContainsKey and fall
            ' back to the key itself. The few that index the dictionary directly throw when a key
            ' is missing.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")
            ' Both lists are chosen by the app request value. The code reads sort defaults, page
            ' size, the authorised-only switch and the double-click mode from ListaFunzioni. It
            ' reads decimals, autocomplete rows, pro-forma creation and the alternative address
            ' switch from ListaParametri.
            ListaFunzioni = Utility.GetFunctions(Request.Item("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request.Item("app"), "", True)

            ' Must run before the dispatch. It creates the FunzioniFattureVendita instance that
            ' the default branch calls, and it sets the page and sort fields that the paging
            ' branches change.
            InizializzaValori()

            ' Appending "" turns a missing azione into an empty string, so the very first request
            ' lands in the shell branch.
            Select Case Request.Item("azione") & ""
                ' No data is queried on this path. The script emitted by CreaContainer immediately
                ' requests azione=showtable, which falls into Case Else and draws the list.
                Case ""
                    'Creo la struttura della pagina
                    CreaContainer()
                Case "pagebackward"
                    ' Each paging branch changes only ActualPage. StampaCorpo then queries that
                    ' page and recounts the total inside TableBody.
                    PageBackward()
                    StampaCorpo()
                Case "pageforward"
                    PageForward()
                    StampaCorpo()
                Case "pagego"
                    PageGo()
                    StampaCorpo()
                Case "pagestart"
                    PageStart()
                    StampaCorpo()
                Case "pageend"
                    PageEnd()
                    StampaCorpo()
                Case Else
                    ' These calls run before StampaCorpo, so any change they make to record lock
                    ' state is already in place when TableBody reads the INUSE and USERINUSE
                    ' columns.
                    FunzioniFattureVendita.SbloccaRecordFattureInTransito(False, "SessionID")
                    FunzioniFattureVendita.SbloccaRecordFattureVendita(False, Login.SessionID)
                    StampaCorpo()
                    ' The outcome (ok_, er_ key) of the action of page 10 that reopened the list.
                    If (Request.Item("informazioni") & "").Trim <> "" Then Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request.Item("informazioni"), Request))
            End Select

        Catch ex As Exception
            ' Logged under PWNET rather than the user name, because Login may not be usable at
            ' this point.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Turns request values and configuration into fields. Everything sits in one Try. A failure,
    ''' such as a non-numeric actualpage, stops at that statement, and every later field keeps its
    ''' type default (0 or Nothing) instead of its configured default.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniDocumentale = New PWKernel.FunzioniDocumentale(Login)

            If Not (Request.Item("actualpage") & "") = "" Then
                ' Integer.Parse throws on non-numeric text, which ends the method as described
                ' above. A missing value gives page 1.
                ActualPage = Integer.Parse(Request.Item("actualpage"))
            Else
                ActualPage = 1
            End If

            If Not (Request.Item("totalpage") & "") = "" Then
                TotalPage = Integer.Parse(Request.Item("totalpage"))
            Else
                TotalPage = 1
            End If

            ' Precedence for the sort column: the request value, then the
            ' ORDINAMENTODEFAULTRICERCAFATTURA function value, then NUMEROFATTURA.
            If Not (Request.Item("orddettaglio") & "").Trim = "" Then
                Ord_Dettaglio = Request.Item("orddettaglio")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTRICERCAFATTURA") AndAlso Not (ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA") & "").Trim = "" Then
                    Ord_Dettaglio = ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA")
                Else
                    Ord_Dettaglio = "NUMEROFATTURA"
                End If
            End If


            ' Same precedence for the direction, defaulting to decrescente. Only the configured
            ' value is lowered. A request value keeps its case, and the header button code lowers
            ' it when comparing.
            If Not (Request.Item("ordverso") & "").Trim = "" Then
                Ord_Verso = Request.Item("ordverso")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTVERSORICERCAFATTURA") AndAlso Not (ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAFATTURA") & "").Trim = "" Then
                    Ord_Verso = ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAFATTURA").ToLower
                Else
                    Ord_Verso = "decrescente"
                End If
            End If

            'Imposto il numero di decimali per i valori
            NumeroDecimaliValori = 2
            ' Each decimal count keeps 2 unless the parameter is present and non-blank. A value
            ' that is not an integer throws in Integer.Parse.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso Not (ListaParametri("NUMERODECIMALIVALORI") & "").Trim = "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If

            'Imposto il numero di decimali per le quantità
            NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso Not (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim = "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If

            'Imposto il numero di decimali per gli sconti
            NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso Not (ListaParametri("NUMERODECIMALISCONTI") & "").Trim = "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If

            ' Totals precision has no parameter and stays at 2.
            NumeroDecimaliTotali = 2

            NumeroRigheAutocompletamento = 4
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso Not (ListaParametri("RIGHEXAUTOCOMPLETAMENTO") & "").Trim = "" Then
                ' CInt accepts numeric text and rounds a fraction to the nearest even number, so
                ' 4.5 gives 4; non-numeric text throws.
                NumeroRigheAutocompletamento = CInt(ListaParametri("RIGHEXAUTOCOMPLETAMENTO"))
            End If


            ' Fetched once per request and then only searched with IndexOf in TableHeader and
            ' TableBody.
            ListaTipiDocAutorizzati = FunzioniDocumentale.RecuperaListaTipiDocAutorizzati(TipoAutorizzazioneDoc.doc_fatturevendita)


            'Imposto il numero di righe che devono essere visualizzate per pagina
            NumeroRighePerPagina = 20
            If ListaFunzioni.ContainsKey("RIGHEPERPAGINA") AndAlso Not (ListaFunzioni("RIGHEPERPAGINA") & "").Trim = "" Then
                ' The same field sizes both the SQL slice and the page-count division in
                ' TableBody.
                NumeroRighePerPagina = CInt(ListaFunzioni("RIGHEPERPAGINA"))
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the three DIVs that later Ajax responses render into. The script targets Container1
    ''' with the whole list. Container2 and Container3 are passed on as targets for toolbar actions,
    ''' pickers and lock information. Container IDs plus any state already in the request are posted
    ''' with azione=showtable.
    ''' </summary>
    Private Sub CreaContainer()
        Try
            'CREO IL CONTAINER DELLA TABELLA E DEI BOTTONI
            Dim Container1 As New HtmlGenericControl("DIV")
            Container1.ID = "Container1"
            Me.Controls.Add(Container1)
            'CREO IL CONTAINER DELLA TABELLA DEL FOOTER
            Dim Container2 As New HtmlGenericControl("DIV")
            Container2.ID = "Container2"
            Me.Controls.Add(Container2)
            'CREO IL CONTAINER DELLE MODALITA
            Dim Container3 As New HtmlGenericControl("DIV")
            Container3.ID = "Container3"
            Me.Controls.Add(Container3)

            'AGGIUNGO LO SCRIPT
            Dim ScriptContainer As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            ScriptContainer.InnerHtml = "AjaxExecute('app=" & ParametroScript("app")
            ScriptContainer.InnerHtml &= "&page=" & ParametroScript("page")
            ScriptContainer.InnerHtml &= "&azione=showtable"
            ' Each id is built as ClientID_ID and must equal the id rendered for the DIV. Later
            ' requests receive these ids as container1..3 and use them as targets.
            ScriptContainer.InnerHtml &= "&container1=" & Me.ClientID & "_" & Container1.ID
            ScriptContainer.InnerHtml &= "&container2=" & Me.ClientID & "_" & Container2.ID
            ScriptContainer.InnerHtml &= "&container3=" & Me.ClientID & "_" & Container3.ID
            ScriptContainer.InnerHtml &= "&actualpage=" & ParametroScript("actualpage")
            ScriptContainer.InnerHtml &= "&totalpage=" & ParametroScript("totalpage")
            ScriptContainer.InnerHtml &= "&orddettaglio=" & ParametroScript("orddettaglio")
            ScriptContainer.InnerHtml &= "&ordverso=" & ParametroScript("ordverso")
            ScriptContainer.InnerHtml &= "&findnumeroddt=" & ParametroScript("findnumeroddt")
            ScriptContainer.InnerHtml &= "&findnumerofattura=" & ParametroScript("findnumerofattura")
            ScriptContainer.InnerHtml &= "&findcausale=" & ParametroScript("findcausale")
            ScriptContainer.InnerHtml &= "&findintestatario=" & ParametroScript("findintestatario")
            ScriptContainer.InnerHtml &= "&findclientefatturazione=" & ParametroScript("findclientefatturazione")
            ScriptContainer.InnerHtml &= "&finddatacreazioneinizio=" & ParametroScript("finddatacreazioneinizio")
            ScriptContainer.InnerHtml &= "&finddatacreazionefine=" & ParametroScript("finddatacreazionefine")
            ScriptContainer.InnerHtml &= "','" & Me.ClientID & "_" & Container1.ID & "','POST');"
            Me.Controls.Add(ScriptContainer)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Every request value copied into generated JavaScript passes through here. A missing value
    ''' becomes an empty string, and JavaScriptStringEncode escapes quotes and backslashes so the
    ''' value stays inside the single-quoted literal of the AjaxExecute call it ends up in.
    ''' </summary>
    Private Function ParametroScript(ByVal Nome As String) As String
        Return HttpUtility.JavaScriptStringEncode(Request.Item(Nome) & "")
    End Function

    ''' <summary>
    ''' Appends list state to UrlAjax, which the caller later wraps in a single-quoted JavaScript
    ''' literal. Container, Modalita, Paginazione and Ordinamento choose which groups are copied,
    ''' and the search fields are appended every time. Callers that add their own modalita or sort
    ''' pair pass False for that group, so the key is not sent twice.
    ''' </summary>
    Private Sub GeneraUrl(ByRef UrlAjax As String, ByVal Container As Boolean, ByVal Cerca As Boolean, ByVal Paginazione As Boolean, ByVal Ordinamento As Boolean, ByVal Modalita As Boolean)
        'REINSERISCO I PARAMETRI NEL URL
        If Container Then
            ' Container ids are copied from the request, so they exist only once CreaContainer's
            ' script has sent them.
            UrlAjax &= "&container1=" & ParametroScript("container1")
            UrlAjax &= "&container2=" & ParametroScript("container2")
            UrlAjax &= "&container3=" & ParametroScript("container3")
        End If

        If Modalita Then
            UrlAjax &= "&modalita=" & ParametroScript("modalita")
        End If

        ' These fragments are JavaScript, not values. The '+ ... +' closes the surrounding
        ' literal, reads the field's live value at click time, and reopens the literal. The search
        ' therefore uses what the user typed, even though the URL was built on the server.
        UrlAjax &= "&findnumerofattura='+ $('" & Me.ClientID & "_SEARCHNUMEROFATTURA').value +'"
        ' The _Hidden element ids stem from the IDs given to the PopupRicerca controls in
        ' TableHeader (SEARCHCAUSALE, SEARCHCLIENTE, SEARCHCLIENTEFATTURAZIONE). Renaming either
        ' side breaks that filter.
        UrlAjax &= "&findcausale='+ $('" & Me.ClientID & "_SEARCHCAUSALE_Hidden').value +'"
        UrlAjax &= "&findintestatario='+ $('" & Me.ClientID & "_SEARCHCLIENTE_Hidden').value +'"
        UrlAjax &= "&findclientefatturazione='+ $('" & Me.ClientID & "_SEARCHCLIENTEFATTURAZIONE_Hidden').value +'"
        ' Each date is rebuilt as yyyyMMdd text from the picker's year, month and day fields,
        ' padded to 4, 2 and 2 digits, so month 3 becomes 03. TableBody compares this form against
        ' DATAFATTURA, and SelezionaData.Parse reads it back.
        UrlAjax &= "&finddatacreazioneinizio='+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONEINIZIO_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONEINIZIO_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONEINIZIO_Giorno').value,2) +'"
        UrlAjax &= "&finddatacreazionefine='+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONEFINE_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONEFINE_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONEFINE_Giorno').value,2) +'"

        ' Writes the fields as they stand at call time: after the paging action for URLs built
        ' before TableBody, after the recount for those built inside or after it.
        If Paginazione Then
            'inserisco il numero di pagine effettivo per pilotare il cambio dei bottoni del footer
            UrlAjax &= "&actualpage=" & ActualPage
            UrlAjax &= "&totalpage=" & TotalPage
        End If

        If Ordinamento Then
            ' Sort values come from the fields, so they reflect the request or, when it carried
            ' none, the configured defaults.
            UrlAjax &= "&orddettaglio=" & HttpUtility.JavaScriptStringEncode(Ord_Dettaglio & "")
            UrlAjax &= "&ordverso=" & HttpUtility.JavaScriptStringEncode(Ord_Verso & "")
        End If
    End Sub

    ''' <summary>
    ''' Draws the list in a fixed order: tab title script, toolbar, banner, then a ScrollTable
    ''' filled by TableHeader, TableBody and optionally TableFooter, and finally the keyboard
    ''' manager. TableBody must run before the TotalPage test, because it replaces TotalPage with
    ''' the recount that decides whether a pager is needed.
    ''' </summary>
    Private Sub StampaCorpo()
        Try
            Dim PageTitle As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            PageTitle.InnerHtml = Utility.CreaScriptAggirnaTab("Fatt Vendita", "Ricerca Fatture Vendita", "")
            Me.Controls.Add(PageTitle)

            'INSERISCO IL TOOLBAR
            InserisciToolBar()

            'INSERISCO HEADER
            Header()

            'CREO L'OBJ SCROLLTABLE
            Dim ScrollTable1 As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ScrollTable", 96, False, 0, True, True)
            Me.Controls.Add(ScrollTable1)

            ScrollTable1.Header = TableHeader()
            ScrollTable1.Body = TableBody()

            ' The keyboard actions name element ids of buttons built elsewhere. Enter clicks the
            ' search button created in TableHeader.
            Dim KeyboardAction As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            KeyboardAction.EnterKey = Me.ClientID & "_ButtonCerca"
            ' Paging keys are bound only when the footer exists, since their target buttons are
            ' created only in TableFooter. For example, 45 records at 20 per page give TotalPage
            ' 3, so the footer and keys appear; 20 records give 1, and neither does.
            If TotalPage > 1 Then
                ScrollTable1.Footer = TableFooter()

                KeyboardAction.PageDownKey = Me.ClientID & "_PageForward"
                KeyboardAction.PageUpKey = Me.ClientID & "_PageBackward"
                KeyboardAction.StartKey = Me.ClientID & "_PageStart"
                KeyboardAction.EndKey = Me.ClientID & "_PageEnd"
            End If

            'METTO IL GESTORE DELLA TASTIERA
            Dim KeyboardMaster As New ControlliGrafici.KeyboardManager(Login, KeyboardAction, "paginaprincipale")
            Me.Controls.Add(KeyboardMaster)
        Catch ex As Exception
            ' An exception stops drawing at that point. Controls already added stay in the output.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the main toolbar: an optional create button, an XLS export, a desktop link and the
    ''' modalita drop-down as caption. Me.Controls.Add comes last, so an exception anywhere leaves
    ''' the toolbar out of the page entirely. One example is Boolean.Parse on a blank
    ''' GESTISCIFATTUREPROFORMA.
    ''' </summary>
    Private Sub InserisciToolBar()
        Try
            Dim ToolTip As String = ""
            Dim UrlAzione As String = ""
            Dim ToolBar1 As New ControlliGrafici.ToolBar(Login, "MainToolBar", False, False)

            Dim AttivaANAG As Boolean
            ' Creation is offered only when the GESTISCIFATTUREPROFORMA parameter is True and the
            ' function dictionary also holds that key; the function value then decides.
            ' Boolean.Parse accepts True or False in any case and throws on anything else,
            ' including blank.
            If ListaParametri.ContainsKey("GESTISCIFATTUREPROFORMA") AndAlso (Boolean.Parse(ListaParametri("GESTISCIFATTUREPROFORMA") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTUREPROFORMA")) Then
                AttivaANAG = Boolean.Parse(ListaFunzioni("GESTISCIFATTUREPROFORMA") & "")
            Else
                AttivaANAG = False
            End If

            'AGGIUNGO IL PULSANTE DI CREAZIONE
            If AttivaANAG Then
                UrlAzione = "app=" & ParametroScript("app")
                UrlAzione += "&page=10"
                UrlAzione += "&azione=creafatturaproforma"
                ' Sends the full list state to page 10 and targets Container2, not the list
                ' container.
                GeneraUrl(UrlAzione, True, True, True, True, True)
                If Language.ContainsKey("creafattura") Then
                    ToolTip = Language("creafattura")
                Else
                    ToolTip = "creafattura"
                End If
                ToolBar1.AddButton("AjaxExecute('" & UrlAzione & "','" & ParametroScript("container2") & "','POST')", "ButtonAdd", ToolTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)
            End If

            'AGGIUNGO IL PULSANTE DI EXPORT XLS
            UrlAzione = "app=" & ParametroScript("app")
            UrlAzione += "&page=10"
            UrlAzione += "&azione=generaxlstestateproforma"
            ' The export URL carries filters, sort, modalita and containers, but not actualpage or
            ' totalpage.
            GeneraUrl(UrlAzione, True, True, False, True, True)
            If Language.ContainsKey("generaxlstestateproforma") Then
                ToolTip = Language("generaxlstestateproforma")
            Else
                ToolTip = "generaxlstestateproforma"
            End If
            ToolBar1.AddButton("AjaxExecute('" & UrlAzione & "','" & ParametroScript("container2") & "','POST')", "ButtonFileXls", ToolTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)

            'AGGIUNGO IL PULSANTE DESKTOP
            If Language.ContainsKey("tornaadesktop") Then
                ToolTip = Language("tornaadesktop")
            Else
                ToolTip = "tornaadesktop"
            End If
            ' A full page navigation instead of an Ajax call. It leaves the list for page 1 of the
            ' same app, and the list state is not carried.
            ToolBar1.AddButton("window.location.href = 'default.aspx?app=" & ParametroScript("app") & "&page=1';", "ButtonDesktop", ToolTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F12Key, Nothing)

            'INSERISCO IL CONTROLLO MODALITA
            InserisciToolBar_Caption(ToolBar1)

            Me.Controls.Add(ToolBar1)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the modalita drop-down used as toolbar caption, holding the single option normale.
    ''' Setting SelectedValue to a value missing from Items throws. A request modalita other than
    ''' normale therefore ends here: the exception is logged and the toolbar gets no caption.
    ''' </summary>
    Private Sub InserisciToolBar_Caption(ByRef ToolBar As ControlliGrafici.ToolBar)
        Try
            'CARICO LE VARIE MODALITA
            Dim DropModalita As New DropDownList
            DropModalita.ID = "DropModalita"
            DropModalita.CssClass = "InputWhite"

            Dim ItemModalita As ListItem
            ItemModalita = New ListItem
            ItemModalita.Value = "normale"
            If Language.ContainsKey("modalitaclassica") Then
                ItemModalita.Text = Language("modalitaclassica")
            Else
                ItemModalita.Text = "modalitaclassica"
            End If
            DropModalita.Items.Add(ItemModalita)


            ' Restores the choice carried by the request, or normale when none came.
            If (Request.Item("modalita") & "").Trim <> "" Then
                DropModalita.SelectedValue = Request.Item("modalita")
            Else
                DropModalita.SelectedValue = "normale"
            End If

            'CREO LA STRINGA CON I VECCHI PARAMETRI
            Dim UrlAzione As String = "app=" & ParametroScript("app")
            UrlAzione &= "&page=" & ParametroScript("page")
            UrlAzione &= "&azione=showtable"
            ' Reads the chosen option at change time. GeneraUrl then gets Modalita False, so
            ' modalita is not appended a second time from the request. Paging and sort are kept.
            UrlAzione &= "&modalita='+ $('" & Me.ClientID & "_DropModalita').value +'"
            GeneraUrl(UrlAzione, True, True, True, True, False)

            'RICHIAMO LA PAGINA CON NUOVO PARAMETRO MODALITA VISUALIZZAZIONE.
            DropModalita.Attributes.Add("onchange", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "','POST');")

            ToolBar.Caption = DropModalita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a banner with a 6 percent icon cell and a 94 percent title cell. There is no Try, and
    ''' fattureproforma is indexed directly, so a missing key throws into StampaCorpo's handler and
    ''' nothing after the banner is drawn.
    ''' </summary>
    Private Sub Header()
        Dim TableHeader As New Table
        TableHeader.CssClass = "WhiteTable"
        TableHeader.Width = Unit.Percentage(100)
        TableHeader.CellPadding = 1
        TableHeader.CellSpacing = 1

        Dim HeaderRow As New TableRow
        Dim HeaderCell As TableCell

        'ICONA
        HeaderCell = New TableCell
        HeaderCell.Width = Unit.Percentage(6)
        Dim divicona As New HtmlGenericControl("DIV")

        ' The icon is drawn purely by the CSS classes on an empty DIV.
        divicona.Attributes.Add("Class", "IconDiv FattureVendita")


        HeaderCell.Controls.Add(divicona)
        HeaderRow.Cells.Add(HeaderCell)

        'NOME TABELLA
        HeaderCell = New TableCell
        HeaderCell.Width = Unit.Percentage(94)
        Dim TableHeaderTitle As New Table
        TableHeaderTitle.Width = Unit.Percentage(100)
        TableHeaderTitle.CellPadding = 0
        TableHeaderTitle.CellSpacing = 0
        TableHeaderTitle.CssClass = "WhiteTable"
        Dim RowTitle As New TableRow
        RowTitle.CssClass = "WhiteRow"
        Dim TitleCell As New TableCell
        TitleCell.Width = Unit.Percentage(100)
        TitleCell.CssClass = "BlueCell"
        TitleCell.Text = Language("fattureproforma")
        RowTitle.Cells.Add(TitleCell)

        TableHeaderTitle.Rows.Add(RowTitle)
        HeaderCell.Controls.Add(TableHeaderTitle)
        HeaderRow.Cells.Add(HeaderCell)

        TableHeader.Rows.Add(HeaderRow)
        Me.Controls.Add(TableHeader)
    End Sub

    ''' <summary>
    ''' Builds the grid's first two rows: column titles with sort buttons, and a search row whose
    ''' inputs GeneraUrl reads on the client. Both rows hold ten cells, plus one when
    ''' VISUALIZZAINDIRIZZOALTERNATIVO is True and one when FATTURAPROFORMA is authorised; body rows
    ''' test the same two conditions. A missing Language key indexed directly throws into
    ''' StampaCorpo's handler.
    ''' </summary>
    Private Function TableHeader() As Table
        Dim ListaElementiAutorizzati As String = ""
        Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)

        'Controllo se utente collegato a degli elementi (di tipo Agente oppure Operatore)
        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
            If Not Login.ElementoCollegato = "" Then
                ListaElementiAutorizzati = FunzioniElementi.RecuperaElementiAutorizzati(Login.ElementoCollegato)
            End If
        End If

        Dim CodiceClientefatturazione As String = ""
        CodiceClientefatturazione = Me.ClientID & "_SEARCH_CLIENTEFATTURAZIONE_Hidden"


        Dim Table As New Table
        Table.Width = Unit.Percentage(100)
        Table.CellPadding = 0
        Table.CellSpacing = 0
        Table.CssClass = "TableGenerica"

        Dim HeaderRow As TableHeaderCell
        Dim row As New TableRow
        row.CssClass = "HeaderRow"


        HeaderRow = New TableHeaderCell
        HeaderRow.Width = Unit.Percentage(2)
        row.Cells.Add(HeaderRow)

        HeaderRow = New TableHeaderCell
        HeaderRow.Width = Unit.Percentage(6)
        HeaderRow.VerticalAlign = VerticalAlign.Middle
        Dim LabelColonna As Label = New Label
        LabelColonna.CssClass = "LabelBlueBold"
        If Language.ContainsKey("nfattura") Then
            LabelColonna.Text = Language("nfattura")
        Else
            LabelColonna.Text = "nfattura"
        End If
        LabelColonna.Text &= "&nbsp;"
        ' Each sortable title is followed by its arrow button. The column name passed to the
        ' button travels as orddettaglio into ORDER BY, so it must be a real column of
        ' dt_fatpro_head and pass the identifier check in CreaStringOrder.
        HeaderRow.Controls.Add(LabelColonna)

        'METTO IL BOTTONE PER ORDINARE I RISULTATI
        HeaderRow.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("NUMEROFATTURA"))
        row.Cells.Add(HeaderRow)

        HeaderRow = New TableHeaderCell
        HeaderRow.Width = Unit.Percentage(12)
        HeaderRow.VerticalAlign = VerticalAlign.Middle
        LabelColonna = New Label
        LabelColonna.CssClass = "LabelBlueBold"
        LabelColonna.Text = Language("datafattura") & "&nbsp;"
        HeaderRow.Controls.Add(LabelColonna)
        'METTO IL BOTTONE PER ORDINARE I RISULTATI
        HeaderRow.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("DATAFATTURA"))
        row.Cells.Add(HeaderRow)

        HeaderRow = New TableHeaderCell
        HeaderRow.Width = Unit.Percentage(10)
        HeaderRow.VerticalAlign = VerticalAlign.Middle
        LabelColonna = New Label
        LabelColonna.CssClass = "LabelBlueBold"
        If Language.ContainsKey("causale") Then
            LabelColonna.Text = Language("causale") & "&nbsp;"
        Else
            LabelColonna.Text = "causale&nbsp;"
        End If

        HeaderRow.Controls.Add(LabelColonna)
        'METTO IL BOTTONE PER ORDINARE I RISULTATI
        HeaderRow.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("CAUSALE"))
        row.Cells.Add(HeaderRow)

        HeaderRow = New TableHeaderCell
        ' Widths total 96 percent in both send-state cases. Without the mail column,
        ' 2+6+12+10+28+14+10+10+2+2 = 96. With it, this column drops to 26 and the extra 2 percent
        ' column restores 96. The alternative address column adds 12 on top.
        Dim Largh As Integer = 28
        If Not (ListaTipiDocAutorizzati.IndexOf("FATTURAPROFORMA") = -1) Then
            Largh = Largh - 2
        End If

        HeaderRow.Width = Unit.Percentage(Largh)
        HeaderRow.VerticalAlign = VerticalAlign.Middle
        LabelColonna = New Label
        LabelColonna.CssClass = "LabelBlueBold"
        LabelColonna.Text = Language("intestatario") & "&nbsp;"
        HeaderRow.Controls.Add(LabelColonna)
        'METTO IL BOTTONE PER ORDINARE I RISULTATI
        HeaderRow.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("INTESTATARIO"))
        row.Cells.Add(HeaderRow)

        HeaderRow = New TableHeaderCell
        HeaderRow.Width = Unit.Percentage(14)
        HeaderRow.VerticalAlign = VerticalAlign.Middle
        LabelColonna = New Label
        LabelColonna.CssClass = "LabelBlueBold"
        LabelColonna.Text = Language("clientefatt") & "&nbsp;"
        HeaderRow.Controls.Add(LabelColonna)
        'METTO IL BOTTONE PER ORDINARE I RISULTATI
        HeaderRow.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("CLIENTEFATTURAZIONE"))
        row.Cells.Add(HeaderRow)

        ' Boolean.Parse throws on a blank or non-boolean value here, in the search row and in
        ' every body row.
        If ListaParametri.ContainsKey("VISUALIZZAINDIRIZZOALTERNATIVO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAINDIRIZZOALTERNATIVO")) Then
            HeaderRow = New TableHeaderCell
            HeaderRow.Width = Unit.Percentage(12)
            HeaderRow.VerticalAlign = VerticalAlign.Middle
            HeaderRow.Text = Language("indirizzoalternativo")
            row.Cells.Add(HeaderRow)
        End If

        HeaderRow = New TableHeaderCell
        HeaderRow.Width = Unit.Percentage(10)
        If Language.ContainsKey("totale") Then
            HeaderRow.Text = Language("totale")
        Else
            HeaderRow.Text = "totale"
        End If
        row.Cells.Add(HeaderRow)

        HeaderRow = New TableHeaderCell
        HeaderRow.Width = Unit.Percentage(10)
        HeaderRow.VerticalAlign = VerticalAlign.Middle
        ' totaleimp and totaleimponibile are indexed directly and throw if missing.
        HeaderRow.Text = Language("totaleimp")
        HeaderRow.ToolTip = Language("totaleimponibile")
        row.Cells.Add(HeaderRow)

        HeaderRow = New TableHeaderCell
        HeaderRow.Width = Unit.Percentage(2)
        HeaderRow.VerticalAlign = VerticalAlign.Middle
        HeaderRow.HorizontalAlign = HorizontalAlign.Center

        ' The folder icon titles the archive column, filled per row from STAMPATO.
        Dim Icona As New HtmlGenericControl("DIV")
        Icona.Attributes.Add("class", "ButtonFolder")
        HeaderRow.Controls.Add(Icona)

        If Language.ContainsKey("statoarchiviodoc") Then
            HeaderRow.ToolTip = Language("statoarchiviodoc")
        Else
            HeaderRow.ToolTip = "statoarchiviodoc"
        End If
        row.Cells.Add(HeaderRow)

        ' Same authorisation test as the width above; the header, the search row and the body each
        ' add this column under it.
        If Not (ListaTipiDocAutorizzati.IndexOf("FATTURAPROFORMA") = -1) Then
            HeaderRow = New TableHeaderCell
            HeaderRow.Width = Unit.Percentage(2)
            HeaderRow.VerticalAlign = VerticalAlign.Middle
            Icona = New HtmlGenericControl("DIV")
            Icona.Attributes.Add("class", "ButtonMail")
            HeaderRow.Controls.Add(Icona)

            If Language.ContainsKey("statoinviodoc") Then
                HeaderRow.ToolTip = Language("statoinviodoc")
            Else
                HeaderRow.ToolTip = "statoinviodoc"
            End If
            row.Cells.Add(HeaderRow)
        End If

        'MENU A TENDINA
        HeaderRow = New TableHeaderCell
        ' The last column sits above each row's action menu and above the search button in the row
        ' below.
        HeaderRow.Width = Unit.Percentage(2)
        HeaderRow.Text = ""
        row.Cells.Add(HeaderRow)

        Table.Rows.Add(row)


        row = New TableRow
        row.CssClass = "TrSearch"

        Dim Cella As New TableCell
        row.Cells.Add(Cella)

        Cella = New TableCell
        Cella.VerticalAlign = VerticalAlign.Top
        Dim findnumerofattura As New TextBox
        findnumerofattura.Width = Unit.Percentage(96)
        findnumerofattura.Text = Request.Item("findnumerofattura")
        findnumerofattura.CssClass = "FieldSearch"
        ' This ID yields the ClientID_SEARCHNUMEROFATTURA element that GeneraUrl reads at click
        ' time.
        findnumerofattura.ID = "SEARCHNUMEROFATTURA"
        Cella.Controls.Add(findnumerofattura)
        row.Cells.Add(Cella)


        Cella = New TableCell
        Cella.VerticalAlign = VerticalAlign.Top
        'CREO L'ETICHETTA DATA "Da"
        LabelColonna = New Label
        LabelColonna.CssClass = "labelblue"
        LabelColonna.Width = Unit.Percentage(15)
        LabelColonna.Text = "<font size=-4>Da</font>"
        Cella.Controls.Add(LabelColonna)
        ' Both date pickers use IDs whose _Anno, _Mese and _Giorno elements GeneraUrl reads. They
        ' are refilled from the yyyyMMdd request values, so the chosen range survives a redraw.
        Dim SearchDataCreazioneinizio As New SelezionaData.SelezionaData(Login, "SEARCHDATACREAZIONEINIZIO", Request.Item("container3") & "", False)
        SearchDataCreazioneinizio.Width = Unit.Percentage(85)
        SearchDataCreazioneinizio.Parse(Request.Item("finddatacreazioneinizio") & "")
        Cella.Controls.Add(SearchDataCreazioneinizio)
        'CREO L'ETICHETTA DATA "A"
        LabelColonna = New Label
        LabelColonna.Width = Unit.Percentage(15)
        LabelColonna.CssClass = "labelblue"
        LabelColonna.Text = "<font size=-4>a&nbsp;</font>"
        Cella.Controls.Add(LabelColonna)
        Dim SearchDataCreazionefine As New SelezionaData.SelezionaData(Login, "SEARCHDATACREAZIONEFINE", Request.Item("container3") & "", False)
        SearchDataCreazionefine.Width = Unit.Percentage(85)
        SearchDataCreazionefine.Parse(Request.Item("finddatacreazionefine") & "")
        Cella.Controls.Add(SearchDataCreazionefine)
        row.Cells.Add(Cella)

        Cella = New TableCell
        Cella.VerticalAlign = VerticalAlign.Top
        ' The causale picker keeps rows of this company with TIPOCAUSALE other than A and blank
        ' STATO, ordered by description. It completes after 1 character, and its chosen code
        ' travels back as findcausale.
        Dim findcausale As New PopUpRicerca.PopupRicerca(Login, "SEARCHCAUSALE", "an_causaliven", Request.Item("container2") & "", Login.DBAziendaString, Application, Request.Item("container3") & "", False, Nothing)
        findcausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
        findcausale.DescriptionField = "DESCRIZIONE"
        findcausale.Filter = "TIPOCAUSALE<>'A' AND  DITTA='" & Login.Azienda & "' AND STATO =''"
        findcausale.orderBy = "DESCRIZIONE"
        findcausale.Width = Unit.Percentage(98)
        findcausale.NumeroMinimoCaratteriXAutocompletamentoValue = 1
        findcausale.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
        findcausale.Value = Request.Item("findcausale")
        Cella.Controls.Add(findcausale)
        row.Cells.Add(Cella)

        Cella = New TableCell
        Cella.VerticalAlign = VerticalAlign.Top
        Dim finduser As New PopUpRicerca.PopupRicerca(Login, "SEARCHCLIENTE", "vl_enti_indi", Request.Item("container2") & "", Login.DBAziendaString, Application, Request.Item("container3") & "", False, Nothing)
        finduser.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
        finduser.WidthWindow = 900
        finduser.Width = Unit.Percentage(98)
        finduser.DescriptionField = "RAGIONE"
        finduser.Value = Request.Item("findintestatario") & ""
        finduser.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
        ' With the authorised-only switch on, the picker lists only authorised codes; for example,
        ' a list C01,C02 becomes CODICE IN('C01','C02'). With no linked element it filters on
        ' CODICE='' and is disabled. TableBody applies the matching restriction to INTESTATARIO.
        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
            If Not Login.ElementoCollegato = "" Then
                finduser.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE IN('" & ListaElementiAutorizzati.Replace(",", "','") & "') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
            Else
                finduser.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE='' AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
                finduser.Enable = False
            End If
        Else
            finduser.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
        End If

        Cella.Controls.Add(finduser)
        row.Cells.Add(Cella)

        Cella = New TableCell
        Cella.VerticalAlign = VerticalAlign.Top
        Dim SearchClienteFatturazione As New PopUpRicerca.PopupRicerca(Login, "SEARCHCLIENTEFATTURAZIONE", "an_enti", Request.Item("container2") & "", Login.DBAziendaString, Application, Request.Item("container3") & "", False, Nothing)
        SearchClienteFatturazione.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
        SearchClienteFatturazione.Width = Unit.Percentage(98)
        SearchClienteFatturazione.DescriptionField = "RAGIONE"
        ' This company and STATO filter is replaced by one of the three filters below, which
        ' mirror the intestatario picker.
        SearchClienteFatturazione.Filter = " STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
        SearchClienteFatturazione.orderBy = "RAGIONE"
        SearchClienteFatturazione.Value = Request.Item("findclientefatturazione") & ""
        SearchClienteFatturazione.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
        If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
            If Not Login.ElementoCollegato = "" Then
                SearchClienteFatturazione.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE IN('" & ListaElementiAutorizzati.Replace(",", "','") & "') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
            Else
                SearchClienteFatturazione.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE='' AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
                SearchClienteFatturazione.Enable = False
            End If
        Else
            SearchClienteFatturazione.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
        End If

        Cella.Controls.Add(SearchClienteFatturazione)
        row.Cells.Add(Cella)


        ' Filler cells keep the search row aligned under the optional and fixed columns of the
        ' title row.
        If ListaParametri.ContainsKey("VISUALIZZAINDIRIZZOALTERNATIVO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAINDIRIZZOALTERNATIVO")) Then
            Cella = New TableCell
            Cella.Text = "&nbsp;"
            row.Cells.Add(Cella)
        End If

        Cella = New TableCell
        row.Cells.Add(Cella)

        Cella = New TableCell
        Cella.Text = "&nbsp;"
        row.Cells.Add(Cella)

        Cella = New TableCell
        Cella.Text = "&nbsp;"
        row.Cells.Add(Cella)

        If Not (ListaTipiDocAutorizzati.IndexOf("FATTURAPROFORMA") = -1) Then
            Cella = New TableCell
            Cella.Text = "&nbsp;"
            row.Cells.Add(Cella)
        End If

        'CREO LA STRINGA CON I VECCHI PARAMETRI
        Dim UrlAzione As String = "app=" & ParametroScript("app")
        UrlAzione &= "&page=" & ParametroScript("page")
        UrlAzione &= "&azione=showtable"
        GeneraUrl(UrlAzione, True, True, False, False, True)

        Cella = New TableCell
        Cella.VerticalAlign = VerticalAlign.Top
        Cella.HorizontalAlign = HorizontalAlign.Right
        Dim ButtonCerca As New HtmlInputButton
        ButtonCerca.ID = "ButtonCerca"
        ButtonCerca.Attributes.Add("Class", "ButtonSearch")
        ButtonCerca.Attributes.Add("Title", Language("search"))
        ' Posts into Container1 so the whole list, header included, is redrawn with the new
        ' filters.
        ButtonCerca.Attributes.Add("OnClick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "','POST');")
        Cella.Controls.Add(ButtonCerca)
        row.Cells.Add(Cella)

        Table.Rows.Add(row)

        Return Table
    End Function

    ''' <summary>
    ''' Returns the arrow button for one column. The URL repeats the current azione and full state
    ''' with page numbers, then appends its own sort pair, which is why GeneraUrl gets Ordinamento
    ''' False. The active column shows the current direction and requests the opposite. A direction
    ''' that is neither crescente nor decrescente after lowering leaves the button without class or
    ''' onclick.
    ''' </summary>
    Private Function StampaTabella_HerderRow_ButtonOrdinamento(ByVal Colonna As String) As HtmlInputButton
        Try
            Dim ButtonOrd As New HtmlInputButton
            'CREO LA STRINGA CON I VECCHI PARAMETRI
            Dim UrlAzione As String = "app=" & ParametroScript("app")
            UrlAzione &= "&page=" & ParametroScript("page")
            UrlAzione &= "&azione=" & ParametroScript("azione")

            GeneraUrl(UrlAzione, True, True, True, False, True)
            ' Example: with CAUSALE crescente, the CAUSALE button shows ButtonActiveUpArrow and
            ' posts decrescente. The DATAFATTURA button shows ButtonNotActiveDownArrow and posts
            ' DATAFATTURA with decrescente.
            If Colonna = Ord_Dettaglio Then
                If Ord_Verso.ToLower = "crescente" Then
                    UrlAzione &= "&orddettaglio=" & Colonna
                    UrlAzione &= "&ordverso=decrescente"
                    ButtonOrd.Attributes.Add("onclick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "','POST');")
                    ButtonOrd.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower = "decrescente" Then
                    UrlAzione &= "&orddettaglio=" & Colonna
                    UrlAzione &= "&ordverso=crescente"
                    ButtonOrd.Attributes.Add("onclick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "','POST');")
                    ButtonOrd.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else
                UrlAzione &= "&orddettaglio=" & Colonna
                UrlAzione &= "&ordverso=decrescente"
                ButtonOrd.Attributes.Add("onclick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "','POST');")
                ButtonOrd.Attributes.Add("class", "ButtonNotActiveDownArrow")
            End If

            Return ButtonOrd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the ORDER BY clause from the orddettaglio and ordverso request values, or from the
    ''' configured default sort when the request carries none.
    ''' </summary>
    Private Function CreaStringOrder() As String
        Try
            Dim StringOrder As String = ""
            Dim Dettaglio As String = Request.Item("orddettaglio") & ""
            Dim Verso As String = Request.Item("ordverso") & ""
            ' Reads the request rather than Ord_Dettaglio. It switches to the fields only when the
            ' request has no column and a default is configured. With neither, Dettaglio stays
            ' blank and the fallback order applies.
            If Dettaglio.Trim = "" AndAlso ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTRICERCAFATTURA") AndAlso (ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA") & "").Trim <> "" Then
                Dettaglio = Ord_Dettaglio
                Verso = Ord_Verso
            End If
            ' The identifier pattern lets only a bare column name into the SQL. NUMEROFATTURA
            ' passes, while a value containing a space or a comma fails and gets the fallback
            ' order.
            If Not Dettaglio = "" AndAlso Regex.IsMatch(Dettaglio, "^[A-Za-z_][A-Za-z0-9_]*$") Then
                StringOrder &= " ORDER BY " & Dettaglio

                ' Only the exact lowercase decrescente adds DESC; any other direction sorts
                ' ascending.
                If Verso = "decrescente" Then
                    StringOrder &= " DESC "
                End If
            Else
                StringOrder &= " ORDER BY DATAFATTURA DESC,NUMEROFATTURA DESC"
            End If

            ' CHIAVE is appended in every branch as the final key, so rows with equal sort values
            ' keep a fixed order between page requests. Example: CAUSALE with decrescente yields
            ' ORDER BY CAUSALE DESC ,CHIAVE.
            StringOrder &= " ,CHIAVE "

            Return StringOrder
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' When this returns Nothing, TableBody's concatenation adds an empty string, so the
            ' query runs without ORDER BY.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Queries dt_fatpro_head for the current filters, sort and page on one ODBC connection, and
    ''' recounts TotalPage with a COUNT over the same WHERE. Each row becomes a table row with lock,
    ''' number, date, causale, customers, optional address, totals, archive and send state, and an
    ''' action menu. On an exception it logs and returns Nothing; Finally closes the connection on
    ''' every path.
    ''' </summary>
    Private Function TableBody() As Table
        Dim Cn As New OdbcConnection
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()


            Dim UrlAzione As String = ""
            Dim TableRow As TableRow = Nothing
            Dim TableCell As TableCell = Nothing
            Dim ButtonLock As HtmlGenericControl = Nothing
            Dim UrlLock As String = ""
            Dim ButtonSmile As HtmlInputButton = Nothing

            'HASH TABLE PER MEMORIZZARE LE DESCRIZIONI DI CAUSALI E ANAGRAFICHE
            Dim TabellaTemp1 As New Hashtable
            Dim TabellaTemp2 As New Hashtable
            Dim Indirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo

            Dim IsDblClick As Boolean = False

            Dim ResultTable As New Table
            ResultTable.CellPadding = 0
            ResultTable.CellSpacing = 0
            ResultTable.CssClass = "CoolGridSmall"

            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
            Dim FunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim ListaCausaliVendita As String = FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(Cn, PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.com_quotaz)
            Dim Cm As OdbcCommand
            Dim Da As OdbcDataAdapter
            Dim Dt As DataTable
            Dim Dr As IEnumerator

            Dim Sql, SqlFiltro, SqlCount As String
            Dim NumeroRecordTrovati As Integer
            Dim ValoreIntestatario As String = Nothing

            Sql = ""
            Sql &= "select * FROM dt_fatpro_head "

            SqlFiltro = ""
            ' SqlFiltro is built once and shared by the COUNT and the SELECT, so the page count
            ' matches the rows that can be paged through.
            SqlFiltro &= "WHERE DITTA = '" & Login.Azienda & "' "

            'CONTROLLO CAMPO CAUSALE
            If Not (Request.Item("findcausale") & "").Trim = "" Then
                ' Text filters use LIKE with wildcards on both sides, so 12 also matches 112 and
                ' 1205.
                SqlFiltro &= " AND CAUSALE LIKE '%" & Utility.ValidateString((Request.Item("findcausale") & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "%'"
            End If

            'CONTROLLO CAMPO numero fattura
            If Not (Request.Item("findnumerofattura") & "").Trim = "" Then
                SqlFiltro &= " AND NUMEROFATTURA LIKE '%" & Utility.ValidateString((Request.Item("findnumerofattura") & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "%'"
            End If

            'CONTROLLO CAMPO intestatario
            If Not (Request.Item("findintestatario") & "").Trim = "" Then
                ' The intestatario filter is the only placeholder. ODBC binds ? by position, so
                ' any further ? added to SqlFiltro needs its parameter added in the same order to
                ' both commands below.
                SqlFiltro &= " AND INTESTATARIO = ?"
                ValoreIntestatario = (Request.Item("findintestatario") & "").Trim
            End If

            'CONTROLLO ELEMENTI AUTORIZZATI
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                ' With the switch on, only the authorised holders are listed. Without a linked
                ' element, only rows with an empty INTESTATARIO can match.
                If Not Login.ElementoCollegato = "" Then
                    Dim ListaElementiAutorizzatiTemp As String = FunzioniElementi.RecuperaElementiAutorizzati(Cn, Login.ElementoCollegato)
                    SqlFiltro &= " AND INTESTATARIO IN ('" & ListaElementiAutorizzatiTemp.Replace(",", "','") & "') "
                Else
                    SqlFiltro &= " AND INTESTATARIO =''"
                End If
            End If

            'CONTROLLO CAMPO cliente fatturazione
            If Not (Request.Item("findclientefatturazione") & "").Trim = "" Then
                SqlFiltro &= " AND CLIENTEFATTURAZIONE LIKE '%" & Utility.ValidateString((Request.Item("findclientefatturazione") & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "%'"
            End If

            ' Dates are appended unquoted and compared as yyyyMMdd numbers with DATAFATTURA. They
            ' are added only when Utility.IsDate accepts the value, so a blank date adds no bound.
            If Utility.IsDate((Request.Item("finddatacreazioneinizio") & "").Trim) Then
                SqlFiltro &= " AND DATAFATTURA >= " & (Request.Item("finddatacreazioneinizio") & "").Trim
            End If

            If Utility.IsDate((Request.Item("finddatacreazionefine") & "").Trim) Then
                SqlFiltro &= " AND DATAFATTURA <= " & (Request.Item("finddatacreazionefine") & "").Trim
            End If


            Sql &= SqlFiltro
            Sql &= CreaStringOrder()
            ' The page slice comes last, after ORDER BY, using ActualPage as the paging action
            ' left it.
            Sql &= Utility.SQL_Paginate(ActualPage, NumeroRighePerPagina)

            'RECUPERO IL NUMERO DI PAGINE
            'conto i record trovati
            SqlCount = "SELECT COUNT(*) FROM dt_fatpro_head " & SqlFiltro
            ' The count reuses the filter and needs the same intestatario parameter, bound just
            ' below.
            Cm = New OdbcCommand(SqlCount, Cn)
            If ValoreIntestatario IsNot Nothing Then Cm.Parameters.AddWithValue("INTESTATARIO", ValoreIntestatario)
            NumeroRecordTrovati = Long.Parse(Cm.ExecuteScalar)
            'Calcolo il numero di pagine
            TotalPage = Math.Ceiling(NumeroRecordTrovati / NumeroRighePerPagina)

            'EFFETTUO LA SELECT
            Da = New OdbcDataAdapter(Sql, Cn)
            ' Same positional parameter as the count, bound to the select command the adapter
            ' runs.
            If ValoreIntestatario IsNot Nothing Then Da.SelectCommand.Parameters.AddWithValue("INTESTATARIO", ValoreIntestatario)
            Dt = New DataTable
            Da.Fill(Dt)
            Dr = Dt.Rows.GetEnumerator

            While Dr.MoveNext
                IsDblClick = False

                ' The detail URL for page 9 carries CHIAVE and provenienza=ricercaxtestata plus
                ' the full list state, here including the recounted TotalPage.
                UrlAzione = "app=" & ParametroScript("app")
                UrlAzione &= "&page=9"
                UrlAzione &= "&chiavefattura=" & Dr.Current.Item("CHIAVE")
                UrlAzione &= "&provenienza=ricercaxtestata"
                GeneraUrl(UrlAzione, True, True, True, True, True)

                TableRow = New TableRow

                'INDICATORE DI RECORD SELEZIONATO
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(2)
                TableCell.VerticalAlign = VerticalAlign.Top
                ' A row counts as locked by someone else when INUSE is true and USERINUSE differs
                ' from this session. The animated lock then opens lock information in Container3,
                ' passing the holder encrypted with the session id and URL-encoded.
                If CBool(Dr.Current.Item("INUSE")) AndAlso Dr.Current.Item("USERINUSE") & "" <> Login.SessionID Then
                    ButtonLock = New HtmlGenericControl("DIV")
                    ButtonLock.Attributes.Add("class", "ButtonLockAnimato")

                    UrlLock = "app=" & ParametroScript("app")
                    UrlLock &= "&page=3"
                    UrlLock &= "&azione=informazionirecordlock"
                    UrlLock &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, Dr.Current.Item("USERINUSE") & ""))
                    ButtonLock.Attributes.Add("onclick", "AjaxExecute('" & UrlLock & "','" & ParametroScript("container3") & "','POST');")
                    If Language.ContainsKey("elementoinusodaaltroutente") Then
                        ButtonLock.Attributes.Add("title", Language("elementoinusodaaltroutente"))
                    Else
                        ButtonLock.Attributes.Add("title", "elementoinusodaaltroutente")
                    End If

                    TableCell.Controls.Add(ButtonLock)
                Else
                    TableCell.Text = ""
                End If
                TableRow.Cells.Add(TableCell)

                TableCell = New TableCell


                'NUMERO FATTURA
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(6)
                TableCell.HorizontalAlign = HorizontalAlign.Center

                TableCell.CssClass = "LinkCell"
                ' Example: NUMEROFATTURA 125 with REVISIONE 2 shows 125/2; revision 0 shows 125.
                If Dr.Current.Item("REVISIONE") <> 0 Then
                    TableCell.Text = Dr.Current.Item("NUMEROFATTURA") & "/" & Dr.Current.Item("REVISIONE")
                Else
                    TableCell.Text = Dr.Current.Item("NUMEROFATTURA")
                End If

                ' PASSAASCHEDAINMODALITA picks the double-click action. VISUALIZZA and
                ' VISUALIZZAINNUOVASCHEDA open the view in this tab or a new one for every row.
                If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "VISUALIZZA" Then
                    TableCell.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & UrlAzione & "&modalitascheda=visualizza';")
                    IsDblClick = True
                ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "VISUALIZZAINNUOVASCHEDA" Then
                    TableCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & UrlAzione & "&modalitascheda=visualizza", ""))
                    IsDblClick = True
                End If

                ' The edit modes apply only to rows not locked by another session. A locked row
                ' with MODIFICA configured gets no handler here and falls through to the plain
                ' view below.
                If Not Dr.Current.Item("INUSE") OrElse (CBool(Dr.Current.Item("INUSE")) AndAlso Dr.Current.Item("USERINUSE") & "" = Login.SessionID) Then
                    If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "MODIFICA" Then
                        TableCell.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & UrlAzione & "&modalitascheda=modifica';")
                        IsDblClick = True
                    ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "MODIFICAINNUOVASCHEDA" Then
                        TableCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & UrlAzione & "&modalitascheda=modifica", ""))
                        IsDblClick = True
                    End If
                End If

                ' Fallback, so every number cell opens something on double-click: the view in the
                ' same tab.
                If Not IsDblClick Then TableCell.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & UrlAzione & "&modalitascheda=visualizza';")
                TableRow.Cells.Add(TableCell)

                'DATA
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(12)
                TableCell.HorizontalAlign = HorizontalAlign.Center
                ' DATAFATTURA is yyyyMMdd text shown in the current culture's short date format.
                ' An invalid value leaves the cell empty.
                If Utility.IsDate(Dr.Current.Item("DATAFATTURA")) Then
                    TableCell.Text = Date.ParseExact(Dr.Current.Item("DATAFATTURA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToShortDateString
                End If
                TableRow.Cells.Add(TableCell)

                'CAUSALE
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(10)
                TableCell.CssClass = "textTruncate"
                ' TabellaTemp1 caches causale descriptions by code, so each distinct causale costs
                ' one lookup per call, however many rows share it.
                If Not TabellaTemp1.ContainsKey(Dr.Current.Item("CAUSALE")) Then
                    TabellaTemp1.Add(Dr.Current.Item("CAUSALE"), Utility.GetCodeValue(Cn, "an_causaliven", Dr.Current.Item("CAUSALE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
                TableCell.Text = Dr.Current.Item("CAUSALE") & " - " & TabellaTemp1.Item(Dr.Current.Item("CAUSALE"))
                TableCell.ToolTip = Dr.Current.Item("CAUSALE") & " - " & TabellaTemp1.Item(Dr.Current.Item("CAUSALE"))
                TableRow.Cells.Add(TableCell)

                'INTESTATARIO
                TableCell = New TableCell
                ' Same width rule as the header, so body cells stay under their titles.
                Dim Largh As Integer = 28
                If Not (ListaTipiDocAutorizzati.IndexOf("FATTURAPROFORMA") = -1) Then
                    Largh = Largh - 2
                End If
                TableCell.Width = Unit.Percentage(Largh)
                TableCell.CssClass = "textTruncate LinkCell"
                ' TabellaTemp2 serves both customer columns because both read RAGIONE from
                ' an_enti. A code first seen as holder is reused for the billing column, and vice
                ' versa.
                If Not TabellaTemp2.ContainsKey(Dr.Current.Item("INTESTATARIO")) Then
                    TabellaTemp2.Add(Dr.Current.Item("INTESTATARIO"), Utility.GetCodeValue(Cn, "an_enti", Dr.Current.Item("INTESTATARIO"), "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
                End If
                TableCell.Text = Dr.Current.Item("INTESTATARIO") & " - " & TabellaTemp2.Item(Dr.Current.Item("INTESTATARIO"))
                TableCell.ToolTip = Dr.Current.Item("INTESTATARIO") & " - " & TabellaTemp2.Item(Dr.Current.Item("INTESTATARIO"))
                ' Double-click opens the customer card, page 18 of GestioneElementi, in a new tab.
                TableCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & Dr.Current.Item("INTESTATARIO") & "&modalitascheda=visualizza", ""))

                TableRow.Cells.Add(TableCell)

                'CLIENTE FATTURAZIONE
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(14)
                TableCell.CssClass = "textTruncate LinkCell"
                If Not TabellaTemp2.ContainsKey(Dr.Current.Item("CLIENTEFATTURAZIONE")) Then
                    TabellaTemp2.Add(Dr.Current.Item("CLIENTEFATTURAZIONE"), Utility.GetCodeValue(Cn, "an_enti", Dr.Current.Item("CLIENTEFATTURAZIONE"), "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
                End If
                TableCell.Text = Dr.Current.Item("CLIENTEFATTURAZIONE") & " - " & TabellaTemp2.Item(Dr.Current.Item("CLIENTEFATTURAZIONE"))
                TableCell.ToolTip = Dr.Current.Item("CLIENTEFATTURAZIONE") & " - " & TabellaTemp2.Item(Dr.Current.Item("CLIENTEFATTURAZIONE"))
                TableCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & Dr.Current.Item("CLIENTEFATTURAZIONE") & "&modalitascheda=visualizza", ""))

                TableRow.Cells.Add(TableCell)

                If ListaParametri.ContainsKey("VISUALIZZAINDIRIZZOALTERNATIVO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAINDIRIZZOALTERNATIVO")) Then
                    'VISUALIZZO L'INDIRIZZO ALTERNATIVO
                    TableCell = New TableCell

                    'INDIRIZZO ALTERNATIVO 
                    TableCell = New TableCell
                    TableCell.Width = Unit.Percentage(12)
                    If (Dr.Current.Item("INDIRIZZOALTERNATIVO") & "") <> "" Then
                        ' CInt needs a numeric INDIRIZZOALTERNATIVO. The address is shown as
                        ' Via,Civico CAP Localita Provincia in both text and tooltip.
                        Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(Cn, CInt(Dr.Current.Item("INDIRIZZOALTERNATIVO")))
                        TableCell.Text = Indirizzo.Via & "," & Indirizzo.Civico & " " & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                        TableCell.ToolTip = Indirizzo.Via & "," & Indirizzo.Civico & " " & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                    Else
                        TableCell.Text = " "
                    End If
                    TableRow.Cells.Add(TableCell)
                End If

                'TotaleDocumento
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(10)
                TableCell.HorizontalAlign = HorizontalAlign.Right
                ' The document total is TOTALE plus TOTALEIMPOSTE, while the next column shows
                ' TOTALE alone as the taxable amount. For example, 100 and 22 give 122, formatted
                ' with 2 decimals and current culture separators.
                TableCell.Text = Decimal.Parse(Dr.Current.Item("TOTALE") + Dr.Current.Item("TOTALEIMPOSTE")).ToString("N" & NumeroDecimaliTotali)
                TableRow.Cells.Add(TableCell)

                'TotaleImponibile
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(10)
                TableCell.HorizontalAlign = HorizontalAlign.Right
                TableCell.Text = Decimal.Parse(Dr.Current.Item("TOTALE")).ToString("N" & NumeroDecimaliTotali)
                TableRow.Cells.Add(TableCell)


                ' Bottone Folder (Archiviato/Non Archiviato)
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(2)
                TableCell.HorizontalAlign = HorizontalAlign.Center
                ButtonSmile = New HtmlInputButton
                ' STAMPATO selects the archive icon: ButtonTick when True, ButtonClose otherwise,
                ' each with a matching tooltip.
                If Boolean.Parse(Dr.Current.Item("STAMPATO")) Then
                    ButtonSmile.Attributes.Add("class", "ButtonTick")
                    If Language.ContainsKey("docarchiviato") Then
                        TableCell.ToolTip = Language("docarchiviato")
                    Else
                        TableCell.ToolTip = "docarchiviato"
                    End If
                Else
                    ButtonSmile.Attributes.Add("class", "ButtonClose")
                    If Language.ContainsKey("docnonarchiviato") Then
                        TableCell.ToolTip = Language("docnonarchiviato")
                    Else
                        TableCell.ToolTip = "docnonarchiviato"
                    End If
                End If
                TableCell.Controls.Add(ButtonSmile)
                TableRow.Cells.Add(TableCell)


                If Not (ListaTipiDocAutorizzati.IndexOf("FATTURAPROFORMA") = -1) Then
                    ' Stato di invio del documento
                    TableCell = New TableCell
                    TableCell.Width = Unit.Percentage(2)


                    ButtonSmile = New HtmlInputButton

                    ' Maps the INVIATO code to StatoInvioDocumento. Only inviato gets the tick.
                    ' The transit, queue and version states share ButtonRettangolo and differ only
                    ' by tooltip. Nonspedito and any unmapped value show ButtonClose.
                    Select Case ConvertiStatoInvio_DaCodice_AEnumeratore(Login, Utility, (Dr.Current.Item("INVIATO") & "").ToString())
                        Case StatoInvioDocumento.Nonspedito
                            ButtonSmile.Attributes.Add("class", "ButtonClose")
                            If Language.ContainsKey("docnoninviato") Then
                                TableCell.ToolTip = Language("docnoninviato")
                            Else
                                TableCell.ToolTip = "docnoninviato"
                            End If
                        Case StatoInvioDocumento.Inareatransito
                            ButtonSmile.Attributes.Add("class", "ButtonRettangolo")
                            If Language.ContainsKey("docinareatransito") Then
                                TableCell.ToolTip = Language("docinareatransito")
                            Else
                                TableCell.ToolTip = "docinareatransito"
                            End If
                        Case StatoInvioDocumento.incodadiinvio
                            ButtonSmile.Attributes.Add("class", "ButtonRettangolo")
                            If Language.ContainsKey("docincodadiinvio") Then
                                TableCell.ToolTip = Language("docincodadiinvio")
                            Else
                                TableCell.ToolTip = "docincodadiinvio"
                            End If
                        Case StatoInvioDocumento.inviato
                            ButtonSmile.Attributes.Add("class", "ButtonTick")
                            If Language.ContainsKey("docinviato") Then
                                TableCell.ToolTip = Language("docinviato")
                            Else
                                TableCell.ToolTip = "docinviato"
                            End If
                        Case StatoInvioDocumento.Inareatransitoversione
                            ButtonSmile.Attributes.Add("class", "ButtonRettangolo")
                            If Language.ContainsKey("docinareatransitoversione") Then
                                TableCell.ToolTip = Language("docinareatransitoversione")
                            Else
                                TableCell.ToolTip = "docinareatransitoversione"
                            End If
                        Case StatoInvioDocumento.incodadiinvioversione
                            ButtonSmile.Attributes.Add("class", "ButtonRettangolo")
                            If Language.ContainsKey("docincodadiinvioversione") Then
                                TableCell.ToolTip = Language("docincodadiinvioversione")
                            Else
                                TableCell.ToolTip = "docincodadiinvioversione"
                            End If
                        Case StatoInvioDocumento.inviatoversione
                            ButtonSmile.Attributes.Add("class", "ButtonRettangolo")
                            If Language.ContainsKey("docinviatoversione") Then
                                TableCell.ToolTip = Language("docinviatoversione")
                            Else
                                TableCell.ToolTip = "docinviatoversione"
                            End If
                        Case Else
                            ButtonSmile.Attributes.Add("class", "ButtonClose")
                            If Language.ContainsKey("docnoninviato") Then
                                TableCell.ToolTip = Language("docnoninviato")
                            Else
                                TableCell.ToolTip = "docnoninviato"
                            End If
                    End Select

                    TableCell.Controls.Add(ButtonSmile)
                    TableRow.Cells.Add(TableCell)
                End If


                'MENU A TENDINA
                TableBody_CascadeMenu(TableRow, Dr)

                ' The row now ends with the menu cell from TableBody_CascadeMenu, matching the
                ' header's last column.
                ResultTable.Rows.Add(TableRow)
            End While

            Cn.Close()

            Return ResultTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not Cn.State = ConnectionState.Closed Then Cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds a row's last cell: a button linked to a CascadeMenu whose entries open the invoice on
    ''' page 9. The view entries, same tab and new tab, are added for every row. The edit entries
    ''' appear only for rows not locked by another session, the same test as the number cell. The
    ''' menu itself goes into this control, not the cell.
    ''' </summary>
    Private Sub TableBody_CascadeMenu(ByRef Row As TableRow, ByVal RigheDati As System.Collections.IEnumerator)
        Try
            'MENU A TENDINA
            Dim TableCell As New TableCell
            TableCell.Width = Unit.Percentage(2)
            TableCell.HorizontalAlign = HorizontalAlign.Center
            Dim ButtonMenu As New HtmlInputButton
            ' Button and menu ids embed CHIAVE, which keeps them distinct only while CHIAVE
            ' differs between rows.
            ButtonMenu.ID = "ButtonMenu_" & RigheDati.Current.Item("CHIAVE")
            ButtonMenu.Attributes.Add("class", "ButtonDownload")

            Dim MenuTitle As String = ""
            If Language.ContainsKey("azioni") Then
                MenuTitle = Language("azioni")
            Else
                MenuTitle = "azioni"
            End If
            Dim MenuAzioneRiga As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current.Item("CHIAVE"), Me.ClientID, True, False, MenuTitle, 0)

            'AGGIUNGO I LINK DEL MENU
            Dim Separatore As Boolean = False

            Dim UrlAzione As String
            UrlAzione = "app=" & ParametroScript("app")
            UrlAzione &= "&page=9"
            UrlAzione &= "&chiavefattura=" & RigheDati.Current.Item("CHIAVE")
            UrlAzione &= "&provenienza=ricercaxtestata"
            GeneraUrl(UrlAzione, True, True, True, True, True)


            If Language.ContainsKey("visualizzafattura") Then
                MenuTitle = Language("visualizzafattura")
            Else
                MenuTitle = "visualizzafattura"
            End If
            MenuAzioneRiga.AddButton("window.location.href = 'default.aspx?" & UrlAzione & "&modalitascheda=visualizza';", "ButtonAccept", MenuTitle, ControlliGrafici.CascadeMenu.Direzione.Destra)

            If Language.ContainsKey("visualizzafatturainnuovascheda") Then
                MenuTitle = Language("visualizzafatturainnuovascheda")
            Else
                MenuTitle = "visualizzafatturainnuovascheda"
            End If
            MenuAzioneRiga.AddButton(Utility.CreaScriptCambioTab("default.aspx?" & UrlAzione & "&modalitascheda=visualizza", ""), "ButtonAccept", MenuTitle, ControlliGrafici.CascadeMenu.Direzione.Destra)

            ' Same lock test as the number cell's double-click, so the menu never offers editing a
            ' row that another session holds.
            If Not RigheDati.Current.Item("INUSE") OrElse (CBool(RigheDati.Current.Item("INUSE")) AndAlso RigheDati.Current.Item("USERINUSE") & "" = Login.SessionID) Then
                If Language.ContainsKey("modificafattura") Then
                    MenuTitle = Language("modificafattura")
                Else
                    MenuTitle = "modificafattura"
                End If
                MenuAzioneRiga.AddButton("window.location.href = 'default.aspx?" & UrlAzione & "&modalitascheda=modifica';", "ButtonModify", MenuTitle, ControlliGrafici.CascadeMenu.Direzione.Destra)

                If Language.ContainsKey("visualizzafatturainnuovascheda") Then
                    MenuTitle = Language("visualizzafatturainnuovascheda")
                Else
                    MenuTitle = "visualizzafatturainnuovascheda"
                End If
                MenuAzioneRiga.AddButton(Utility.CreaScriptCambioTab("default.aspx?" & UrlAzione & "&modalitascheda=modifica", ""), "ButtonModify", MenuTitle, ControlliGrafici.CascadeMenu.Direzione.Destra)
            End If

            ' The menu is added before LinkToControl ties it to the button, opening on left click
            ' to the right.
            Me.Controls.Add(MenuAzioneRiga)
            MenuAzioneRiga.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
            TableCell.Controls.Add(ButtonMenu)
            Row.Cells.Add(TableCell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the pager shown only when TotalPage exceeds 1: start, back, page box, go, forward and
    ''' end. Each button posts its own azione with the full state, including actualpage and the
    ''' recounted totalpage, which PageForward, PageEnd and PageGo clamp against on the next
    ''' request.
    ''' </summary>
    Private Function TableFooter() As Table
        Try
            Dim FooterTable As New Table
            FooterTable.CssClass = "FooterTable"
            FooterTable.Width = Unit.Percentage(100)
            FooterTable.CellSpacing = 0
            FooterTable.CellPadding = 0

            Dim FooterRow As New TableRow
            FooterRow.CssClass = "Pager"
            Dim CellaPaginazione As New TableCell
            CellaPaginazione.HorizontalAlign = HorizontalAlign.Center

            'BUTTON START
            Dim ButtonPageStart As New HtmlInputButton
            ' PageStart, PageBackward, PageForward and PageEnd are the ids the keyboard keys set
            ' in StampaCorpo target.
            ButtonPageStart.ID = "PageStart"
            ButtonPageStart.Attributes.Add("Class", "LeftArrowAll")
            If Language.ContainsKey("start") Then
                ButtonPageStart.Attributes.Add("Title", Language("start"))
            Else
                ButtonPageStart.Attributes.Add("Title", "start")
            End If
            'CREO LA STRINGA CON I VECCHI PARAMETRI
            Dim UrlAzione As String = "app=" & ParametroScript("app")
            UrlAzione &= "&page=" & ParametroScript("page")
            UrlAzione &= "&azione=pagestart"
            GeneraUrl(UrlAzione, True, True, True, True, True)
            ButtonPageStart.Attributes.Add("onclick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "','POST');")
            CellaPaginazione.Controls.Add(ButtonPageStart)

            'BUTTON BACKWARD
            ButtonPageStart = New HtmlInputButton
            ButtonPageStart.ID = "PageBackward"
            ButtonPageStart.Attributes.Add("Class", "LeftArrow")
            If Language.ContainsKey("backward") Then
                ButtonPageStart.Attributes.Add("Title", Language("backward"))
            Else
                ButtonPageStart.Attributes.Add("Title", "backward")
            End If
            'CREO LA STRINGA CON I VECCHI PARAMETRI
            UrlAzione = "app=" & ParametroScript("app")
            UrlAzione &= "&page=" & ParametroScript("page")
            UrlAzione &= "&azione=pagebackward"
            GeneraUrl(UrlAzione, True, True, True, True, True)
            ButtonPageStart.Attributes.Add("onclick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "','POST');")
            CellaPaginazione.Controls.Add(ButtonPageStart)


            Dim LabelPage = New Label
            LabelPage.CssClass = "Label"
            If Language.ContainsKey("page") Then
                LabelPage.Text = Language("page")
            Else
                LabelPage.Text = "page"
            End If
            CellaPaginazione.Controls.Add(LabelPage)

            Dim InputPage = New TextBox
            InputPage.CssClass = "InputPage"
            InputPage.ID = "InputPage"
            InputPage.MaxLength = 5
            InputPage.Attributes.Add("Size", "5")
            ' Shows the page as adjusted by the paging action.
            InputPage.Text = ActualPage.ToString
            CellaPaginazione.Controls.Add(InputPage)

            LabelPage = New Label
            LabelPage.CssClass = "Label"
            If Language.ContainsKey("of") Then
                LabelPage.Text = Language("of")
            Else
                LabelPage.Text = "of"
            End If
            LabelPage.Text &= " " & TotalPage.ToString
            CellaPaginazione.Controls.Add(LabelPage)

            'BUTTON GO
            Dim ButtonPageGo = New HtmlInputButton
            ButtonPageGo.Attributes.Add("Class", "ButtonGo")
            'CREO LA STRINGA CON I VECCHI PARAMETRI
            UrlAzione = "app=" & ParametroScript("app")
            UrlAzione &= "&page=" & ParametroScript("page")
            UrlAzione &= "&azione=pagego"
            GeneraUrl(UrlAzione, True, True, True, True, True)
            ' The typed page is read at click time through the bare JavaScript name
            ' ClientID_InputPage, which browsers resolve to the element with that id. It is
            ' URI-encoded, then checked and clamped by PageGo.
            UrlAzione &= "&inputpage='+ encodeURIComponent(" & Me.ClientID & "_InputPage.value) + '"
            ButtonPageGo.Attributes.Add("onclick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "','POST');")
            If Language.ContainsKey("go") Then
                ButtonPageGo.Value = Language("go")
            Else
                ButtonPageGo.Value = "go"
            End If
            CellaPaginazione.Controls.Add(ButtonPageGo)


            'BUTTON FORWARD
            ButtonPageStart = New HtmlInputButton
            ButtonPageStart.ID = "PageForward"
            ButtonPageStart.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                ButtonPageStart.Attributes.Add("Title", Language("forward"))
            Else
                ButtonPageStart.Attributes.Add("Title", "forward")
            End If
            'CREO LA STRINGA CON I VECCHI PARAMETRI
            UrlAzione = "app=" & ParametroScript("app")
            UrlAzione &= "&page=" & ParametroScript("page")
            UrlAzione &= "&azione=pageforward"
            GeneraUrl(UrlAzione, True, True, True, True, True)
            ButtonPageStart.Attributes.Add("onclick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "')")
            CellaPaginazione.Controls.Add(ButtonPageStart)


            ButtonPageStart = New HtmlInputButton
            ButtonPageStart.ID = "PageEnd"
            ButtonPageStart.Attributes.Add("Class", "RightArrowAll")
            If Language.ContainsKey("forward") Then
                ButtonPageStart.Attributes.Add("Title", Language("forward"))
            Else
                ButtonPageStart.Attributes.Add("Title", "forward")
            End If
            'CREO LA STRINGA CON I VECCHI PARAMETRI
            UrlAzione = "app=" & ParametroScript("app")
            UrlAzione &= "&page=" & ParametroScript("page")
            UrlAzione &= "&azione=pageend"
            GeneraUrl(UrlAzione, True, True, True, True, True)
            ButtonPageStart.Attributes.Add("onclick", "AjaxExecute('" & UrlAzione & "','" & ParametroScript("container1") & "')")
            CellaPaginazione.Controls.Add(ButtonPageStart)


            FooterRow.Cells.Add(CellaPaginazione)
            FooterTable.Rows.Add(FooterRow)

            Return FooterTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Steps back one page without going below 1: page 3 becomes 2, page 1 stays 1.
    ''' </summary>
    Private Sub PageBackward()
        If ActualPage > 1 Then
            ActualPage = ActualPage - 1
        Else
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Steps forward while below TotalPage; otherwise it lands on TotalPage. With 5 pages, 2
    ''' becomes 3 and 5 stays 5, and an ActualPage of 0 also jumps to 5.
    ''' </summary>
    Private Sub PageForward()
        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage = ActualPage + 1
        Else
            ActualPage = TotalPage
        End If
    End Sub

    Private Sub PageStart()
        ActualPage = 1
    End Sub

    ''' <summary>
    ''' Jumps to the totalpage the request carried. TableBody recounts afterwards but does not clamp
    ''' ActualPage again.
    ''' </summary>
    Private Sub PageEnd()
        ActualPage = TotalPage
    End Sub

    ''' <summary>
    ''' Reads the typed page through the numeric validator and treats a blank result as 0. The value
    ''' is then clamped between 1 and the request's TotalPage: with 7 pages, 12 becomes 7, 0 becomes
    ''' 1, and 4 stays 4.
    ''' </summary>
    Private Sub PageGo()
        If Utility.ValidateString(Request.Item("inputpage"), TelnoVan.TelnoVan.MatchType.Numeric).Trim = "" Then
            ActualPage = 0
        Else
            ActualPage = Long.Parse(Utility.ValidateString(Request.Item("inputpage"), TelnoVan.TelnoVan.MatchType.Numeric))
        End If

        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub

End Class
