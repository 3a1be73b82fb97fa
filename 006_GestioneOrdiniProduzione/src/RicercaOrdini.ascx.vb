' Renders a production-order search screen as a user control whose content is built entirely in
' code and refreshed through AjaxExecute calls. A first request with no action emits three empty
' DIVs and a script that posts back with azione=caricatabella; that and later requests (paging,
' sorting, filtering, mode changes) re-enter Page_Load, which runs InizializzaValori and then
' dispatches on azione. No server state survives between requests: every generated script rebuilds
' the query string through GeneraUrl, carrying containers, search fields, page, sort column and
' mode, and InizializzaValori reads them back with configured defaults. Within one table render,
' StampaTabella shares one ODBC connection across the toolbar, filters and data grid.
' StampaTabella_Dati must run before the pager check because it recomputes TotalPage from a COUNT
' query.
Imports System.Data.Odbc
Imports System.Web.UI
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniOrdiniProduzione
Imports TelnoVan.TelnoVan
Imports System.Web.UI.WebControls

''' <summary>
''' The control adds every element to its own Controls collection in the order it is built, so the
''' order of calls in StampaTabella is also the visual order: tab script, toolbar, heading with
''' extra filters, scroll table, keyboard manager. Row menus are also added to Me.Controls, so they
''' come after the grid in the output.
''' </summary>
Public Class RicercaOrdini
    Inherits System.Web.UI.UserControl

#Region " VARIABILI DI PAGINA "
    ''' <summary>
    ''' Session login read from Session("PWLOGIN") on every load; it supplies the user for error
    ''' logging, the company database connection string, the session ID used to recognise row locks,
    ''' and company parameters such as TRUNCATEDESC.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Helper built from Login on each request; every method here uses it for dictionaries,
    ''' configuration lookups, logging, string validation, pagination SQL and tab-switch scripts.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translation table for the application. Every caption follows the same pattern: look the key
    ''' up and, when it is missing, show the key itself, so a missing entry never raises an error,
    ''' it only shows an untranslated key.
    ''' </summary>
    Private Language As Dictionary(Of String, String)

    ''' <summary>
    ''' Per-application function switches from Utility.GetFunctions; values are strings parsed on
    ''' use with Boolean.Parse or implicit conversion. Its NUMERODECIMALI entry overrides the one in
    ''' ListaParametri.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Per-application parameters from Utility.GetParameters. Keys here enable the extra filters
    ''' (FILTAGGT_*), the commessa column, order management and the manual-deposit lines.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)

    ''' <summary>
    ''' Page size used both for the pagination clause and for the TotalPage computation; defaults to
    ''' 20 unless RIGHEPERPAGINA is set.
    ''' </summary>
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' Read from the request so PageForward and PageGo can clamp before the query runs, then
    ''' replaced by StampaTabella_Dati with the real page count of the current filter.
    ''' </summary>
    Private TotalPage As Integer
    ''' <summary>
    ''' One-based page number carried in the query string as actualpage; it defaults to 1 whenever
    ''' the parameter is absent, which is how a new search lands back on the first page.
    ''' </summary>
    Private ActualPage As Integer
    ''' <summary>
    ''' Column name placed directly in the ORDER BY clause and compared against the column names
    ''' passed to the sort buttons; StampaTabella_Dati only uses it when it matches the
    ''' word-character pattern.
    ''' </summary>
    Private Ord_Dettaglio As String
    ''' <summary>
    ''' Sort direction as the Italian words crescente or decrescente; each comparison lowercases it,
    ''' and any other value produces no direction keyword.
    ''' </summary>
    Private Ord_Verso As String
    Private NumeroRigheAutocompletamento As Integer
    ''' <summary>
    ''' Decimal count used in the "N" format string for every quantity cell, so 2 gives "N2" and 0
    ''' gives whole numbers.
    ''' </summary>
    Private NumeroDecimali As Integer
    Private FormatoDecimali As System.Globalization.NumberFormatInfo

    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniLogistica As PWKernel.FunzioniLogistica
    Private FunzioniStampe As PWKernel.FunzioniStampe
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche

    ''' <summary>
    ''' Search mode driving which key filter is required, which header title and columns appear and
    ''' which popup fields exist: perlinea, perchiusuraordini, perordine, perprodotto or
    ''' percommessa.
    ''' </summary>
    Private ModalitaRicerca As String
    ''' <summary>
    ''' User module flags for label management; its ETICHDASTAMP entry decides whether the
    ''' label-print dropdown is offered and included in the mode-change script.
    ''' </summary>
    Private ListaModuliEtich As Dictionary(Of String, String)
    ''' <summary>
    ''' When true, adds a commessa column and filter, narrows the product column by 10 percent and
    ''' makes GeneraUrl send cercacommessa.
    ''' </summary>
    Private MostraCommessa As Boolean
    ''' <summary>
    ''' Company setting that adds the truncating CSS class to the product cell, whose tooltip still
    ''' carries the full text.
    ''' </summary>
    Private truncateDesc As Boolean = False

#End Region

#Region " PAGE_INIT "
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' A fixed ID gives a predictable ClientID, so the client element names assembled in
        ' GeneraUrl and the scripts (such as ClientID & "_TextCercaAnno") match the controls
        ' rendered by earlier requests.
        Me.ID = "RicercaOrdini"
    End Sub
#End Region

#Region " PAGE_LOAD "
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Everything below depends on this login; the same object is handed to Utility and to
        ' every kernel helper created in InizializzaValori.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            'Recupero le variabili di pagina
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")
            ' Must run before the Select because every branch reads page, sort, mode and
            ' configuration fields that only this call fills in.
            InizializzaValori()
            ' Appending an empty string turns a missing parameter into "", so an absent azione
            ' falls through to Case Else and renders the container shell.
            Select Case (Request("azione") & "").Trim.ToLower
                Case "caricatabella"
                    StampaTabella()
                    ' After the table, an informazioni value opens an information window in
                    ' container2; it is only checked on table loads.
                    If (Request("informazioni") & "").Trim <> "" Then
                        LanciaWindowInformazioni()
                    End If
                ' Paging actions first adjust ActualPage from the posted actualpage and totalpage,
                ' then render; the render recomputes TotalPage for the pager text.
                Case "pagebackward"
                    PageBackward()
                    StampaTabella()
                Case "pageforward"
                    PageForward()
                    StampaTabella()
                Case "pagego"
                    PageGo()
                    StampaTabella()
                ' Returning to the desktop emits a redirect script instead of any table.
                Case "tornaadesktop"
                    TornaADesktop()
                Case Else
                    ' Reached on the first request, when no azione is posted; it builds the empty
                    ' containers and the script that requests the table.
                    GeneraContainer()
            End Select
        Catch ex As Exception
            ' Any exception in the dispatch is logged against the user and the control renders
            ' whatever had been added before the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region


#Region " INIZIALIZZA VALORI "
    Private Sub InizializzaValori()
        Try
            ' Both dictionaries are keyed by the app parameter of the request, so every generated
            ' URL must carry app for the next request to read the same configuration.
            ListaFunzioni = Utility.GetFunctions(Request("app"))
            ListaParametri = Utility.GetParameters(Request("app"))
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniLogistica = New PWKernel.FunzioniLogistica(Login)
            FunzioniStampe = New PWKernel.FunzioniStampe(Login)
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
            'Formattazione dei decimali con i parametri aziendali.
            FormatoDecimali = New System.Globalization.NumberFormatInfo
            FormatoDecimali.CurrencyDecimalSeparator = ","
            NumeroDecimali = 0
            ' Parameters give the base decimal count and functions override it: with
            ' NUMERODECIMALI 2 in parameters and 3 in functions, NumeroDecimali ends as 3. A
            ' non-numeric value makes Integer.Parse throw.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri("NUMERODECIMALI") & "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If
            ' Because the whole method sits in one Try, a non-numeric actualpage or totalpage
            ' stops initialisation here and every later field keeps its default value.
            If (Request("actualpage") & "") <> "" Then
                ActualPage = Integer.Parse(Request("actualpage"))
            Else
                ActualPage = 1
            End If
            If (Request("totalpage") & "") <> "" Then
                TotalPage = Integer.Parse(Request("totalpage"))
            Else
                TotalPage = 1
            End If
            ' Sort column precedence: the request value, then the ORDINAMENTODEFAULTRICERCAORDINE
            ' function, then DATACONSEGNARICHIESTA, which StampaTabella_Dati expands into a
            ' four-column ordering.
            If (Request("orddettaglio") & "").Trim <> "" Then
                Ord_Dettaglio = Request("orddettaglio")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTRICERCAORDINE") AndAlso (ListaFunzioni("ORDINAMENTODEFAULTRICERCAORDINE") & "").Trim <> "" Then
                    Ord_Dettaglio = ListaFunzioni("ORDINAMENTODEFAULTRICERCAORDINE")
                Else
                    Ord_Dettaglio = "DATACONSEGNARICHIESTA"
                End If
            End If
            ' Direction follows the same precedence; only the configured default is lowercased,
            ' while a request value is used as sent and lowercased at each comparison.
            If (Request("ordverso") & "").Trim <> "" Then
                Ord_Verso = Request("ordverso")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTVERSORICERCAORDINE") AndAlso (ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAORDINE") & "").Trim <> "" Then
                    Ord_Verso = ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAORDINE").ToLower
                Else
                    Ord_Verso = "crescente"
                End If
            End If
            ' The configured string is converted implicitly to Integer; a non-numeric value throws
            ' and ends initialisation.
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") Then
                NumeroRigheAutocompletamento = ListaParametri("RIGHEXAUTOCOMPLETAMENTO")
            Else
                NumeroRigheAutocompletamento = 5
            End If
            ' Mode falls back to perlinea, matching the dropdown default chosen in
            ' StampaTabella_ToolBar_Caption.
            If (Request("modalitaricerca") & "") <> "" Then
                ModalitaRicerca = Request("modalitaricerca")
            Else
                ModalitaRicerca = "perlinea"
            End If
            ListaModuliEtich = Utility.GetUserModules("GestioneEtichette")
            MostraCommessa = False
            ' Boolean.Parse accepts True or False in any letter case; other text throws and is
            ' caught below.
            If ListaParametri.ContainsKey("MOSTRACOMMESSA") AndAlso (ListaParametri("MOSTRACOMMESSA") & "").Trim <> "" Then
                MostraCommessa = Boolean.Parse((ListaParametri("MOSTRACOMMESSA") & "").Trim)
            End If
            ' Read from the company parameters in the login rather than from the application
            ' configuration.
            If Login.ParametriAziendali.ContainsKey("TRUNCATEDESC") AndAlso (Login.ParametriAziendali("TRUNCATEDESC") & "").Trim <> "" Then
                truncateDesc = Boolean.Parse((Login.ParametriAziendali("TRUNCATEDESC") & "").Trim)
            End If
            ' Default page size of 20, replaced by RIGHEPERPAGINA through implicit
            ' string-to-Integer conversion when that function is set.
            NumeroRighePerPagina = 20
            If ListaFunzioni.ContainsKey("RIGHEPERPAGINA") AndAlso (ListaFunzioni("RIGHEPERPAGINA") & "").Trim <> "" Then
                NumeroRighePerPagina = ListaFunzioni("RIGHEPERPAGINA")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " GENERA CONTAINER "
    ''' <summary>
    ''' First-request shell: three DIVs become the AJAX targets used throughout the control,
    ''' Container1 for the grid itself, Container2 for action results and Container3 for popups and
    ''' lock information.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            'Creazione dei container.
            Dim GenericControl As HtmlControls.HtmlGenericControl
            GenericControl = New HtmlControls.HtmlGenericControl("DIV")
            ' Rendered ids become ClientID & "_Container1" and so on, the same names appended to
            ' the URL below so later requests can address them.
            GenericControl.ID = "Container1"
            Me.Controls.Add(GenericControl)
            GenericControl = New HtmlControls.HtmlGenericControl("DIV")
            GenericControl.ID = "Container2"
            Me.Controls.Add(GenericControl)
            GenericControl = New HtmlControls.HtmlGenericControl("DIV")
            GenericControl.ID = "Container3"
            Me.Controls.Add(GenericControl)

            ' The URL is later placed inside AjaxExecute('...'), so each piece must be a valid
            ' fragment of a single-quoted JavaScript literal; JsEncode escapes server values for
            ' that context.
            Dim Url As String = "app=" & JsEncode(Request("app"))
            Url &= "&page=" & JsEncode(Request("page"))
            Url &= "&azione=caricatabella"
            Url &= "&container1=" & Me.ClientID & "_Container1"
            Url &= "&container2=" & Me.ClientID & "_Container2"
            Url &= "&container3=" & Me.ClientID & "_Container3"
            ' The fragment closes the literal, calls encodeURIComponent on the validated search
            ' text in the browser, and reopens the literal, so the search text is URL-encoded when
            ' the script runs rather than on the server.
            Url &= "&cercanumeroordine='+ encodeURIComponent('" & Utility.ValidateString(Request("cercanumeroordine") & "", TelnoVan.TelnoVan.MatchType.Stringa) & "')+'"
            Url &= "&cercalineaproduzione='+ encodeURIComponent('" & Utility.ValidateString(Request("cercalineaproduzione") & "", TelnoVan.TelnoVan.MatchType.Stringa) & "')+'"
            Url &= "&cercaprodotto='+ encodeURIComponent('" & Utility.ValidateString(Request("cercaprodotto") & "", TelnoVan.TelnoVan.MatchType.Stringa) & "')+'"
            Url &= "&cercaanno=" & JsEncode(Request("cercaanno"))
            ' Only a missing parameter (Nothing) applies FILTRASTATODEFAULT; a posted empty value
            ' keeps no state filter. With a default of Z, the first load asks for orders whose
            ' STATOORDINE is not F.
            If (Request("cercastatoordine") Is Nothing) Then
                If ListaFunzioni.ContainsKey("FILTRASTATODEFAULT") AndAlso (ListaFunzioni("FILTRASTATODEFAULT") & "").Trim <> "" Then
                    Url &= "&cercastatoordine=" & ListaFunzioni("FILTRASTATODEFAULT")
                End If
            Else
                Url &= "&cercastatoordine=" & JsEncode(Request("cercastatoordine"))
            End If
            Url &= "&modalitaricerca=" & JsEncode(Request("modalitaricerca"))
            Dim ContainerScript As HtmlControls.HtmlGenericControl
            ContainerScript = New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The script runs as the page loads and posts the built query back to this control
            ' with azione=caricatabella, filling Container1 with the full search screen.
            ContainerScript.InnerHtml = "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container1','POST');"
            Me.Controls.Add(ContainerScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " STAMPA TABELLA "
    Private Sub StampaTabella()
        ' One connection serves the toolbar count query, the line-load lookup, the data query and
        ' the per-row lookups in the cascade menus.
        Dim DBData As New OdbcConnection
        Try
            'Connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'Creazione della toolbar 
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' Updates the hosting tab caption before any other content is emitted.
            Script.InnerHtml = Utility.CreaScriptAggirnaTab("Ord. Prod.", "Ricerca Ordini Produzione")
            Me.Controls.Add(Script)
            ' Toolbar and heading are added to Me.Controls before the scroll table, which fixes
            ' their order on screen.
            StampaTabella_ToolBar(DBData)
            StampaTabella_Intestazione()
            'Creazione della tabella che conterrà tutti i dettagli in modalità CoolGrid
            Dim TableScroll As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containerordprod", 95)
            Me.Controls.Add(TableScroll)
            TableScroll.Header = StampaTabella_HeaderRow()
            ' The body is built before the pager test because StampaTabella_Dati overwrites
            ' TotalPage with ceil(rows / page size); with 45 rows and 20 per page TotalPage
            ' becomes 3 and the pager is shown, while 0 or 1 page hides it.
            TableScroll.Body = StampaTabella_Dati(DBData)
            'Aggiunge la toolbar per lo scroll
            If TotalPage <> 0 AndAlso TotalPage <> 1 Then
                TableScroll.Footer = StampaTabella_Paginazione()
            End If
            'Aggiunge la gestione della tastiera
            Dim KeyboardButtons As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            With KeyboardButtons
                ' Enter triggers the search button rendered by StampaTabella_HerderRow_Filtri,
                ' whose ID is ButtonCerca inside this control.
                .EnterKey = Me.ClientID & "_ButtonCerca"
            End With
            Dim KeyboarManagerControl As New ControlliGrafici.KeyboardManager(Login, KeyboardButtons, "ricercaordprod")
            Me.Controls.Add(KeyboarManagerControl)
            ' Closed here on success; the Finally covers the failure path.
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' ConnectionState.Closed has value 0, so any non-zero state is treated as open and
            ' closed.
            If DBData.State Then
                DBData.Close()
            End If
        End Try
    End Sub
#End Region

#Region " STAMPA TABELLA - TOOLBAR "
    ''' <summary>
    ''' Builds the toolbar buttons according to configuration and mode. Every action button posts to
    ''' page 2 of the app with GeneraUrl appending the full current search state, and results go to
    ''' container2. The toolbar is added to the control only as the last step, so any exception
    ''' while building it leaves the screen without a toolbar.
    ''' </summary>
    Private Sub StampaTabella_ToolBar(ByRef DBData As OdbcConnection)
        Try
            'CREA LA TOOLBAR PER LA TABELLA DELLA RICERCA ORDINI DI PRODUZIONE
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolricercaordprod", False)
            ToolBar.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard
            Dim ScriptButtonPage As String = ""
            Dim NomePulsante As String = ""
            ' Caption lookup with the key as fallback, the pattern used for every button below.
            If Language.ContainsKey("reportproduzionegiornaliera") Then
                NomePulsante = Language("reportproduzionegiornaliera")
            Else
                NomePulsante = "reportproduzionegiornaliera"
            End If
            ScriptButtonPage = "app=" & JsEncode(Request("app"))
            ScriptButtonPage &= "&page=2"
            ScriptButtonPage &= "&azione=generareportrilevazioniprod"
            ' All six flags are true, so the report receives containers, search fields, page,
            ' sort, mode and label mode exactly as on screen.
            GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
            ' The F2 key is bound to the daily production report button.
            ToolBar.AddButton("AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonFilePdf", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)
            'Aggiunta pulsante visualizzacarico
            ScriptButtonPage = "app=" & JsEncode(Request("app"))
            ScriptButtonPage &= "&page=2"
            ScriptButtonPage &= "&azione=visualizzacaricoprod"
            GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
            If Language.ContainsKey("visualizzacaricoprod") Then
                NomePulsante = Language("visualizzacaricoprod")
            Else
                NomePulsante = "visualizzacaricoprod"
            End If
            ToolBar.AddButton("AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonAccept", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key)

            'Tasto detto crea preuscita
            Dim ModuliMagazzino As Dictionary(Of String, String) = Utility.GetUserModules("GestioneMagazzino")
            ' The pick-list button appears only when the warehouse module flag LISTEMOVIMENTAZIONI
            ' is present, non-empty and True.
            If ModuliMagazzino.ContainsKey("LISTEMOVIMENTAZIONI") AndAlso ModuliMagazzino("LISTEMOVIMENTAZIONI") <> "" AndAlso Boolean.Parse(ModuliMagazzino("LISTEMOVIMENTAZIONI")) Then
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=crealistaprelievo"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                If Language.ContainsKey("crealistaprelievo") Then
                    NomePulsante = Language("crealistaprelievo")
                Else
                    NomePulsante = "crealistaprelievo"
                End If
                ToolBar.AddButton("AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonPackageDown", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key)
            End If

            ' Order management needs the GESTISCIORDINE parameter; then the function
            ' GESTISCIVERSAMENTI alone is enough, otherwise the function GESTISCIORDINE decides.
            If ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaParametri("GESTISCIORDINE") & "") Then
                Dim GestisciOrdine As Boolean
                If ListaFunzioni.ContainsKey("GESTISCIVERSAMENTI") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIVERSAMENTI") & "") Then
                    GestisciOrdine = True
                Else
                    GestisciOrdine = ListaFunzioni.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIORDINE") & "")
                End If
                If GestisciOrdine Then
                    ' Counts pending rows in tm_import_vers; the temporary-deposits button appears
                    ' only when at least one exists.
                    Dim SQLCommand As String = "SELECT COUNT(*) from tm_import_vers"
                    Dim Command As New OdbcCommand(SQLCommand, DBData)
                    'Visualizzazione versamenti temporanei
                    If Command.ExecuteScalar > 0 Then
                        ScriptButtonPage = "app=" & JsEncode(Request("app"))
                        ScriptButtonPage &= "&page=2"
                        ScriptButtonPage &= "&azione=versamentitemporanei"
                        GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                        If Language.ContainsKey("at_versamentitemporanei") Then
                            NomePulsante = Language("at_versamentitemporanei")
                        Else
                            NomePulsante = "at_versamentitemporanei"
                        End If
                        ToolBar.AddButton("AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonError", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key)    'Aggiunta pulsante Versamento Temporaneo
                    End If
                End If
            End If

            'Aggiungo pulsante inserisci ordine
            If (Request("cercalineaproduzione") & "").Trim() <> "" Then
                'Versamento Manuale
                If ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaParametri("GESTISCIORDINE") & "") Then
                    ' Same two-level gate as the temporary-deposits button, evaluated again
                    ' because the buttons below are only offered once a production line is being
                    ' searched.
                    Dim GestisciOrdine As Boolean
                    If ListaFunzioni.ContainsKey("GESTISCIVERSAMENTI") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIVERSAMENTI") & "") Then
                        GestisciOrdine = True
                    Else
                        GestisciOrdine = ListaFunzioni.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIORDINE") & "")
                    End If
                    If GestisciOrdine Then
                        ' The configured list is searched as plain text: with
                        ' LINEAVERSAMENTOMANUALE set to "L1,L2", searching L2 gives IndexOf 3 and
                        ' shows the manual-deposit button. The match is on substrings, not on list
                        ' items.
                        If ListaParametri.ContainsKey("LINEAVERSAMENTOMANUALE") AndAlso ListaParametri("LINEAVERSAMENTOMANUALE").Trim.IndexOf((Request("cercalineaproduzione") & "").Trim) <> -1 Then
                            ScriptButtonPage = "app=" & JsEncode(Request("app"))
                            ScriptButtonPage &= "&page=2"
                            ScriptButtonPage &= "&azione=versamentomanuale"
                            GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                            If Language.ContainsKey("versamentomanuale") Then
                                NomePulsante = Language("versamentomanuale")
                            Else
                                NomePulsante = "versamentomanuale"
                            End If
                            ToolBar.AddButton("AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonPackageDown", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key) 'Aggiunta pulsante Versamento Manuale
                        End If
                    End If
                End If

                ' Insert-order is offered only outside MODALITAELCO and only when both the
                ' GESTISCIORDINE parameter and the GESTISCIORDINE function are true.
                If Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Not Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                    Dim GestisciFasi As Boolean = (ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso (Boolean.Parse(ListaParametri("GESTISCIORDINE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE")) AndAlso Boolean.Parse(ListaFunzioni("GESTISCIORDINE") & ""))
                    If GestisciFasi Then
                        ScriptButtonPage = "app=" & JsEncode(Request("app"))
                        ScriptButtonPage &= "&page=2"
                        ScriptButtonPage &= "&azione=inserisciordine"
                        ' The new order is pre-filled with the searched line and commessa.
                        ScriptButtonPage &= "&lineaproduzione=" & JsEncode(Request("cercalineaproduzione"))
                        ScriptButtonPage &= "&commessa=" & JsEncode(Request("cercacommessa"))
                        GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                        If Language.ContainsKey("inserisciordine") Then
                            NomePulsante = Language("inserisciordine")
                        Else
                            NomePulsante = "inserisciordine"
                        End If
                        ToolBar.AddButton("AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonAdd", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key)
                    End If
                End If

                ' The line report is offered whenever a line is being searched.
                If Language.ContainsKey("reportlineaprod") Then
                    NomePulsante = Language("reportlineaprod")
                Else
                    NomePulsante = "reportlineaprod"
                End If
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=generareportlineaprod"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                ToolBar.AddButton("AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonFilePdf", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F9Key)
            End If

            ' Mass maintenance mode adds select-all, deselect-all and a submenu whose actions act
            ' on the checked rows of the grid.
            If ModalitaRicerca.Equals("perchiusuraordini") Then
                Dim FunzioniToolBarFilter As New ArrayList

                If Language.ContainsKey("selezionatutti") Then
                    NomePulsante = Language("selezionatutti")
                Else
                    NomePulsante = "selezionatutti"
                End If
                ' Select and deselect operate on checkboxes inside container1, which holds the
                ' grid.
                ToolBar.AddButton("CheckboxSelection(true,'" & JsEncode(Request("container1")) & "');", "ButtonCheck", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F10Key)
                If Language.ContainsKey("deselezionatutti") Then
                    NomePulsante = Language("deselezionatutti")
                Else
                    NomePulsante = "deselezionatutti"
                End If
                ToolBar.AddButton("CheckboxSelection(false,'" & JsEncode(Request("container1")) & "');", "ButtonUncheck", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F11Key)
                Dim FunctionToolBar As ControlliGrafici.ToolBar.OpzioniToolItem
                FunctionToolBar = New ControlliGrafici.ToolBar.OpzioniToolItem
                If Language.ContainsKey("versaordini") Then
                    FunctionToolBar.Descrizione = Language("versaordini")
                Else
                    FunctionToolBar.Descrizione = "versaordini"
                End If
                FunctionToolBar.Icona = "Scatolone"
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=versaordini"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                ' keyordini is assembled in the browser by CheckedDataToString from the kordini
                ' attribute of checked boxes; StampaTabella_Dati sets that attribute to each
                ' order's CHIAVE, so the two names must stay in step.
                ScriptButtonPage &= "&keyordini='+ encodeURIComponent(CheckedDataToString('" & JsEncode(Request("container1")) & "','kordini')) + '"
                FunctionToolBar.JavaScripts = "AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');"
                FunzioniToolBarFilter.Add(FunctionToolBar)
                FunctionToolBar = New ControlliGrafici.ToolBar.OpzioniToolItem
                If Language.ContainsKey("chiudiordini") Then
                    FunctionToolBar.Descrizione = Language("chiudiordini")
                Else
                    FunctionToolBar.Descrizione = "chiudiordini"
                End If
                FunctionToolBar.Icona = "Conferma"
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=chiudiordini"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                ScriptButtonPage &= "&keyordini='+ encodeURIComponent(CheckedDataToString('" & JsEncode(Request("container1")) & "','kordini')) + '"
                FunctionToolBar.JavaScripts = "AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');"
                FunzioniToolBarFilter.Add(FunctionToolBar)
                FunctionToolBar = New ControlliGrafici.ToolBar.OpzioniToolItem
                If Language.ContainsKey("eliminaordini") Then
                    FunctionToolBar.Descrizione = Language("eliminaordini")
                Else
                    FunctionToolBar.Descrizione = "eliminaordini"
                End If
                FunctionToolBar.Icona = "Error"
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=eliminaordini"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                ScriptButtonPage &= "&keyordini='+ encodeURIComponent(CheckedDataToString('" & JsEncode(Request("container1")) & "','kordini')) + '"
                FunctionToolBar.JavaScripts = "AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');"
                FunzioniToolBarFilter.Add(FunctionToolBar)


                If Language.ContainsKey("funzioni") Then
                    NomePulsante = Language("funzioni")
                Else
                    NomePulsante = "funzioni"
                End If
                ' A button with no script and a list of items renders as a submenu holding the
                ' deposit, close and delete actions.
                ToolBar.AddButton("", "ButtonPlugin", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, FunzioniToolBarFilter)
            End If
            ' Label-print mode, chosen in the caption dropdown, adds its own selection buttons and
            ' a print submenu working on the same checked keys.
            If (Request("modalitaetich") & "").Trim = "stampaetich" Then
                If Language.ContainsKey("selezionatutti") Then
                    NomePulsante = Language("selezionatutti")
                Else
                    NomePulsante = "selezionatutti"
                End If
                ToolBar.AddButton("CheckboxSelection(true,'" & JsEncode(Request("container1")) & "');", "ButtonCheck", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F10Key)
                If Language.ContainsKey("deselezionatutti") Then
                    NomePulsante = Language("deselezionatutti")
                Else
                    NomePulsante = "deselezionatutti"
                End If
                ToolBar.AddButton("CheckboxSelection(false,'" & JsEncode(Request("container1")) & "');", "ButtonUncheck", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F11Key)
                If Language.ContainsKey("stampaetichettetestata") Then
                    NomePulsante = Language("stampaetichettetestata")
                Else
                    NomePulsante = "stampaetichettetestata"
                End If
                Dim FunzioniToolBarFilter As ArrayList = New ArrayList()
                Dim FunzioneToolBar As ControlliGrafici.ToolBar.OpzioniToolItem = New ControlliGrafici.ToolBar.OpzioniToolItem()
                If Language.ContainsKey("stampaetichettetestata") Then
                    FunzioneToolBar.Descrizione = Language("stampaetichettetestata")
                Else
                    FunzioneToolBar.Descrizione = "stampaetichettetestata"
                End If
                FunzioneToolBar.Icona = "Stampante"
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=stampaetichetta"
                ScriptButtonPage &= "&modalitastampaetich=testata"
                ' vaia=ricerca is sent with every print action so page 2 can tell the request came
                ' from this search.
                ScriptButtonPage &= "&vaia=ricerca"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                ScriptButtonPage &= "&keyordini='+ encodeURIComponent(CheckedDataToString('" & JsEncode(Request("container1")) & "','kordini')) + '"
                FunzioneToolBar.JavaScripts = "AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');"
                FunzioniToolBarFilter.Add(FunzioneToolBar)
                'Stampa tavole prodotto
                FunzioneToolBar = New ControlliGrafici.ToolBar.OpzioniToolItem()
                If Language.ContainsKey("stampatavoleprodotto") Then
                    FunzioneToolBar.Descrizione = Language("stampatavoleprodotto")
                Else
                    FunzioneToolBar.Descrizione = "stampatavoleprodotto"
                End If
                FunzioneToolBar.Icona = "Stampante"
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=stampatavole"
                ScriptButtonPage &= "&vaia=ricerca"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                ScriptButtonPage &= "&keyordini='+ encodeURIComponent(CheckedDataToString('" & JsEncode(Request("container1")) & "','kordini')) + '"
                FunzioneToolBar.JavaScripts = "AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');"
                FunzioniToolBarFilter.Add(FunzioneToolBar)
                FunzioneToolBar = New ControlliGrafici.ToolBar.OpzioniToolItem()
                'Stampa distinta prezzata
                If Language.ContainsKey("stampadistinta") Then
                    FunzioneToolBar.Descrizione = Language("stampadistinta")
                Else
                    FunzioneToolBar.Descrizione = "stampadistinta"
                End If
                FunzioneToolBar.Icona = "Stampante"
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=stampadistintaprz"
                ScriptButtonPage &= "&vaia=ricerca"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                ScriptButtonPage &= "&keyordini='+ encodeURIComponent(CheckedDataToString('" & JsEncode(Request("container1")) & "','kordini')) + '"
                FunzioneToolBar.JavaScripts = "AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');"
                FunzioniToolBarFilter.Add(FunzioneToolBar)
                'Stampa distinta e tavola prodotto
                FunzioneToolBar = New ControlliGrafici.ToolBar.OpzioniToolItem()
                If Language.ContainsKey("stampadistintaetavola") Then
                    FunzioneToolBar.Descrizione = Language("stampadistintaetavola")
                Else
                    FunzioneToolBar.Descrizione = "stampadistintaetavola"
                End If
                FunzioneToolBar.Icona = "Stampante"
                ScriptButtonPage = "app=" & JsEncode(Request("app"))
                ScriptButtonPage &= "&page=2"
                ScriptButtonPage &= "&azione=stampatavole"
                ' The combined print calls stampatavole and passes azionenext=stampadistintaprz as
                ' a follow-on action.
                ScriptButtonPage &= "&azionenext=stampadistintaprz"
                ScriptButtonPage &= "&vaia=ricerca"
                GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
                ScriptButtonPage &= "&keyordini='+ encodeURIComponent(CheckedDataToString('" & JsEncode(Request("container1")) & "','kordini')) + '"
                FunzioneToolBar.JavaScripts = "AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container2")) & "','POST');"
                FunzioniToolBarFilter.Add(FunzioneToolBar)
                If Language.ContainsKey("stampa") Then
                    NomePulsante = Language("stampa")
                Else
                    NomePulsante = "stampa"
                End If
                ' The print items are grouped under one submenu button without its own script.
                ToolBar.AddButton("", "ButtonPrinterShadow", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, FunzioniToolBarFilter)
            End If
            ' The back-to-desktop button posts to this same page with azione=tornaadesktop, which
            ' Page_Load answers with a redirect script.
            ScriptButtonPage = "app=" & JsEncode(Request("app"))
            ScriptButtonPage &= "&page=" & JsEncode(Request("page"))
            ScriptButtonPage &= "&azione=tornaadesktop"
            GeneraUrl(ScriptButtonPage, True, True, True, True, True, True)
            If Language.ContainsKey("tornaadesktop") Then
                NomePulsante = Language("tornaadesktop")
            Else
                NomePulsante = "tornaadesktop"
            End If
            ToolBar.AddButton("AjaxExecute('" & ScriptButtonPage & "','" & JsEncode(Request("container1")) & "','POST');", "ButtonDesktop", NomePulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F11Key)
            'Aggiunta della drop per metodiche di ricerca e ricerca tastiera.
            StampaTabella_ToolBar_Caption(ToolBar, DBData)
            Me.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " STAMPA TABELLA - TOOLBAR - DROP METODICA RICERCA E STAMPA "
    ''' <summary>
    ''' Builds the right-aligned caption of the toolbar: a dropdown for the search mode and, when
    ''' ETICHDASTAMP is enabled, a dropdown for label mode. Both reload the grid in container1 with
    ''' the chosen values.
    ''' </summary>
    Private Sub StampaTabella_ToolBar_Caption(ByRef ToolBar As ControlliGrafici.ToolBar, ByRef DbData As OdbcConnection)
        Dim Script As String
        Try

            Dim Etichetta As Label

            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            'Codice per la creazione della drop per la modalita' di ricerca
            Script = "app=" & JsEncode(Request("app"))
            Script &= "&page=" & JsEncode(Request("page"))
            Script &= "&azione=caricatabella"
            ' The new mode is read from the dropdown in the browser when it changes;
            ' cambiomod=true travels with it.
            Script &= "&modalitaricerca='+ $('" & Me.ClientID & "_DropModalitaRicerca').value +'"
            Script &= "&cambiomod=true"
            ' The label dropdown is only referenced when it is also rendered below, so the script
            ' never looks up a missing element.
            If ListaModuliEtich.ContainsKey("ETICHDASTAMP") AndAlso Boolean.Parse(ListaModuliEtich("ETICHDASTAMP")) Then
                Script &= "&modalitaetich='+ $('" & Me.ClientID & "_DropStampaEtich').value +'"
            End If
            ' ModRicerca and ModEtichette are false because both values are already appended from
            ' the dropdowns, so each key appears once in the query string.
            GeneraUrl(Script, True, True, True, True, False, False)
            Etichetta = New Label
            If Language.ContainsKey("modalita") Then
                Etichetta.Text = Language("modalita")
            Else
                Etichetta.Text = "modalita"
            End If
            Cella.Controls.Add(Etichetta)
            Dim Drop As New DropDownList
            Drop.ID = "DropModalitaRicerca"
            Drop.CssClass = "InputWhite"
            ' Each item's value is the mode string used throughout the control; only the visible
            ' text is translated.
            Drop.Items.Add((New ListItem((If(Language.ContainsKey("ricercaperlinea"), Language("ricercaperlinea"), "ricercaperlinea")), "perlinea")))
            ' Mass maintenance is offered only when ABILTACHIUSURAORDINIMASSIVI is true.
            If ListaFunzioni.ContainsKey("ABILTACHIUSURAORDINIMASSIVI") AndAlso Boolean.Parse(ListaFunzioni("ABILTACHIUSURAORDINIMASSIVI")) Then
                Drop.Items.Add((New ListItem((If(Language.ContainsKey("manutenzioneperlinea"), Language("manutenzioneperlinea"), "manutenzioneperlinea")), "perchiusuraordini")))
            End If
            Drop.Items.Add((New ListItem((If(Language.ContainsKey("ricercaperordine"), Language("ricercaperordine"), "ricercaperordine")), "perordine")))
            Drop.Items.Add((New ListItem((If(Language.ContainsKey("ricercaperprodotto"), Language("ricercaperprodotto"), "ricercaperprodotto")), "perprodotto")))
            If MostraCommessa Then
                Drop.Items.Add((New ListItem((If(Language.ContainsKey("ricercapercommessa"), Language("ricercapercommessa"), "ricercapercommessa")), "percommessa")))
            End If
            ' Setting a value that is not among the items, for example percommessa while
            ' MostraCommessa is false, makes SelectedValue throw, and the Catch leaves the toolbar
            ' without a caption.
            If (Request("modalitaricerca") & "").Trim <> "" Then
                Drop.SelectedValue = Request("modalitaricerca")
            Else
                Drop.SelectedValue = "perlinea"
            End If
            Drop.Attributes.Add("onchange", "AjaxExecute('" & Script & "','" & JsEncode(Request("container1")) & "','POST');")
            Cella.Controls.Add(Drop)
            ' Codice per la creazione della drop per la modalita' stampa etichette
            If ListaModuliEtich.ContainsKey("ETICHDASTAMP") AndAlso Boolean.Parse(ListaModuliEtich("ETICHDASTAMP")) Then
                Etichetta = New Label
                If Language.ContainsKey("modalitaetich") Then
                    Etichetta.Text = Language("modalitaetich")
                Else
                    Etichetta.Text = "modalitaetich"
                End If
                Cella.Controls.Add(Etichetta)
                Drop = New DropDownList
                Drop.ID = "DropStampaEtich"
                Drop.CssClass = "InputWhite"
                ' The empty item means no label mode; choosing stampaetich turns on the checkbox
                ' column and print actions.
                Drop.Items.Add((New ListItem("", "")))
                Drop.Items.Add((New ListItem((If(Language.ContainsKey("stampaetich"), Language("stampaetich"), "stampaetich")), "stampaetich")))
                If (Request("modalitaetich") & "").Trim <> "" Then
                    Drop.SelectedValue = Request("modalitaetich")
                Else
                    Drop.SelectedValue = ""
                End If
                Drop.Attributes.Add("onchange", "AjaxExecute('" & Script & "','" & JsEncode(Request("container1")) & "','POST');")
                Cella.Controls.Add(Drop)
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            ToolBar.Caption = Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " STAMPA TABELLA - INTESTAZIONE "
    ''' <summary>
    ''' Heading table: an icon cell spanning two rows, a title cell chosen by search mode and a
    ''' second row holding the extra filters.
    ''' </summary>
    Private Sub StampaTabella_Intestazione()
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 1
            Dim Riga As New TableRow, Cella As New TableCell
            Cella.Width = Unit.Pixel(80)
            Cella.RowSpan = 2
            Dim IconImage As New HtmlControls.HtmlGenericControl("DIV")
            IconImage.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.VerticalAlign = VerticalAlign.Middle
            Cella.Controls.Add(IconImage)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            ' Select Case True runs the first matching branch; perchiusuraordini has no branch, so
            ' its title cell stays empty.
            Select Case True
                Case ModalitaRicerca.Equals("perlinea")
                    If Language.ContainsKey("intestazionericercaordiniproduzioneperlinea") Then
                        Cella.Text = Language("intestazionericercaordiniproduzioneperlinea")
                    Else
                        Cella.Text = "intestazionericercaordiniproduzioneperlinea"
                    End If
                Case ModalitaRicerca.Equals("perordine")
                    If Language.ContainsKey("intestazionericercaordiniproduzioneperordine") Then
                        Cella.Text = Language("intestazionericercaordiniproduzioneperordine")
                    Else
                        Cella.Text = "intestazionericercaordiniproduzioneperordine"
                    End If
                Case ModalitaRicerca.Equals("perprodotto")
                    If Language.ContainsKey("intestazionericercaordiniproduzioneperprodotto") Then
                        Cella.Text = Language("intestazionericercaordiniproduzioneperprodotto")
                    Else
                        Cella.Text = "intestazionericercaordiniproduzioneperprodotto"
                    End If
                Case ModalitaRicerca.Equals("percommessa")
                    If Language.ContainsKey("intestazionericercaordiniproduzionepercommessa") Then
                        Cella.Text = Language("intestazionericercaordiniproduzionepercommessa")
                    Else
                        Cella.Text = "intestazionericercaordiniproduzionepercommessa"
                    End If
            End Select
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            ' The filter DIV was already added to the user control by
            ' StampaTabella_Intestazione_FiltriAgg; adding it here moves it into this cell, since
            ' a control has a single parent.
            Cella.Controls.Add(StampaTabella_Intestazione_FiltriAgg())
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Me.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " STAMPA TABELLA - INTESTAZIONE FILTRI AGG. "
    ''' <summary>
    ''' Builds the extra-filter block: the mode's key filter (line popup, order number box, product
    ''' popup or commessa popup) followed by optional creation date, creation user and warehouse
    ''' filters enabled by FILTAGGT_* parameters. Control IDs here are the ones GeneraUrl reads in
    ''' the browser. Returns Nothing when an exception occurs.
    ''' </summary>
    Private Function StampaTabella_Intestazione_FiltriAgg() As HtmlControls.HtmlGenericControl

        Try
            '*****************************PARAMETRZZAZIONI**********************************
            '*******************************************************************************
            Dim DisplayFA As Boolean = True 'MI DICE SE I FILTRI AGGIUNTI SONO APERTI O CHIUSI
            '*******************************************************************************
            Dim w_label As Label = Nothing
            Dim w_PopUpRicerca As PopUpRicerca.PopupRicerca = Nothing
            Dim w_TextBox As System.Web.UI.WebControls.TextBox = Nothing
            Dim w_SelezionaData As SelezionaData.SelezionaData = Nothing
            Dim w_Container As HtmlControls.HtmlGenericControl = Nothing
            Dim w_DropDown As DropDownList = Nothing
            ' Each filter block is 300 pixels wide and its input 150 pixels.
            Dim w_Width As Integer = 300
            Dim Width As Integer = 150
            Dim Filtri_AGG = New HtmlControls.HtmlGenericControl("DIV")
            Filtri_AGG.ID = "IntFiltriAgg"
            ' DisplayFA is fixed to True, so the block is always shown.
            If Not DisplayFA Then
                Filtri_AGG.Attributes.Add("style", "display:none")
            End If
            Select Case True

                ' Both line modes share the line popup because both require a line before
                ' StampaTabella_Dati runs a query.
                Case ModalitaRicerca.Equals("perlinea") OrElse ModalitaRicerca.Equals("perchiusuraordini")
                    w_Container = New HtmlControls.HtmlGenericControl("DIV")
                    w_Container.Attributes.Add("class", "blockFA")
                    w_Container.Attributes.Add("style", "width: " & w_Width & "px")

                    w_label = New Label
                    w_label.Attributes.Add("class", "label")
                    If Language.ContainsKey("lineaproduzione") Then
                        w_label.Text = Language("lineaproduzione")
                    Else
                        w_label.Text = "lineaproduzione"
                    End If
                    If Language.ContainsKey("lineaproduzione") Then
                        w_label.ToolTip = Language("lineaproduzione")
                    Else
                        w_label.ToolTip = "lineaproduzione"
                    End If
                    w_label.Text &= " "
                    w_Container.Controls.Add(w_label)

                    'INSERISCO CERCA LINEA PRODUZIONE
                    w_PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaLineaProduzione", "an_prz_linee", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
                    w_PopUpRicerca.Width = Unit.Pixel(Width)

                    'GESTISCE EVENTUALE FILTRO DELLE LINEE AUTORIZZATE PER UTENTE
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
                        w_PopUpRicerca.Filter &= "TIPOLINEA='P' "
                    ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATEVISUALIZZATUTTE")) Then
                        w_PopUpRicerca.Filter &= "TIPOLINEA='P' "
                    ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Or ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") Then
                        Dim Filtro As String = ""
                        If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso ListaFunzioni("LINEEAUTORIZZATE") <> "" Then
                            Filtro &= ListaFunzioni("LINEEAUTORIZZATE")
                            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                                Filtro &= "," & ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                            End If
                        ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                            Filtro &= ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                        End If
                        ' The list branch replaces the filter instead of appending, and adds no
                        ' TIPOLINEA condition.
                        w_PopUpRicerca.Filter = "CODICE IN('" & Filtro.Replace(",", "','") & "')"
                    Else
                        w_PopUpRicerca.Filter = "CODICE=''"
                        w_PopUpRicerca.Filter &= " AND TIPOLINEA='P' "
                    End If
                    If (Request("cercalineaproduzione") & "").Trim <> "" Then
                        w_PopUpRicerca.Value = (Request("cercalineaproduzione") & "")
                    End If

                    ' Choosing a line repeats the current azione with the full state, so the grid
                    ' reloads for that line.
                    Dim ScriptAzione As String = "app=" & JsEncode(Request("app"))
                    ScriptAzione &= "&page=" & JsEncode(Request("page"))
                    ScriptAzione &= "&azione=" & JsEncode(Request("azione"))
                    GeneraUrl(ScriptAzione, True, True, True, True, True, True)
                    w_PopUpRicerca.OnChangeValue = "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');"
                    w_Container.Controls.Add(w_PopUpRicerca)
                    Filtri_AGG.Controls.Add(w_Container)

                Case ModalitaRicerca.Equals("perordine")
                    w_Container = New HtmlControls.HtmlGenericControl("DIV")
                    w_Container.Attributes.Add("class", "blockFA")
                    w_Container.Attributes.Add("style", "width: " & w_Width & "px")

                    w_label = New Label
                    w_label.Attributes.Add("class", "label")
                    If Language.ContainsKey("numeroordine") Then
                        w_label.Text = Language("numeroordine")
                    Else
                        w_label.Text = "numeroordine"
                    End If
                    If Language.ContainsKey("numeroordine") Then
                        w_label.ToolTip = Language("numeroordine")
                    Else
                        w_label.ToolTip = "numeroordine"
                    End If
                    w_label.Text &= " "
                    w_Container.Controls.Add(w_label)

                    'INSERISCO CERCA ORDINI
                    w_TextBox = New System.Web.UI.WebControls.TextBox
                    w_TextBox.ID = "TextCercaNumeroOrdine"
                    w_TextBox.Width = Unit.Pixel(Width)
                    w_TextBox.CssClass = "InputWhite"
                    If Not (Request("cercanumeroordine") & "").Trim = "" Then
                        w_TextBox.Text = Request("cercanumeroordine")
                    End If
                    w_Container.Controls.Add(w_TextBox)
                    Filtri_AGG.Controls.Add(w_Container)

                Case ModalitaRicerca.Equals("perprodotto")
                    w_Container = New HtmlControls.HtmlGenericControl("DIV")
                    w_Container.Attributes.Add("class", "blockFA")
                    w_Container.Attributes.Add("style", "width: " & w_Width & "px")

                    w_label = New Label
                    w_label.Attributes.Add("class", "label")
                    If Language.ContainsKey("prodotto") Then
                        w_label.Text = Language("prodotto")
                    Else
                        w_label.Text = "prodotto"
                    End If
                    If Language.ContainsKey("prodotto") Then
                        w_label.ToolTip = Language("prodotto")
                    Else
                        w_label.ToolTip = "prodotto"
                    End If
                    w_label.Text &= " "
                    w_Container.Controls.Add(w_label)

                    'INSERISCO CERCA PRODOTTO
                    w_PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaProdotto", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
                    w_PopUpRicerca.Width = Unit.Pixel(Width)
                    w_PopUpRicerca.CodeField = "CODICE"
                    w_PopUpRicerca.DescriptionField = "DESCRIZIONE"
                    If Not (Request("cercaprodotto") & "").Trim = "" Then
                        w_PopUpRicerca.Value = Request("cercaprodotto") & ""
                    End If
                    w_Container.Controls.Add(w_PopUpRicerca)
                    Filtri_AGG.Controls.Add(w_Container)

                Case ModalitaRicerca.Equals("percommessa")
                    w_Container = New HtmlControls.HtmlGenericControl("DIV")
                    w_Container.Attributes.Add("class", "blockFA")
                    w_Container.Attributes.Add("style", "width: " & w_Width & "px")

                    w_label = New Label
                    w_label.Attributes.Add("class", "label")
                    If Language.ContainsKey("commessa") Then
                        w_label.Text = Language("commessa")
                    Else
                        w_label.Text = "commessa"
                    End If
                    If Language.ContainsKey("commessa") Then
                        w_label.ToolTip = Language("commessa")
                    Else
                        w_label.ToolTip = "commessa"
                    End If
                    w_label.Text &= " "
                    w_Container.Controls.Add(w_label)

                    'INSERISCO CERCA COMMESSA
                    w_PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCommessa", "dt_commes", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
                    w_PopUpRicerca.Width = Unit.Pixel(Width)
                    w_PopUpRicerca.CodeField = "CODICE"
                    w_PopUpRicerca.DescriptionField = "DESCRIZIONE"
                    If Not (Request("cercacommessa") & "").Trim = "" Then
                        w_PopUpRicerca.Value = Request("cercacommessa") & ""
                    End If
                    w_Container.Controls.Add(w_PopUpRicerca)
                    Filtri_AGG.Controls.Add(w_Container)

            End Select
            'INSERISCO DATA CREAZIONE
            If ListaParametri.ContainsKey("FILTAGGT_DATACREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_DATACREAZIONE")) Then
                w_Container = New HtmlControls.HtmlGenericControl("DIV")
                w_Container.Attributes.Add("class", "blockFA")
                w_Container.Attributes.Add("style", "width: " & w_Width & "px")

                w_label = New Label
                w_label.Attributes.Add("class", "label")
                If Language.ContainsKey("datacreazione") Then
                    w_label.Text = Language("datacreazione")
                Else
                    w_label.Text = "datacreazione"
                End If
                If Language.ContainsKey("datacreazione") Then
                    w_label.ToolTip = Language("datacreazione")
                Else
                    w_label.ToolTip = "datacreazione"
                End If
                w_label.Text &= " "
                w_Container.Controls.Add(w_label)

                'INSERISCO LA DATA CREAZIONE
                w_SelezionaData = New SelezionaData.SelezionaData(Login, "SEARCHDATACREAZIONE", Request("container3") & "", False)
                CType(w_SelezionaData, WebControl).Width = Unit.Percentage(85)
                ' A previously posted valid date is parsed back into the selector so the filter
                ' survives reloads.
                If Utility.IsDate(Request("finddatacreazione") & "") Then w_SelezionaData.Parse(Request("finddatacreazione") & "")
                w_Container.Controls.Add(w_SelezionaData)
                Filtri_AGG.Controls.Add(w_Container)
            End If
            'INSERISCO USER CREAZIONE
            If ListaParametri.ContainsKey("FILTAGGT_USERCREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_USERCREAZIONE")) Then
                w_Container = New HtmlControls.HtmlGenericControl("DIV")
                w_Container.Attributes.Add("class", "blockFA")
                w_Container.Attributes.Add("style", "width: " & w_Width & "px")

                w_label = New Label
                w_label.Attributes.Add("class", "label")
                If Language.ContainsKey("usrcreazione") Then
                    w_label.Text = Language("usrcreazione")
                Else
                    w_label.Text = "usrcreazione"
                End If
                If Language.ContainsKey("usercreazione") Then
                    w_label.ToolTip = Language("usercreazione")
                Else
                    w_label.ToolTip = "usercreazione"
                End If
                w_label.Text &= " "
                w_Container.Controls.Add(w_label)

                'INSERISCO USER CREAZIONE
                w_PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "FindUtCreazione", "an_utenti", Request("container2") & "", Login.DBString, Application, Request("container3"))
                w_PopUpRicerca.Width = Unit.Pixel(Width)
                w_PopUpRicerca.CodeField = "CODICE"
                w_PopUpRicerca.DescriptionField = "CONCAT(NOME,' ',COGNOME)"
                w_PopUpRicerca.FiltraDitta = False
                If (Request("cercautcreazione") & "").Trim <> "" Then
                    w_PopUpRicerca.Value = Request("cercautcreazione") & ""
                End If
                w_Container.Controls.Add(w_PopUpRicerca)
                Filtri_AGG.Controls.Add(w_Container)
            End If

            'INSERISCO MAGAZZINO
            If ListaParametri.ContainsKey("FILTAGGT_MAGAZZINO") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_MAGAZZINO")) Then
                w_Container = New HtmlControls.HtmlGenericControl("DIV")
                w_Container.Attributes.Add("class", "blockFA")
                w_Container.Attributes.Add("style", "width: " & w_Width & "px")

                w_label = New Label
                w_label.Attributes.Add("class", "label")
                If Language.ContainsKey("magazzino") Then
                    w_label.Text = Language("magazzino")
                Else
                    w_label.Text = "magazzino"
                End If
                If Language.ContainsKey("magazzino") Then
                    w_label.ToolTip = Language("magazzino")
                Else
                    w_label.ToolTip = "magazzino"
                End If
                w_label.Text &= " "
                w_Container.Controls.Add(w_label)
                'INSERISCO MAGAZZINO
                w_PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "CercaMagazzino", "an_magazzini", Request("container2") & "", Login.DBAziendaString, Application, Request("container3"))
                w_PopUpRicerca.Width = Unit.Pixel(Width)
                w_PopUpRicerca.CodeField = "CODICE"
                w_PopUpRicerca.DescriptionField = "DESCRIZIONE"
                If (Request("cercamagazzino") & "").Trim <> "" Then
                    w_PopUpRicerca.Value = Request("cercamagazzino") & ""
                End If
                w_Container.Controls.Add(w_PopUpRicerca)
                Filtri_AGG.Controls.Add(w_Container)

            End If


            Me.Controls.Add(Filtri_AGG)
            ' The same DIV is returned so the caller can place it in the heading cell.
            Return Filtri_AGG
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " STAMPA TABELLA - HEADER ROW "
    ''' <summary>
    ''' Header row of the grid. Widths are percentages that add up to 100: 2+4+4+6+8 for the fixed
    ''' columns, 26 for product or line, 9 for quantity, five 6s, 5, 2, 2 and 2 for the menu column.
    ''' The 9 percent quantity header covers the 3 percent unit and 6 percent quantity cells of the
    ''' body. After the headings, the search-field row is appended.
    ''' </summary>
    Private Function StampaTabella_HeaderRow() As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"
            Dim Colonna As TableHeaderCell
            Dim IntestazioneTabella As Label
            'Creazione dell'intestazione della tabella con bottoni abilitati e disabilitati
            'Colonna dei dettagli
            Colonna = New TableHeaderCell
            Colonna.Width = Unit.Percentage(2)
            Colonna.CssClass = "textTruncate"
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione delLa colonna anno
            Colonna = New TableHeaderCell
            Colonna.Width = Unit.Percentage(4)
            Colonna.CssClass = "textTruncate"
            IntestazioneTabella = New Label
            If Language.ContainsKey("anno") Then
                IntestazioneTabella.Text = Language("anno")
            Else
                IntestazioneTabella.Text = "anno"
            End If
            Colonna.Controls.Add(IntestazioneTabella)
            ' Each sortable heading gets a button carrying the database column name that becomes
            ' orddettaglio.
            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("ANNO"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della colonna settimana
            Colonna = New TableHeaderCell
            Colonna.Width = Unit.Percentage(4)
            Colonna.CssClass = "textTruncate"
            IntestazioneTabella = New Label
            If Language.ContainsKey("sett") Then
                IntestazioneTabella.Text = Language("sett")
            Else
                IntestazioneTabella.Text = "sett"
            End If
            Colonna.Controls.Add(IntestazioneTabella)
            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("SETTIMANA"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione Colonna Numero ordine.
            Colonna = New TableHeaderCell
            Colonna.Width = Unit.Percentage(6)
            Colonna.CssClass = "textTruncate"
            IntestazioneTabella = New Label
            If Language.ContainsKey("nordine") Then
                IntestazioneTabella.Text = Language("nordine")
            Else
                IntestazioneTabella.Text = "nordine"
            End If
            Colonna.Controls.Add(IntestazioneTabella)
            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("NUMEROORDINE"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione Colonna data consegna richiesta
            Colonna = New TableHeaderCell
            Colonna.Width = Unit.Percentage(8)
            Colonna.CssClass = "textTruncate"
            IntestazioneTabella = New Label
            If Language.ContainsKey("dtconsegnarichiesta") Then
                IntestazioneTabella.Text = Language("dtconsegnarichiesta")
            Else
                IntestazioneTabella.Text = "dtconsegnarichiesta"
            End If
            If Language.ContainsKey("dataconsegnarichiesta") Then
                IntestazioneTabella.Attributes.Add("title", (Language("dataconsegnarichiesta")))
            Else
                IntestazioneTabella.Attributes.Add("title", "dataconsegnarichiesta")
            End If
            Colonna.Controls.Add(IntestazioneTabella)
            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("DATACONSEGNARICHIESTA"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della dimensione parametrica a seconda della modalità di ricerca e delle colonne mantenute.
            Dim WidthCol As Integer = 26
            ' Keeps the total at 100: the optional 2 percent checkbox column takes 2 from this
            ' column (26 to 24) and the 10 percent commessa column takes 10 (to 16).
            If (Request("modalitaetich") & "").Trim = "stampaetich" OrElse ModalitaRicerca.Equals("perchiusuraordini") Then
                WidthCol -= 2
            End If
            If MostraCommessa Then
                WidthCol -= 10
            End If
            'Creazione della colonna codice prodotto o linee produzione a seconda del tipo di ricerca
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(WidthCol)
            ' By product the product is already fixed, so this column shows and sorts the
            ' production line instead.
            If ModalitaRicerca = "perprodotto" Then
                IntestazioneTabella = New Label
                If Language.ContainsKey("lineaproduzione") Then
                    IntestazioneTabella.Text = Language("lineaproduzione")
                Else
                    IntestazioneTabella.Text = "lineaproduzione"
                End If
                Colonna.Controls.Add(IntestazioneTabella)
                Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("LINEAPRODUZIONE"))
            Else
                IntestazioneTabella = New Label
                If Language.ContainsKey("prodotto") Then
                    IntestazioneTabella.Text = Language("prodotto")
                Else
                    IntestazioneTabella.Text = "prodotto"
                End If
                Colonna.Controls.Add(IntestazioneTabella)

                Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("CODICEPRODOTTO"))
            End If
            Riga.Cells.Add(Colonna)
            '*******************************************************************************

            If MostraCommessa Then
                'Creazione della colonna commessa
                Colonna = New TableHeaderCell
                Colonna.CssClass = "textTruncate"
                Colonna.Width = Unit.Percentage(10)
                IntestazioneTabella = New Label
                If Language.ContainsKey("commessa") Then
                    IntestazioneTabella.Text = Language("commessa")
                Else
                    IntestazioneTabella.Text = "commessa"
                End If
                Colonna.Controls.Add(IntestazioneTabella)
                Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("CODICECOMMESSA"))
                Riga.Cells.Add(Colonna)
            End If
            '*******************************************************************************
            'Creazione colonna quantita ordinata.
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(9)
            IntestazioneTabella = New Label
            If Language.ContainsKey("quantita") Then
                IntestazioneTabella.Text = Language("quantita")
            Else
                IntestazioneTabella.Text = "quantita"
            End If
            Colonna.Controls.Add(IntestazioneTabella)
            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("QUANTITA"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della colonna quantita programmata
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(6)
            IntestazioneTabella = New Label
            If Language.ContainsKey("qprogrammata") Then
                IntestazioneTabella.Text = Language("qprogrammata")
            Else
                IntestazioneTabella.Text = "qprogrammata"
            End If
            If Language.ContainsKey("quantitaprogrammata") Then
                IntestazioneTabella.Attributes.Add("title", (Language("quantitaprogrammata")))
            Else
                IntestazioneTabella.Attributes.Add("title", "quantitaprogrammata")
            End If
            Colonna.Controls.Add(IntestazioneTabella)
            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("QUANTITAPROGRAMMATA"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della colonna quantita prodotta
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(6)
            IntestazioneTabella = New Label
            If Language.ContainsKey("qprodotta") Then
                IntestazioneTabella.Text = Language("qprodotta")
            Else
                IntestazioneTabella.Text = "qprodotta"
            End If
            If Language.ContainsKey("quantitaprodotta") Then
                IntestazioneTabella.Attributes.Add("title", (Language("quantitaprodotta")))
            Else
                IntestazioneTabella.Attributes.Add("title", "quantitaprodotta")
            End If

            Colonna.Controls.Add(IntestazioneTabella)
            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("QUANTITAPRODOTTA"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della colonna quantita scarti
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(6)
            IntestazioneTabella = New Label
            If Language.ContainsKey("qscarti") Then
                IntestazioneTabella.Text = Language("qscarti")
            Else
                IntestazioneTabella.Text = "qscarti"
            End If
            If Language.ContainsKey("quantitascarti") Then
                IntestazioneTabella.Attributes.Add("title", (Language("quantitascarti")))
            Else
                IntestazioneTabella.Attributes.Add("title", "quantitascarti")
            End If
            Colonna.Controls.Add(IntestazioneTabella)

            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("QUANTITASCARTI"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della colonna quantita versata.
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(6)
            IntestazioneTabella = New Label
            If Language.ContainsKey("qversata") Then
                IntestazioneTabella.Text = Language("qversata")
            Else
                IntestazioneTabella.Text = "qversata"
            End If
            If Language.ContainsKey("quantitaversata") Then
                IntestazioneTabella.Attributes.Add("title", (Language("quantitaversata")))
            Else
                IntestazioneTabella.Attributes.Add("title", "quantitaversata")
            End If
            Colonna.Controls.Add(IntestazioneTabella)

            Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("QUANTITAVERSATA"))
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della colonna quantita residua.
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(6)
            IntestazioneTabella = New Label
            If Language.ContainsKey("qresidua") Then
                IntestazioneTabella.Text = Language("qresidua")
            Else
                IntestazioneTabella.Text = "qresidua"
            End If
            If Language.ContainsKey("quantitaresidua") Then
                IntestazioneTabella.Attributes.Add("title", (Language("quantitaresidua")))
            Else
                IntestazioneTabella.Attributes.Add("title", "quantitaresidua")
            End If
            ' Residual is computed in the body from QUANTITA minus QUANTITAVERSATA, so it has no
            ' sort button.
            Colonna.Controls.Add(IntestazioneTabella)
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della colonna linea produzione o tempo totale a seconda delle metodiche di ricerca
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(5)
            Colonna.VerticalAlign = VerticalAlign.Middle
            IntestazioneTabella = New Label
            ' By order or commessa the line is not fixed, so it is shown and sortable here; in the
            ' line and product modes the column holds total hours.
            If ModalitaRicerca = "perordine" OrElse ModalitaRicerca = "percommessa" Then
                If Language.ContainsKey("lprod") Then
                    IntestazioneTabella.Text = Language("lprod")
                Else
                    IntestazioneTabella.Text = "L. Prod."
                End If
                Colonna.Controls.Add(IntestazioneTabella)
                Colonna.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("LINEAPRODUZIONE"))
            Else

                If Language.ContainsKey("totaletempo") Then
                    IntestazioneTabella.Text = Language("totaletempo")
                Else
                    IntestazioneTabella.Text = "totaletempo"
                End If
                If Language.ContainsKey("totaletempo") Then
                    Colonna.ToolTip = Language("totaletempo")
                Else
                    Colonna.ToolTip = "totaletempo"
                End If
                Colonna.Controls.Add(IntestazioneTabella)
            End If
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Colonna Segnalazioni
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(2)
            Colonna.VerticalAlign = VerticalAlign.Middle
            Colonna.Text = ""
            If Language.ContainsKey("segnalazioni") Then
                Colonna.ToolTip = Language("segnalazioni")
            Else
                Colonna.ToolTip = "segnalazioni"
            End If
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Creazione della colonna stato ordine
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(2)
            Colonna.VerticalAlign = VerticalAlign.Middle
            IntestazioneTabella = New Label
            If Language.ContainsKey("statoordine") Then
                IntestazioneTabella.Text = Language("statoordine")
            Else
                IntestazioneTabella.Text = "statoordine"
            End If
            If Language.ContainsKey("statoordine") Then
                Colonna.ToolTip = Language("statoordine")
            Else
                Colonna.ToolTip = "statoordine"
            End If

            Colonna.Controls.Add(IntestazioneTabella)
            Riga.Cells.Add(Colonna)

            '*******************************************************************************
            'Creazione della colonna per selezionare gli ordini utili per la chiusura
            If (Request("modalitaetich") & "").Trim = "stampaetich" OrElse ModalitaRicerca.Equals("perchiusuraordini") Then
                Colonna = New TableHeaderCell
                Colonna.CssClass = "textTruncate"
                Colonna.Width = Unit.Percentage(2)
                Colonna.Text = "&nbsp;"
                Riga.Cells.Add(Colonna)
            End If
            '*******************************************************************************
            Colonna = New TableHeaderCell
            Colonna.CssClass = "textTruncate"
            Colonna.Width = Unit.Percentage(2)
            Colonna.Text = "&nbsp;"
            Riga.Cells.Add(Colonna)
            '*******************************************************************************

            Tabella.Rows.Add(Riga)

            ' Adds the search-field row to the same header table.
            StampaTabella_HerderRow_Filtri(Tabella)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region " STAMPA TABELLA - HEADER ROW - BOTTONI DI ORDINAMENTO CELLA "
    ''' <summary>
    ''' Returns the sort button for one column. The URL keeps containers, search fields and page but
    ''' leaves out the current sort so it can append its own. The active ascending column sends
    ''' decrescente with an up arrow, the active descending column sends crescente with a down
    ''' arrow, and any other column starts at decrescente. With ANNO active and crescente, clicking
    ''' ANNO sends ANNO decrescente and clicking SETTIMANA sends SETTIMANA decrescente.
    ''' </summary>
    Private Function StampaTabella_HerderRow_ButtonOrdinamento(ByVal Colonna As String) As HtmlControls.HtmlInputButton
        Try
            Dim Bottone As New HtmlControls.HtmlInputButton
            'Creazione stringa da inserire nel bottone (mantiene tutti gli elementi nella barra degli indirizzi)
            Dim ScriptAzione As String = "app=" & JsEncode(Request("app"))
            ScriptAzione &= "&page=" & JsEncode(Request("page"))
            ScriptAzione &= "&azione=caricatabella"
            GeneraUrl(ScriptAzione, True, True, True, False, True, True)
            'Ordinamento in uso
            If Colonna = Ord_Dettaglio Then
                ' When Ord_Verso is neither word, the active column's button gets no click handler
                ' or class.
                If Ord_Verso.ToLower = "crescente" Then
                    'Modifica freccia in giù
                    ScriptAzione &= "&orddettaglio=" & Colonna
                    ScriptAzione &= "&ordverso=decrescente"
                    Bottone.Attributes.Add("onclick", "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');")
                    Bottone.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower = "decrescente" Then
                    'Modifica freccia in su
                    ScriptAzione &= "&orddettaglio=" & Colonna
                    ScriptAzione &= "&ordverso=crescente"
                    Bottone.Attributes.Add("onclick", "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');")
                    Bottone.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else
                'Bottone con freccia in giù
                ScriptAzione &= "&orddettaglio=" & Colonna
                ScriptAzione &= "&ordverso=decrescente"
                Bottone.Attributes.Add("onclick", "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');")
                Bottone.Attributes.Add("class", "ButtonNotActiveDownArrow")
            End If
            Return Bottone
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region " STAMPA TABELLA - HEADER ROW - INSERIMENTO FILTRI "
    ''' <summary>
    ''' Builds the search-field row and the scripts shared by the search button, state dropdown and
    ''' line popup. Pagination is left out of the URL, so the next request has no actualpage or
    ''' totalpage and both fall back to 1: every new search starts on page 1, even when the echoed
    ''' azione is pagebackward or pageforward, which both stay on page 1 with those values.
    ''' </summary>
    Private Sub StampaTabella_HerderRow_Filtri(ByRef Table As Table)
        Try
            Dim ScriptAzione As String
            ScriptAzione = "app=" & JsEncode(Request("app"))
            ScriptAzione &= "&page=" & JsEncode(Request("page"))
            ScriptAzione &= "&azione=" & JsEncode(Request("azione"))
            GeneraUrl(ScriptAzione, True, True, False, True, True, True)

            Dim Riga As New TableRow
            Riga.CssClass = "TrSearch"
            Riga.VerticalAlign = VerticalAlign.Top
            Dim Colonna As New TableCell
            '*******************************************************************************
            'Colonna dei dettagli
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Campo Anno.
            Colonna = New TableCell
            ' Field IDs here must match the element names GeneraUrl reads in the browser, such as
            ' _TextCercaAnno.
            Dim Text As New System.Web.UI.WebControls.TextBox
            Text.ID = "TextCercaAnno"
            Text.Width = Unit.Percentage(85)
            Text.CssClass = "FieldSearch"
            If (Request("cercaanno") & "").Trim <> "" Then
                Text.Text = Request("cercaanno")
            End If
            Colonna.Controls.Add(Text)
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Campo Settimana.
            Colonna = New TableCell
            Text = New System.Web.UI.WebControls.TextBox
            Text.ID = "TextCercaSettimana"
            Text.Width = Unit.Percentage(85)
            Text.CssClass = "FieldSearch"
            If (Request("cercasettimana") & "").Trim <> "" Then
                Text.Text = Request("cercasettimana")
            End If
            Colonna.Controls.Add(Text)
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Campo numero ordine.
            Colonna = New TableCell
            Text = New System.Web.UI.WebControls.TextBox
            Text.ID = "TextCercaNumeroOrdine"
            Text.Width = Unit.Percentage(85)
            Text.CssClass = "FieldSearch"
            If Not (Request("cercanumeroordine") & "").Trim = "" Then
                Text.Text = Request("cercanumeroordine")
            End If
            Colonna.Controls.Add(Text)
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Data consegna richiesta vuota
            Colonna = New TableCell
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Campo Prodotto o Linea Produzione.
            Colonna = New TableCell

            ' By product the key filter is already in the extra-filter block, so this cell offers
            ' the line popup; otherwise it is a free-text product box searched by code or
            ' description.
            If ModalitaRicerca = "perprodotto" Then
                'Campo Linea di Produzione.
                Colonna.HorizontalAlign = HorizontalAlign.Center
                'INSERISCO CERCA LINEA PRODUZIONE
                Dim CampoAutocompletamento As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaLineaProduzione", "an_prz_linee", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
                CampoAutocompletamento.Width = Unit.Percentage(99)

                'GESTISCE EVENTUALE FILTRO DELLE LINEE AUTORIZZATE PER UTENTE
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
                    CampoAutocompletamento.Filter &= "TIPOLINEA='P' "
                ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATEVISUALIZZATUTTE")) Then
                    CampoAutocompletamento.Filter &= "TIPOLINEA='P' "
                ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Or ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") Then
                    Dim Filtro As String = ""
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso ListaFunzioni("LINEEAUTORIZZATE") <> "" Then
                        Filtro &= ListaFunzioni("LINEEAUTORIZZATE")
                        If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                            Filtro &= "," & ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                        End If
                    ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                        Filtro &= ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                    End If
                    CampoAutocompletamento.Filter = "CODICE IN('" & Filtro.Replace(",", "','") & "')"
                Else
                    CampoAutocompletamento.Filter = "CODICE=''"
                    CampoAutocompletamento.Filter &= " AND TIPOLINEA='P' "
                End If

                If Not (Request("cercalineaproduzione") & "").Trim = "" Then
                    CampoAutocompletamento.Value = Request("cercalineaproduzione")
                End If
                Colonna.Controls.Add(CampoAutocompletamento)
            Else
                'Campo Codice Prodotto.
                Text = New System.Web.UI.WebControls.TextBox
                Text.ID = "TextCercaProdotto"
                Text.Width = Unit.Percentage(85)
                Text.CssClass = "FieldSearch"
                If Not (Request("cercaprodotto") & "").Trim = "" Then
                    Text.Text = Request("cercaprodotto")
                End If
                Colonna.Controls.Add(Text)
            End If
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            If MostraCommessa Then
                'Campo Commessa
                Colonna = New TableCell
                ' By commessa this cell stays empty because the commessa popup is already in the
                ' extra-filter block.
                If ModalitaRicerca = "percommessa" Then
                    Colonna.Text = ""
                Else
                    Colonna.HorizontalAlign = HorizontalAlign.Center

                    Dim CampoAutocompletamento As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCommessa", "dt_commes", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False)
                    CampoAutocompletamento.Width = Unit.Percentage(99)

                    If Not (Request("cercacommessa") & "").Trim = "" Then
                        CampoAutocompletamento.Value = Request("cercacommessa")
                    End If
                    Colonna.Controls.Add(CampoAutocompletamento)
                End If
                Riga.Cells.Add(Colonna)
            End If
            '*******************************************************************************
            'Quantita ordinata vuoto
            Colonna = New TableCell
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Quantita programmata vuoto.
            Colonna = New TableCell
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Quantita prodotta vuoto.
            Colonna = New TableCell
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Quantita scarti vuoto.
            Colonna = New TableCell
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Quantita versata vuoto.
            Colonna = New TableCell
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Quantita residua vuoto.
            Colonna = New TableCell
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Linea produzione per la ricerca per ordine o per commessa
            Colonna = New TableCell
            ' By order or commessa the line popup sits under the line column and reloads the grid
            ' when its value changes.
            If ModalitaRicerca = "perordine" OrElse ModalitaRicerca = "percommessa" Then
                Colonna.HorizontalAlign = HorizontalAlign.Center

                Dim CampoAutocompletamento As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaLineaProduzione", "an_prz_linee", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
                CampoAutocompletamento.Width = Unit.Percentage(99)

                'GESTISCE EVENTUALE FILTRO DELLE LINEE AUTORIZZATE PER UTENTE
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
                    CampoAutocompletamento.Filter &= "TIPOLINEA='P' "
                ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATEVISUALIZZATUTTE")) Then
                    CampoAutocompletamento.Filter &= "TIPOLINEA='P' "
                ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Or ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") Then
                    Dim Filtro As String = ""
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso ListaFunzioni("LINEEAUTORIZZATE") <> "" Then
                        Filtro &= ListaFunzioni("LINEEAUTORIZZATE")
                        If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                            Filtro &= "," & ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                        End If
                    ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                        Filtro &= ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                    End If
                    CampoAutocompletamento.Filter = "CODICE IN('" & Filtro.Replace(",", "','") & "')"
                Else
                    CampoAutocompletamento.Filter = "CODICE=''"
                    CampoAutocompletamento.Filter &= " AND TIPOLINEA='P' "
                End If

                If Not (Request("cercalineaproduzione") & "").Trim = "" Then
                    CampoAutocompletamento.Value = Request("cercalineaproduzione")
                End If
                CampoAutocompletamento.OnChangeValue = "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');"
                Colonna.Controls.Add(CampoAutocompletamento)
            Else
                Colonna.Text = ""
            End If
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Segnalazioni vuoto.
            Colonna = New TableCell
            Colonna.Text = ""
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Stato ordine
            Colonna = New TableCell
            Colonna.VerticalAlign = VerticalAlign.Top
            Dim DropDown As New DropDownList
            DropDown.CssClass = "FieldSearch"
            DropDown.Width = Unit.Percentage(90)
            DropDown.ID = "DropCercaStatoOrdine"

            Dim Etichetta As String = ""
            Dim ListaDrop As ListItem
            'Inserimento del valore vuoto per selezionare tutti gli ordini
            ListaDrop = New ListItem("", "")
            DropDown.Items.Add(ListaDrop)

            'Drop degli stati modificabili dall'utente.
            ListaDrop = New ListItem("C", "C")
            If Language.ContainsKey("confermato") Then
                Etichetta = Language("confermato")
            Else
                Etichetta = "confermato"
            End If
            ListaDrop.Attributes.Add("title", Etichetta)
            DropDown.Items.Add(ListaDrop)
            ListaDrop = New ListItem("R", "R")
            If Language.ContainsKey("rilasciato") Then
                Etichetta = Language("rilasciato")
            Else
                Etichetta = "rilasciato"
            End If
            ListaDrop.Attributes.Add("title", Etichetta)
            DropDown.Items.Add(ListaDrop)
            ListaDrop = New ListItem("I", "I")
            If Language.ContainsKey("incorso") Then
                Etichetta = Language("incorso")
            Else
                Etichetta = "incorso"
            End If
            ListaDrop.Attributes.Add("title", Etichetta)
            DropDown.Items.Add(ListaDrop)
            ListaDrop = New ListItem("F", "F")
            If Language.ContainsKey("chiuso") Then
                Etichetta = Language("chiuso")
            Else
                Etichetta = "chiuso"
            End If
            ListaDrop.Attributes.Add("title", Etichetta)
            DropDown.Items.Add(ListaDrop)
            ListaDrop = New ListItem("Z", "Z")
            If Language.ContainsKey("aperto") Then
                Etichetta = Language("aperto")
            Else
                Etichetta = "aperto"
            End If
            ListaDrop.Attributes.Add("title", Etichetta)
            DropDown.Items.Add(ListaDrop)
            ' A posted state outside the six items, such as Y, makes SelectedValue throw, and the
            ' Catch leaves the header without this search row.
            If Not (Request("cercastatoordine") & "").Trim = "" Then
                DropDown.SelectedValue = Request("cercastatoordine") & ""
            End If
            ' Changing the state reloads the grid immediately with the same script as the search
            ' button.
            DropDown.Attributes.Add("OnChange", "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');")
            Colonna.Controls.Add(DropDown)
            Riga.Cells.Add(Colonna)
            '*******************************************************************************
            'Possibilità di selezionare gli ordini per la chiusura massiva
            If (Request("modalitaetich") & "").Trim = "stampaetich" OrElse ModalitaRicerca.Equals("perchiusuraordini") Then
                Colonna = New TableCell
                Colonna.Text = ""
                Riga.Cells.Add(Colonna)
            End If
            '*******************************************************************************
            'Bottone per confermare la ricerca e la paginazione
            Colonna = New TableCell
            Dim ButtonSearch As New HtmlControls.HtmlInputButton
            ' Rendered as ClientID & "_ButtonCerca", the target of the Enter key registered in
            ' StampaTabella.
            ButtonSearch.ID = "ButtonCerca"
            ButtonSearch.Attributes.Add("class", "ButtonSearch")
            ButtonSearch.Attributes.Add("onclick", "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');")
            Colonna.Controls.Add(ButtonSearch)
            Riga.Cells.Add(Colonna)


            Table.Rows.Add(Riga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " STAMPA TABELLA - DATI "
    ''' <summary>
    ''' Builds the body table. A query runs only when the mode's key filter is filled: a line for
    ''' perlinea and perchiusuraordini, an order number for perordine, a product for perprodotto, a
    ''' commessa for percommessa; otherwise a single prompt row asks for it. The query adds
    ''' authorised-line, search and optional filters, sorts, paginates and also counts rows to set
    ''' TotalPage. Each result row becomes a grid row with highlight rules, state icons and a
    ''' cascade menu.
    ''' </summary>
    Private Function StampaTabella_Dati(ByRef DBData As OdbcConnection) As Table
        Try
            Dim Pulsante As HtmlControls.HtmlInputButton = Nothing
            Dim InnerHtml As String = ""
            Dim VaiADoppioClick As Boolean = False
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Dim Riga As TableRow
            Dim Colonna As TableCell
            'Creazione della dimensione parametrica a seconda della modalità di ricerca e delle colonne mantenute.
            Dim WidthCol As Integer = 26
            ' Same width arithmetic as the header, so body and header columns line up.
            If (Request("modalitaetich") & "").Trim = "stampaetich" OrElse ModalitaRicerca.Equals("perchiusuraordini") Then
                WidthCol -= 2
            End If
            If MostraCommessa Then
                WidthCol -= 10
            End If
            'Connessione al database per prelevare gli elementi necessari alla creazione delle righe della tabella
            Dim SQLCommand As String
            ' Example: in perordine mode with a line chosen but no order number, no query runs and
            ' the "select the order number" prompt is shown.
            If ((Request("cercalineaproduzione") & "").Trim <> "" AndAlso (ModalitaRicerca = "perlinea" OrElse ModalitaRicerca = "perchiusuraordini")) OrElse ((Request("cercanumeroordine") & "").Trim <> "" AndAlso ModalitaRicerca = "perordine") OrElse ((Request("cercaprodotto") & "").Trim <> "" AndAlso ModalitaRicerca = "perprodotto") OrElse ((Request("cercacommessa") & "").Trim <> "" AndAlso ModalitaRicerca = "percommessa") Then
                '-----------------------------------------------------------------------------------------------
                'RECUPERO GLI ELEMENTI DA INSERIRE NELLA TABELLA
                '-----------------------------------------------------------------------------------------------
                Dim HashCarichiLinea As New Hashtable
                ' Line loads are only fetched in the line modes; elsewhere the hashtable stays
                ' empty and no row is marked over capacity.
                If (Request("cercalineaproduzione") & "").Trim <> "" AndAlso (ModalitaRicerca = "perlinea" OrElse ModalitaRicerca = "perchiusuraordini") Then
                    HashCarichiLinea = FunzioniAnagrafiche.RecuperaCarichiLinea(DBData, (Request("cercalineaproduzione") & "").Trim)
                    If HashCarichiLinea Is Nothing Then
                        ' A Nothing result is raised as an exception named after the line; the
                        ' Catch logs it and the body comes back as Nothing.
                        Throw New Exception("er_RecuperaCarichiLinea_" & (Request("cercalineaproduzione") & "").Trim)
                    End If
                End If

                'CREAZIONE DELLA SELECT
                SQLCommand = "SELECT * FROM dt_ordprz "
                'CREAZIONE DEL WHERE CONDIZIONALE
                Dim Where As String = " WHERE (STATO IS NULL OR STATO='')"
                ' Positional ? parameters: values are added in the same order as their
                ' placeholders are appended to Where, and the one list feeds both the count and
                ' the data query.
                Dim ParametriWhere As New List(Of String)
                'CONTROLLO LINEE AUTORIZZATE PER UTENTE
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
                ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZATUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATEVISUALIZZATUTTE")) Then
                ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") Or ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") Then
                    'L'utente ha delle linee autorizzate
                    Dim Filtro As String = ""
                    ' The user's lines and view-only lines are merged into one IN list; the two
                    ' "all lines" switches above add no restriction, and with neither key set the
                    ' query requires an empty LINEAPRODUZIONE.
                    If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso ListaFunzioni("LINEEAUTORIZZATE") <> "" Then
                        Filtro &= ListaFunzioni("LINEEAUTORIZZATE")
                        If ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                            Filtro &= "," & ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                        End If
                    ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZZATEVISUALIZZA") AndAlso ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA") <> "" Then
                        Filtro &= ListaFunzioni("LINEEAUTORIZZATEVISUALIZZA")
                    End If
                    Where &= " AND LINEAPRODUZIONE IN('" & Filtro.Replace(",", "','") & "')"
                Else
                    'L'utente non esegue ne visualizza nessuna linea.
                    Where &= " AND LINEAPRODUZIONE=''"
                End If
                'FILTRO PER LINEA PRODUZIONE
                If (Request("cercalineaproduzione") & "").Trim <> "" Then
                    Where &= " AND LINEAPRODUZIONE=?"
                    ' The searched line is always applied when present, in addition to the
                    ' authorised-line list.
                    ParametriWhere.Add(Request("cercalineaproduzione"))
                End If
                'FILTRO PER NUMERO ORDINE
                If (Request("cercanumeroordine") & "").Trim <> "" Then
                    Where &= " AND NUMEROORDINE LIKE'%" & Utility.ValidateString(Request("cercanumeroordine") & "", TelnoVan.TelnoVan.MatchType.Contain) & "%'"
                End If
                'FILTRO PER SETTIMANA 
                If (Request("cercasettimana") & "").Trim <> "" Then
                    Where &= " AND SETTIMANA<=?"
                    ' SETTIMANA<=? lists orders up to and including the given week, not only that
                    ' week.
                    ParametriWhere.Add(Request("cercasettimana"))
                End If
                'FILTRO PER CODICE PRODOTTO/PRODOTTORE
                If (Request("cercaprodotto") & "").Trim <> "" Then
                    ' By product the code must match exactly; in other modes the text matches
                    ' anywhere in the code or in DESCPROD.
                    If ModalitaRicerca = "perprodotto" Then
                        Where &= " AND CODICEPRODOTTO ='" & Utility.ValidateString(Request("cercaprodotto") & "", TelnoVan.TelnoVan.MatchType.Contain) & "'"
                    Else
                        Where &= " AND (CODICEPRODOTTO LIKE '%" & Utility.ValidateString((Request("cercaprodotto") & "").Trim, TelnoVan.TelnoVan.MatchType.Contain) & "%' OR "
                        Where &= " DESCPROD LIKE '%" & Utility.ValidateString((Request("cercaprodotto") & "").Trim, TelnoVan.TelnoVan.MatchType.Contain) & "%') "
                    End If
                End If
                'FILTRO PER COMMESSA
                If (Request("cercacommessa") & "").Trim <> "" Then
                    Where &= " AND CODICECOMMESSA LIKE'%" & Utility.ValidateString(Request("cercacommessa") & "", TelnoVan.TelnoVan.MatchType.Contain) & "%'"
                End If
                'FILTRO PER STATO ORDINE
                If (Request("cercastatoordine") & "").Trim = "Z" Then
                    Where &= " AND STATOORDINE<>'F'"
                ElseIf (Request("cercastatoordine") & "").Trim = "Y" Then
                    Where &= " AND (STATOORDINE<>'F' AND STATOORDINE<>'C')"
                ElseIf (Request("cercastatoordine") & "").Trim <> "" Then
                    Where &= " AND STATOORDINE=?"
                    ' Z excludes closed orders (F); Y excludes closed and C orders; any other
                    ' non-empty state is matched exactly through a parameter.
                    ParametriWhere.Add(Request("cercastatoordine"))
                End If
                'FILTRO PER ANNO
                If (Request("cercaanno") & "").Trim <> "" Then
                    Where &= " AND ANNO=?"
                    ' Year filter on ANNO as a parameter.
                    ParametriWhere.Add(Request("cercaanno"))
                End If
                'FILTRO PER USER E DATA CREAZIONE
                If ListaParametri.ContainsKey("FILTAGGT_DATACREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_DATACREAZIONE")) AndAlso Utility.IsDate((Request("finddatacreazione") & "").Trim) Then
                    ' The posted yyyyMMdd value becomes the two bounds 'yyyy-MM-dd 00:00:00' and
                    ' 'yyyy-MM-dd 23:59:59', covering that whole day.
                    Dim _D As Date = Date.ParseExact((Request("finddatacreazione") & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                    Where &= " AND DATACREAZIONE >= '" & _D.ToString("yyyy-MM-dd") & " 00:00:00'"
                    Where &= " AND DATACREAZIONE <= '" & _D.ToString("yyyy-MM-dd") & " 23:59:59'"
                End If
                ' The creation-user filter applies only when its FILTAGGT parameter is on,
                ' matching the popup shown in the extra filters.
                If ListaParametri.ContainsKey("FILTAGGT_USERCREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_USERCREAZIONE")) Then
                    If (Request("cercautcreazione") & "") <> "" Then
                        Where &= " AND USERCREAZIONE=?"
                        ParametriWhere.Add(Request("cercautcreazione"))
                    End If
                End If
                'FILTRO PER MAGAZZINO
                If ListaParametri.ContainsKey("FILTAGGT_MAGAZZINO") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_MAGAZZINO")) Then
                    If (Request("cercamagazzino") & "").Trim <> "" Then
                        Where &= " AND MAGAZZINO = ?"
                        ' The warehouse value is trimmed before binding.
                        ParametriWhere.Add((Request("cercamagazzino") & "").Trim)
                    End If
                End If
                ' Where is kept separately because the count query below reuses it without the
                ' ORDER BY and pagination.
                SQLCommand &= Where
                'Setto la clausola order by
                If (Ord_Dettaglio & "").Trim <> "" AndAlso (Ord_Verso & "").Trim <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(Ord_Dettaglio, "^\w+$") Then
                    ' The sort column goes straight into the SQL, so it is used only when it is a
                    ' single run of word characters; otherwise no ORDER BY is added.
                    If Ord_Dettaglio = "DATACONSEGNARICHIESTA" Then
                        SQLCommand &= " ORDER BY "
                        ' The delivery-date sort becomes a four-key ordering with one direction
                        ' for all; crescente yields "ORDER BY ANNO ASC,SETTIMANA
                        ' ASC,DATACONSEGNARICHIESTA ASC,NUMEROORDINE ASC," before the trailing
                        ' comma is trimmed.
                        For Each Col As String In "ANNO,SETTIMANA,DATACONSEGNARICHIESTA,NUMEROORDINE".Split(",")
                            SQLCommand &= Col
                            If Ord_Verso.ToLower = "crescente" Then
                                SQLCommand &= " ASC"
                            ElseIf Ord_Verso.ToLower = "decrescente" Then
                                SQLCommand &= " DESC"
                            End If
                            SQLCommand &= ","
                        Next
                        ' Removes the comma left after the last column.
                        If (SQLCommand & "").Trim.EndsWith(",") Then
                            SQLCommand = (SQLCommand & "").Trim.TrimEnd(",")
                        End If
                    Else
                        ' Any other column sorts alone; without a recognised direction the
                        ' database default order applies.
                        SQLCommand &= " ORDER BY " & Ord_Dettaglio
                        If Ord_Verso.ToLower = "crescente" Then
                            SQLCommand &= " ASC"
                        ElseIf Ord_Verso.ToLower = "decrescente" Then
                            SQLCommand &= " DESC"
                        End If
                    End If
                End If
                'Setto la clausola di paginaizione nella select e recupero il numero di elementi totali
                SQLCommand &= Utility.SQL_Paginate(ActualPage, NumeroRighePerPagina)
                ' The count uses the same Where and parameters as the page query, so TotalPage
                ' reflects the filtered set, not the whole table.
                Dim Command As New OdbcCommand("SELECT COUNT(*) FROM dt_ordprz " & Where, DBData)
                For Each Valore As String In ParametriWhere
                    Command.Parameters.AddWithValue("?", Valore)
                Next
                Dim NumeroElementi As Integer = Integer.Parse(Command.ExecuteScalar)
                ' Example: 45 matching orders with 20 per page gives 45 / 20 = 2.25, rounded up to
                ' 3 pages; no matches gives 0 and the pager is not shown.
                TotalPage = CInt(Math.Ceiling(NumeroElementi / NumeroRighePerPagina))
                Dim Adapter As New OdbcDataAdapter(SQLCommand, DBData)
                ' Parameters are bound again in the same order for the paginated select.
                For Each Valore As String In ParametriWhere
                    Adapter.SelectCommand.Parameters.AddWithValue("?", Valore)
                Next
                Dim Table As DataTable = New DataTable()
                Adapter.Fill(Table)
                '###################################################################################################################################
                '##################################################### CREAZIONE TABELLA ###########################################################
                '###################################################################################################################################
                Dim CaricoLinea As New CaricoLinea
                Riga = Nothing
                Colonna = Nothing
                ' Rows are read through an enumerator, so field access on Current is late-bound on
                ' each DataRow.
                Dim RigheDati As IEnumerator = Table.Rows.GetEnumerator
                While RigheDati.MoveNext
                    Riga = New TableRow
                    'Inserimento del pulsante necessario per le azioni aggiuntive
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(2)
                    Colonna.VerticalAlign = VerticalAlign.Top
                    ' A row is locked when INUSE is true and USERINUSE holds a session other than
                    ' the current one; only then is the lock icon shown.
                    If CBool(RigheDati.Current("INUSE")) AndAlso RigheDati.Current("USERINUSE") & "" <> Login.SessionID Then
                        'La riga è in uso da qualche utente che non è l'utente corrente per il caricamento completo dell'ordine con le fasidi produzione, ecc... 
                        'La riga sara disabilitata per l'utente loggato. 
                        Dim LockButton As New HtmlControls.HtmlGenericControl("DIV")
                        LockButton.Attributes.Add("class", "ButtonLockAnimato")
                        Dim ScriptAzione_Lock As String = "app=" & JsEncode(Request("app"))
                        ScriptAzione_Lock &= "&page=2"
                        ScriptAzione_Lock &= "&azione=informazionirecordlock"
                        ' The locking session is encrypted with the current session ID,
                        ' URL-encoded and then escaped for the script literal; the information
                        ' request opens in container3.
                        ScriptAzione_Lock &= "&usercode=" & JsEncode(HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RigheDati.Current("USERINUSE") & "")))
                        LockButton.Attributes.Add("onclick", "AjaxExecute('" & ScriptAzione_Lock & "','" & JsEncode(Request("container3")) & "','POST');")
                        If Language.ContainsKey("elementoinusodaaltroutente") Then
                            LockButton.Attributes.Add("title", (Language("elementoinusodaaltroutente")))
                        Else
                            LockButton.Attributes.Add("title", "elementoinusodaaltroutente")
                        End If
                        Colonna.Controls.Add(LockButton)
                    Else
                        Colonna.Text = ""
                    End If
                    Riga.Cells.Add(Colonna)
                    'Inserimento dell'anno.
                    'Dichiaro la variabile a falso per controllare se la data è maggiore di quella attuale per il rosso
                    Dim OverCapacity As Boolean = False

                    ' Capacity is looked up by line code, then year, then week; any missing level
                    ' leaves the row unmarked.
                    If HashCarichiLinea.ContainsKey((RigheDati.Current("LINEAPRODUZIONE") & "").Trim) Then
                        If HashCarichiLinea((RigheDati.Current("LINEAPRODUZIONE") & "").Trim).ContainsKey(RigheDati.Current("ANNO")) Then
                            If HashCarichiLinea((RigheDati.Current("LINEAPRODUZIONE") & "").Trim)(RigheDati.Current("ANNO")).ContainsKey(RigheDati.Current("SETTIMANA")) Then
                                CaricoLinea = HashCarichiLinea((RigheDati.Current("LINEAPRODUZIONE") & "").Trim)(RigheDati.Current("ANNO"))(RigheDati.Current("SETTIMANA"))
                                ' Available minus current capacity at or below zero marks the row:
                                ' available 40 and current 40 give 0, so year and week are shown
                                ' in red.
                                OverCapacity = (CaricoLinea.CapacitaDisponibile - CaricoLinea.CapacitaAttuale) <= 0
                                If Not OverCapacity Then
                                    ' A week with capacity left is still red if it has load and
                                    ' lies in the past: current load 5 in week 10 of this year
                                    ' while today is in week 12.
                                    If (CaricoLinea.CapacitaAttuale > 0) AndAlso ((CaricoLinea.Anno < Date.Today.Year) OrElse (CaricoLinea.Anno = Date.Today.Year AndAlso CaricoLinea.Settimana < (Utility.WeekOfYear(Date.Today)))) Then
                                        OverCapacity = True
                                    End If
                                End If
                            End If
                        End If
                    End If


                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(4)
                    Colonna.HorizontalAlign = HorizontalAlign.Center
                    ' The red class and overload tooltip go on the year and week cells only.
                    If OverCapacity Then
                        Colonna.CssClass = "RedRow"
                        If Language.ContainsKey("sovraccaricolinea") Then
                            Colonna.ToolTip = Language("sovraccaricolinea")
                        Else
                            Colonna.ToolTip = "sovraccaricolinea"
                        End If
                    End If
                    Colonna.Text = RigheDati.Current("ANNO")
                    Riga.Cells.Add(Colonna)
                    'Inserimento della settimana.
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(4)
                    Colonna.HorizontalAlign = HorizontalAlign.Center
                    If OverCapacity Then
                        Colonna.CssClass = "RedRow"
                        If Language.ContainsKey("sovraccaricolinea") Then
                            Colonna.ToolTip = Language("sovraccaricolinea")
                        Else
                            Colonna.ToolTip = "sovraccaricolinea"
                        End If
                    End If
                    Colonna.Text = RigheDati.Current("SETTIMANA")
                    Riga.Cells.Add(Colonna)
                    '******************************************************************************************************************************
                    'Inserimento del numero ordine.
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(6)
                    Colonna.HorizontalAlign = HorizontalAlign.Center

                    Colonna.CssClass = "LinkCell"
                    InnerHtml = "app=" & JsEncode(Request("app"))
                    InnerHtml &= "&page=6"
                    InnerHtml &= "&chiaveordine=" & RigheDati.Current("CHIAVE")
                    InnerHtml &= "&tab=dettagli"
                    GeneraUrl(InnerHtml, True, True, True, True, True, True)
                    ' PASSAASCHEDAINMODALITA picks how a double-click opens the order card:
                    ' VISUALIZZA in place, VISUALIZZAINNUOVASCHEDA in a new tab.
                    If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "VISUALIZZA" Then
                        Colonna.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & InnerHtml & "&modalitascheda=visualizza';")
                        VaiADoppioClick = True
                    ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "VISUALIZZAINNUOVASCHEDA" Then
                        Colonna.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & InnerHtml & "&modalitascheda=visualizza"))
                        VaiADoppioClick = True
                    End If
                    ' Modify modes require all-lines permission or the row's line appearing in
                    ' LINEEAUTORIZZATE; the Contains test is a substring match on that text.
                    If (ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE"))) OrElse (ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso ListaFunzioni("LINEEAUTORIZZATE").Contains(CStr(RigheDati.Current("LINEAPRODUZIONE")))) Then
                        ' Not INUSE short-circuits, so an unlocked row or one locked by this
                        ' session qualifies.
                        If Not RigheDati.Current("INUSE") OrElse (RigheDati.Current("INUSE") AndAlso (RigheDati.Current("USERINUSE") & "") = Login.SessionID) Then
                            If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "MODIFICA" Then
                                Colonna.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & InnerHtml & "&modalitascheda=modifica';")
                                VaiADoppioClick = True
                            ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "MODIFICAINNUOVASCHEDA" Then
                                Colonna.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & InnerHtml & "&modalitascheda=modifica"))
                                VaiADoppioClick = True
                            End If
                        End If
                    End If
                    If Not VaiADoppioClick Then
                        Colonna.Attributes.Add("ondblclick", "window.location.href='default.aspx?" & InnerHtml & "&modalitascheda=modifica';")
                    End If

                    Colonna.Text = RigheDati.Current("NUMEROORDINE")
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************

                    'Inserimento della data consegna richiesta
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(8)
                    Colonna.HorizontalAlign = HorizontalAlign.Center
                    ' DATACONSEGNARICHIESTA is stored as yyyyMMdd text and shown as dd/MM/yyyy;
                    ' invalid values leave the cell blank.
                    If Utility.IsDate(RigheDati.Current("DATACONSEGNARICHIESTA")) Then
                        Colonna.Text = Date.ParseExact(RigheDati.Current("DATACONSEGNARICHIESTA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserimento della linea di produzione/prodotto.
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(WidthCol)
                    Colonna.CssClass = "textTruncate"
                    ' By product the line code is followed by its description looked up per row;
                    ' other modes show code and DESCPROD with a double-click opening the product
                    ' card in a new tab.
                    If ModalitaRicerca = "perprodotto" Then
                        Colonna.Text = RigheDati.Current("LINEAPRODUZIONE") & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", RigheDati.Current("LINEAPRODUZIONE"), "CODICE", "DESCRIZIONE")
                    Else
                        If truncateDesc Then
                            Colonna.CssClass = "textTruncate LinkCell"
                        Else
                            Colonna.CssClass = "LinkCell"
                        End If

                        Colonna.Text = RigheDati.Current("CODICEPRODOTTO") & " - " & RigheDati.Current("DESCPROD")
                        Colonna.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & RigheDati.Current("CODICEPRODOTTO") & "&modalitascheda=visualizza"))
                    End If
                    ' The tooltip repeats the full text because the cell may be truncated by CSS.
                    Colonna.ToolTip = Colonna.Text
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserimento della commessa.
                    If MostraCommessa Then
                        Colonna = New TableCell
                        Colonna.Width = Unit.Percentage(10)
                        Colonna.CssClass = "textTruncate"
                        ' The commessa description is looked up and linked only when a code is
                        ' present.
                        Colonna.Text = (RigheDati.Current("CODICECOMMESSA") & "").Trim
                        If (RigheDati.Current("CODICECOMMESSA") & "").Trim <> "" Then
                            Colonna.CssClass &= " LinkCell"
                            Colonna.Text &= " - " & Utility.GetCodeValue(DBData, "dt_commes", RigheDati.Current("CODICECOMMESSA"), "CODICE", "DESCRIZIONE") & ""
                            Colonna.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneCommessa&page=3&commessa=" & Utility.ValidateString((RigheDati.Current("CODICECOMMESSA") & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa)))
                        End If
                        Colonna.ToolTip = Colonna.Text
                        Riga.Cells.Add(Colonna)
                    End If
                    '*****************************************************************************************************************************************

                    'Inserizione dell'unita' di misura.
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(3)
                    Colonna.HorizontalAlign = HorizontalAlign.Center
                    ' Unit of measure cell, covered by the 9 percent quantity heading together
                    ' with the quantity cell.
                    Colonna.Text = RigheDati.Current("UM")
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione della quantita ordinata
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(6)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    ' "N" with NumeroDecimali formats with group separators under the current
                    ' culture: 1234.5 with 2 decimals shows as 1,234.50 in an English culture.
                    Colonna.Text = Decimal.Parse(RigheDati.Current("QUANTITA")).ToString("N" & NumeroDecimali)
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione della quantita programmata
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(6)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    ' Programmed quantity is blank when zero and red when below the ordered
                    ' amount: 60 programmed against 100 ordered is red.
                    If Decimal.Parse(RigheDati.Current("QUANTITAPROGRAMMATA")) <> 0 Then
                        If Decimal.Parse(RigheDati.Current("QUANTITAPROGRAMMATA")) < Decimal.Parse(RigheDati.Current("QUANTITA")) Then
                            Colonna.CssClass = "RedCell"
                        End If
                        Colonna.Text = Decimal.Parse(RigheDati.Current("QUANTITAPROGRAMMATA")).ToString("N" & NumeroDecimali)
                    End If
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione della quantita prodotta
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(6)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    If Decimal.Parse(RigheDati.Current("QUANTITAPRODOTTA")) <> 0 Then
                        ' Produced quantity is blank when zero and red whenever it differs from
                        ' the programmed one.
                        If Decimal.Parse(RigheDati.Current("QUANTITAPROGRAMMATA")) <> Decimal.Parse(RigheDati.Current("QUANTITAPRODOTTA")) Then
                            Colonna.CssClass = "RedCell"
                        End If
                        Colonna.Text = Decimal.Parse(RigheDati.Current("QUANTITAPRODOTTA")).ToString("N" & NumeroDecimali)
                    End If
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione della quantita scarti
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(6)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    If Decimal.Parse(RigheDati.Current("QUANTITASCARTI")) <> 0 Then
                        Colonna.Text = Decimal.Parse(RigheDati.Current("QUANTITASCARTI")).ToString("N" & NumeroDecimali)
                    End If
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione della quantita versata
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(6)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    If Decimal.Parse(RigheDati.Current("QUANTITAVERSATA")) <> 0 Then
                        Colonna.Text = Decimal.Parse(RigheDati.Current("QUANTITAVERSATA")).ToString("N" & NumeroDecimali)
                    End If
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione della quantita residua
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(6)
                    Colonna.HorizontalAlign = HorizontalAlign.Right
                    ' Residual is shown only for orders not closed, as ordered minus deposited:
                    ' 100 ordered and 30 deposited shows 70, and over-depositing gives a negative
                    ' value.
                    If (RigheDati.Current("STATOORDINE") & "").trim <> "F" Then
                        Colonna.Text = Decimal.Parse(RigheDati.Current("QUANTITA") - RigheDati.Current("QUANTITAVERSATA")).ToString("N" & NumeroDecimali)
                    End If
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione della linea produzione oppure del tempo necessario
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(5)
                    ' By order or commessa the cell shows the line code with its description as
                    ' tooltip; otherwise it shows TOTALEORE with the default two decimals, blank
                    ' when zero.
                    If ModalitaRicerca = "perordine" OrElse ModalitaRicerca = "percommessa" Then
                        Colonna.HorizontalAlign = HorizontalAlign.Center
                        Colonna.Text = RigheDati.Current("LINEAPRODUZIONE")
                        Colonna.ToolTip = Utility.GetCodeValue(DBData, "an_prz_linee", RigheDati.Current("LINEAPRODUZIONE"), "CODICE", "DESCRIZIONE")
                    Else
                        Colonna.HorizontalAlign = HorizontalAlign.Right
                        If Decimal.Parse(RigheDati.Current("TOTALEORE")) <> 0 Then
                            Colonna.Text = Decimal.Parse(RigheDati.Current("TOTALEORE")).ToString("N")
                        End If
                    End If
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione delle segnalazioni presenza mancanti
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(2)
                    Colonna.HorizontalAlign = HorizontalAlign.Center
                    Dim ResultFunzOrd As PWKernel.FunzioniLogistica.PresenzaMancanti
                    ' Effective output is produced minus scrap plus recovered: 100 produced, 5
                    ' scrap and 2 recovered give 97, above 90 deposited, so the blue marker shows
                    ' a pending deposit.
                    If Decimal.Parse((RigheDati.Current("QUANTITAPRODOTTA") - RigheDati.Current("QUANTITASCARTI")) + RigheDati.Current("QUANTITARECUPERATA")) > RigheDati.Current("QUANTITAVERSATA") Then 'Se la quantità prodotta effettiva è maggiore della quantita' versata segnala che non e' stato versato tutto. 
                        Pulsante = New HtmlControls.HtmlInputButton
                        Pulsante.Attributes.Add("class", "ButtonBlueAsteriskBlink")
                        If Language.ContainsKey("versamentononeffettuato") Then
                            Pulsante.Attributes.Add("title", (Language("versamentononeffettuato")))
                        Else
                            Pulsante.Attributes.Add("title", "versamentononeffettuato")
                        End If
                        Colonna.Controls.Add(Pulsante)
                    Else
                        ' Only when everything produced has been deposited is the
                        ' missing-component check run: red for missing components on the order,
                        ' orange for missing components on the week, nothing otherwise.
                        ResultFunzOrd = FunzioniLogistica.RecuperaPresenzaMancanti(DBData, TelnoVan.TelnoVan.TipoOrdine.Produzione, 0, RigheDati.Current("CHIAVE"))
                        If ResultFunzOrd = PWKernel.FunzioniLogistica.PresenzaMancanti.Ordine Then
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonRedAsteriskBlink")
                            If Language.ContainsKey("at_componentimancantisuord") Then
                                Pulsante.Attributes.Add("title", (Language("at_componentimancantisuord")))
                            Else
                                Pulsante.Attributes.Add("title", "at_componentimancantisuord")
                            End If
                            Colonna.Controls.Add(Pulsante)
                        ElseIf ResultFunzOrd = PWKernel.FunzioniLogistica.PresenzaMancanti.Settimana Then
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonOrangeAsteriskBlink")
                            If Language.ContainsKey("at_componentimancantisusett") Then
                                Pulsante.Attributes.Add("title", (Language("at_componentimancantisusett")))
                            Else
                                Pulsante.Attributes.Add("title", "at_componentimancantisusett")
                            End If

                            Colonna.Controls.Add(Pulsante)
                        End If
                    End If
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Inserizione dello stato dell'ordine
                    Colonna = New TableCell
                    Colonna.Width = Unit.Percentage(2)
                    Colonna.HorizontalAlign = HorizontalAlign.Center
                    ' Empty state shows a not-confirmed icon, C shows nothing, the known codes get
                    ' their own icons and any other value falls to the cancelled icon.
                    Select Case RigheDati.Current("STATOORDINE")
                        Case ""
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonHelp")
                            Pulsante.Attributes.Add("title", If(Language.ContainsKey("nonconfermato"), Language("nonconfermato"), "nonconfermato"))
                            Colonna.Controls.Add(Pulsante)
                        Case "C"
                        Case "R"
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonLoadingGreen")
                            Pulsante.Attributes.Add("title", If(Language.ContainsKey("rilasciato"), Language("rilasciato"), "rilasciato"))
                            Colonna.Controls.Add(Pulsante)
                        Case "I"
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonLoading")
                            Pulsante.Attributes.Add("title", If(Language.ContainsKey("incorso"), Language("incorso"), "incorso"))
                            Colonna.Controls.Add(Pulsante)
                        Case "P"
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonPause")
                            Pulsante.Attributes.Add("title", If(Language.ContainsKey("inpausa"), Language("inpausa"), "inpausa"))
                            Colonna.Controls.Add(Pulsante)
                        Case "V"
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonLoadingRed")
                            Pulsante.Attributes.Add("title", If(Language.ContainsKey("inproduzione"), Language("inproduzione"), "inproduzione"))
                            Colonna.Controls.Add(Pulsante)
                        Case "W"
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonLoadingBlue")
                            Pulsante.Attributes.Add("title", If(Language.ContainsKey("infaseprodprincipale"), Language("infaseprodprincipale"), "infaseprodprincipale"))
                            Colonna.Controls.Add(Pulsante)
                        Case "F"
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonTick")
                            Pulsante.Attributes.Add("title", If(Language.ContainsKey("chiuso"), Language("chiuso"), "chiuso"))
                            Colonna.Controls.Add(Pulsante)
                        Case Else
                            Pulsante = New HtmlControls.HtmlInputButton
                            Pulsante.Attributes.Add("class", "ButtonClose")
                            Pulsante.Attributes.Add("title", If(Language.ContainsKey("annullato"), Language("annullato"), "annullato"))
                            Colonna.Controls.Add(Pulsante)
                    End Select
                    Riga.Cells.Add(Colonna)
                    '*****************************************************************************************************************************************
                    'Colonna vuota da utilizzare per la selezione dell'ordine per la chiusura massiva e per la gestione delle etichette.
                    If (Request("modalitaetich") & "").Trim = "stampaetich" OrElse ModalitaRicerca.Equals("perchiusuraordini") Then
                        Colonna = New TableCell
                        Colonna.Width = Unit.Percentage(2)
                        Colonna.HorizontalAlign = HorizontalAlign.Center
                        'Inserimento della checkbox
                        Dim Checkbox As New HtmlControls.HtmlInputCheckBox
                        ' The checkbox ID and its kordini attribute both carry CHIAVE, which
                        ' CheckedDataToString collects for the toolbar's bulk actions.
                        Checkbox.ID = RigheDati.Current("CHIAVE")
                        Checkbox.Attributes.Add("kordini", RigheDati.Current("CHIAVE"))
                        Colonna.Controls.Add(Checkbox)
                        Riga.Cells.Add(Colonna)
                    End If
                    '*****************************************************************************************************************************************
                    StampaTabella_Dati_CascadeMenu(DBData, Riga, RigheDati)

                    Tabella.Rows.Add(Riga)
                End While
            Else
                ' Prompt row shown instead of data when the mode's key filter is empty; both line
                ' modes ask for a line.
                Dim RigaMessaggio = New TableRow
                Dim ColonnaMessaggio = New TableCell
                ColonnaMessaggio.Width = Unit.Percentage(100)
                ColonnaMessaggio.CssClass = "RedCell"
                ColonnaMessaggio.Text = "<BR>"

                Select Case True
                    Case ModalitaRicerca.Equals("perlinea") OrElse ModalitaRicerca.Equals("perchiusuraordini")
                        ColonnaMessaggio.Text &= If(Language.ContainsKey("at_selezionalalineaproduzione"), Language("at_selezionalalineaproduzione"), "at_selezionalalineaproduzione")
                    Case ModalitaRicerca.Equals("perordine")
                        ColonnaMessaggio.Text &= If(Language.ContainsKey("at_selezionailnumeroordine"), Language("at_selezionailnumeroordine"), "at_selezionailnumeroordine")
                    Case ModalitaRicerca.Equals("perprodotto")
                        ColonnaMessaggio.Text &= If(Language.ContainsKey("at_selezionailprodotto"), Language("at_selezionailprodotto"), "at_selezionailprodotto")
                    Case ModalitaRicerca.Equals("percommessa")
                        ColonnaMessaggio.Text &= If(Language.ContainsKey("at_selezionalacommessa"), Language("at_selezionalacommessa"), "at_selezionalacommessa")
                End Select

                ColonnaMessaggio.Text &= "<BR>"
                RigaMessaggio.Cells.Add(ColonnaMessaggio)
                Tabella.Rows.Add(RigaMessaggio)
            End If
            ' Returns Nothing on exception, after logging.
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region " STAMPA TABELLA - DATI - CASCADE MENU RIGA "
    ''' <summary>
    ''' Adds the last cell of one grid row: a button that opens a per-row cascade menu. The items
    ''' depend on line permissions, the row lock, order-management parameters and configured
    ''' attachments. The menu itself is added to the user control and linked to the button by its
    ''' client side.
    ''' </summary>
    Private Sub StampaTabella_Dati_CascadeMenu(ByRef DBData As OdbcConnection, ByRef Row As TableRow, ByVal RigheDati As IEnumerator)
        Try

            Dim Colonna As New TableCell
            Colonna.Width = Unit.Percentage(2)
            Colonna.VerticalAlign = VerticalAlign.Top
            Colonna.HorizontalAlign = HorizontalAlign.Right
            Dim VaiADoppioClick As Boolean = False

            Dim ButtonMenu As New HtmlControls.HtmlInputButton
            ButtonMenu.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
            ' A count of rows in dt_ordprz_note for this order switches the button to its
            ' with-notes style.
            Dim ConteggioNote As Integer = Utility.GetCodeValue(DBData, "dt_ordprz_note", RigheDati.Current("CHIAVE"), "CHIAVEORDINE", "COUNT(*)")
            If ConteggioNote > 0 Then
                ButtonMenu.Attributes.Add("class", "ButtonDownloadWithNote")
            Else
                ButtonMenu.Attributes.Add("class", "ButtonDownload")
            End If
            Dim TestoPulsante As String = ""
            If Language.ContainsKey("azioni") Then
                TestoPulsante = Language("azioni")
            Else
                TestoPulsante = "azioni"
            End If
            ' Each row gets its own menu named after CHIAVE, so menus and buttons pair up one to
            ' one.
            Dim CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, TestoPulsante, 0)

            '--------------------------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------------------------
            Dim InnerHtml As String = "app=" & JsEncode(Request("app"))
            InnerHtml &= "&page=6"
            InnerHtml &= "&chiaveordine=" & RigheDati.Current("CHIAVE")
            InnerHtml &= "&tab=dettagli"
            GeneraUrl(InnerHtml, True, True, True, True, True, True)
            'Voce visualizza
            Dim NomeBottoni As String
            If Language.ContainsKey("visualizzaordine") Then
                NomeBottoni = Language("visualizzaordine")
            Else
                NomeBottoni = "visualizzaordine"
            End If
            ' View entries are always offered, in place and in a new tab.
            CascadeMenu.AddButton("window.location.href = 'default.aspx?" & InnerHtml & "&modalitascheda=visualizza';", "ButtonAccept", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
            If Language.ContainsKey("visualizzaordineinnuovascheda") Then
                NomeBottoni = Language("visualizzaordineinnuovascheda")
            Else
                NomeBottoni = "visualizzaordineinnuovascheda"
            End If
            CascadeMenu.AddButton(Utility.CreaScriptCambioTab("default.aspx?" & InnerHtml & "&modalitascheda=visualizza"), "ButtonAccept", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
            '--------------------------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------------------------
            If (ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE"))) OrElse (ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso ListaFunzioni("LINEEAUTORIZZATE").Contains(CStr(RigheDati.Current("LINEAPRODUZIONE")))) Then
                If Not RigheDati.Current("INUSE") OrElse (RigheDati.Current("INUSE") AndAlso (RigheDati.Current("USERINUSE") & "") = Login.SessionID) Then
                    'Voce modifica
                    If Language.ContainsKey("modificaordine") Then
                        NomeBottoni = Language("modificaordine")
                    Else
                        NomeBottoni = "modificaordine"
                    End If
                    CascadeMenu.AddButton("window.location.href = 'default.aspx?" & InnerHtml & "&modalitascheda=modifica';", "ButtonModify", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                    If Language.ContainsKey("modificaordineinnuovascheda") Then
                        NomeBottoni = Language("modificaordineinnuovascheda")
                    Else
                        NomeBottoni = "modificaordineinnuovascheda"
                    End If
                    CascadeMenu.AddButton(Utility.CreaScriptCambioTab("default.aspx?" & InnerHtml & "&modalitascheda=modifica"), "ButtonModify", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                End If
            End If

            Dim ResPrimaFase As FasediProduzione
            ' Release entries are only offered when the row is not locked by another session.
            If Not RigheDati.Current("INUSE") OrElse (RigheDati.Current("INUSE") AndAlso (RigheDati.Current("USERINUSE") & "") = Login.SessionID) Then
                'Voce rilascia chiusura fase dall'elenco ordini
                If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                    Dim GestisciFasi As Boolean = (ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso (Boolean.Parse(ListaParametri("GESTISCIORDINE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE")) AndAlso Boolean.Parse(ListaFunzioni("GESTISCIORDINE") & ""))
                    If GestisciFasi Then
                        ' Release from the list in MODALITAELCO needs the searched line outside
                        ' LINEAVERSAMENTOMANUALE; with no line searched, IndexOf of an empty
                        ' string is 0, so the entry is not offered.
                        If ListaParametri.ContainsKey("LINEAVERSAMENTOMANUALE") AndAlso ListaParametri("LINEAVERSAMENTOMANUALE").Trim.IndexOf((Request("cercalineaproduzione") & "").Trim) = -1 Then
                            ' With DISABILITAPROGSECOMPLETATO on, an order already fully
                            ' programmed is skipped: 100 ordered and 100 programmed hides the
                            ' entry.
                            If Not (ListaFunzioni.ContainsKey("DISABILITAPROGSECOMPLETATO") AndAlso Boolean.Parse(ListaFunzioni("DISABILITAPROGSECOMPLETATO")) AndAlso (RigheDati.Current("QUANTITA") <= RigheDati.Current("QUANTITAPROGRAMMATA"))) Then
                                InnerHtml = "app=" & JsEncode(Request("app"))
                                InnerHtml &= "&page=2"
                                InnerHtml &= "&azione=rilasciaordinedaelenco"
                                InnerHtml &= "&chiaveordine=" & RigheDati.Current("CHIAVE")
                                InnerHtml &= "&provenienza=ricercaordine"
                                GeneraUrl(InnerHtml, True, True, True, True, True, True)
                                If Language.ContainsKey("rilasciaordine") Then
                                    NomeBottoni = Language("rilasciaordine")
                                Else
                                    NomeBottoni = "rilasciaordine"
                                End If
                                CascadeMenu.AddButton("AjaxExecute('" & InnerHtml & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonGear", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                            End If
                        End If
                    End If
                ElseIf ListaParametri.ContainsKey("PROGRAMMAPRODSINGOLAGIORNATA") AndAlso Boolean.Parse(ListaParametri("PROGRAMMAPRODSINGOLAGIORNATA")) Then
                    ' Single-day programming offers the same release entry without the
                    ' manual-deposit line check.
                    Dim GestisciFasi As Boolean = (ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso (Boolean.Parse(ListaParametri("GESTISCIORDINE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE")) AndAlso Boolean.Parse(ListaFunzioni("GESTISCIORDINE") & ""))
                    If GestisciFasi Then
                        If Not (ListaFunzioni.ContainsKey("DISABILITAPROGSECOMPLETATO") AndAlso Boolean.Parse(ListaFunzioni("DISABILITAPROGSECOMPLETATO")) AndAlso (RigheDati.Current("QUANTITA") <= RigheDati.Current("QUANTITAPROGRAMMATA"))) Then
                            InnerHtml = "app=" & JsEncode(Request("app"))
                            InnerHtml &= "&page=2"
                            InnerHtml &= "&azione=rilasciaordinedaelenco"
                            InnerHtml &= "&chiaveordine=" & RigheDati.Current("CHIAVE")
                            InnerHtml &= "&provenienza=ricercaordine"
                            GeneraUrl(InnerHtml, True, True, True, True, True, True)
                            If Language.ContainsKey("rilasciaordine") Then
                                NomeBottoni = Language("rilasciaordine")
                            Else
                                NomeBottoni = "rilasciaordine"
                            End If
                            CascadeMenu.AddButton("AjaxExecute('" & InnerHtml & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonGear", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                        End If
                    End If
                End If
                ' Mass release is off unless ABILITARILASCIOMASSIVO is present and non-empty; a
                ' non-boolean value throws and the menu for this row is lost.
                Dim AbilitaMassivo As Boolean = If((ListaParametri.ContainsKey("ABILITARILASCIOMASSIVO")) AndAlso (ListaParametri("ABILITARILASCIOMASSIVO") & "").Trim <> "", Boolean.Parse(ListaParametri("ABILITARILASCIOMASSIVO")), False)
                If AbilitaMassivo Then
                    ResPrimaFase = FunzioniOrdiniProduzione.RecuperaPrimaFasediProdSoggettaARilevazioni(DBData, RigheDati.Current("CHIAVE"))
                    ' A phase key above zero means a first phase subject to readings exists; with
                    ' DISABILITAPROGSECOMPLETATO on it must still have quantity left, e.g. 50
                    ' against 30 programmed shows the entry.
                    If ResPrimaFase.Chiave > 0 AndAlso (Not (ListaFunzioni.ContainsKey("DISABILITAPROGSECOMPLETATO") AndAlso Boolean.Parse(ListaFunzioni("DISABILITAPROGSECOMPLETATO"))) OrElse (ResPrimaFase.Quantita > ResPrimaFase.QuantitaProgrammata)) Then
                        InnerHtml = "app=" & JsEncode(Request("app"))
                        InnerHtml &= "&page=2"
                        InnerHtml &= "&azione=rilasciaordinemassivo"
                        InnerHtml &= "&chiaveordine=" & ResPrimaFase.ChiaveOrdine
                        InnerHtml &= "&chiavefase=" & ResPrimaFase.Chiave
                        InnerHtml &= "&provenienza=ricercaordine"
                        GeneraUrl(InnerHtml, True, True, True, True, True, True)
                        If Language.ContainsKey("rilasciafasemassivo") Then
                            NomeBottoni = Language("rilasciafasemassivo")
                        Else
                            NomeBottoni = "rilasciafasemassivo"
                        End If
                        CascadeMenu.AddButton("AjaxExecute('" & InnerHtml & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonGear", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                    End If
                End If
            End If
            '--------------------------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------------------------
            'Report distinta - Stampa singola.
            InnerHtml = "app=" & JsEncode(Request("app"))
            InnerHtml &= "&page=2"
            InnerHtml &= "&azione=reportdistinta"
            InnerHtml &= "&chiaveordine=" & RigheDati.Current("CHIAVE")
            NomeBottoni = If(Language.ContainsKey("reportdistinta"), Language("reportdistinta"), "reportdistinta")
            CascadeMenu.AddButton("AjaxExecute('" & InnerHtml & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonFilePdf", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
            '--------------------------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------------------------

            '_______________________________________________________________________________________
            'Report Tavola - Stampa singola.
            If ListaParametri.ContainsKey("TIPODOCUMENTODISEGNOPRODOTTO") AndAlso (ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO") & "").Trim <> "" Then
                ' Drawing entries appear only when the product has attachments of the configured
                ' document type.
                Dim AllegatiProdotto As ArrayList = FunzioniProdotti.RecuperaAllegati(DBData, RigheDati.Current("CODICEPRODOTTO"), (ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO") & "").Trim)
                If AllegatiProdotto.Count > 0 Then
                    'Visualizzazione Tavola prodotto
                    If Language.ContainsKey("visualizzatavolaprodotto") Then
                        NomeBottoni = Language("visualizzatavolaprodotto")
                    Else
                        NomeBottoni = "visualizzatavolaprodotto"
                    End If
                    InnerHtml = "app=" & JsEncode(Request("app"))
                    InnerHtml &= "&page=2"
                    InnerHtml &= "&azione=visualizzatavolaprodotto"
                    ' The product code is encoded in the browser with the same quote-splitting
                    ' fragment used for search values.
                    InnerHtml &= "&prodotto='+ encodeURIComponent('" & Utility.ValidateString((RigheDati.Current("CODICEPRODOTTO") & ""), TelnoVan.TelnoVan.MatchType.Stringa) & "') +'"
                    CascadeMenu.AddButton("AjaxExecute('" & InnerHtml & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonFilePdf", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                    If Language.ContainsKey("distintaetavola") Then
                        NomeBottoni = Language("distintaetavola")
                    Else
                        NomeBottoni = "distintaetavola"
                    End If
                    InnerHtml = "app=" & JsEncode(Request("app"))
                    InnerHtml &= "&page=2"
                    InnerHtml &= "&azione=distintaetavola"
                    InnerHtml &= "&chiaveordine=" & RigheDati.Current("CHIAVE")
                    InnerHtml &= "&prodotto='+ encodeURIComponent('" & Utility.ValidateString((RigheDati.Current("CODICEPRODOTTO") & ""), TelnoVan.TelnoVan.MatchType.Stringa) & "') +'"
                    CascadeMenu.AddButton("AjaxExecute('" & InnerHtml & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonFilePdf", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                End If
            End If
            ' In label mode the row menu prints labels for this order only, passing its CHIAVE
            ' directly as keyordini.
            If (Request("modalitaetich") & "").Trim = "stampaetich" Then
                InnerHtml = "app=" & JsEncode(Request("app"))
                InnerHtml &= "&page=2"
                InnerHtml &= "&azione=stampaetichetta"
                InnerHtml &= "&modalitastampaetich=testata"
                GeneraUrl(InnerHtml, True, True, True, True, True, True)
                InnerHtml &= "&keyordini=" & RigheDati.Current("CHIAVE")
                NomeBottoni = If(Language.ContainsKey("stampaetichettetestata"), Language("stampaetichettetestata"), "stampaetichettetestata")
                CascadeMenu.AddButton("AjaxExecute('" & InnerHtml & "','" & JsEncode(Request("container2")) & "','POST');", "ButtonPrinterShadow", NomeBottoni, ControlliGrafici.CascadeMenu.Direzione.Destra)
            End If

            Colonna.Controls.Add(ButtonMenu)
            Me.Controls.Add(CascadeMenu)
            ' The link makes a left click on the row button open the menu to the right.
            CascadeMenu.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra)
            Row.Cells.Add(Colonna)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " STAMPA PAGINAZIONE "
    ''' <summary>
    ''' Footer with previous, page box, go and next controls; each posts the current state including
    ''' actualpage and totalpage so PageBackward, PageForward and PageGo can clamp against them.
    ''' </summary>
    Private Function StampaTabella_Paginazione() As Table
        Try

            Dim Tabella As New Table
            Tabella.CssClass = "FooterTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Dim Riga As New TableRow
            Riga.CssClass = "Pager"
            Dim Colonna As New TableCell
            Colonna.HorizontalAlign = HorizontalAlign.Center
            Dim Pulsante As New HtmlControls.HtmlInputButton
            Pulsante.ID = "PageBackward"
            Pulsante.Attributes.Add("Class", "LeftArrow")
            If Language.ContainsKey("backward") Then
                Pulsante.Attributes.Add("Title", (Language("backward")))
            Else
                Pulsante.Attributes.Add("Title", "backward")
            End If
            Dim ScriptAzione As String = "app=" & JsEncode(Request("app"))
            ScriptAzione &= "&page=" & JsEncode(Request("page"))
            ScriptAzione &= "&azione=pagebackward"
            GeneraUrl(ScriptAzione, True, True, True, True, True, True)
            Pulsante.Attributes.Add("onclick", "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');")
            Colonna.Controls.Add(Pulsante)
            Dim Etichetta As New Label
            Etichetta.CssClass = "Label"
            If Language.ContainsKey("page") Then
                Etichetta.Text = (Language("page"))
            Else
                Etichetta.Text = "page"
            End If
            Colonna.Controls.Add(Etichetta)
            Dim TextBox As New System.Web.UI.WebControls.TextBox
            TextBox.CssClass = "InputPage"
            TextBox.ID = "InputPage"
            ' The page box takes at most five characters.
            TextBox.MaxLength = 5
            TextBox.Attributes.Add("Size", "5")
            TextBox.Text = ActualPage.ToString
            Colonna.Controls.Add(TextBox)
            Etichetta = New Label
            Etichetta.CssClass = "Label"
            If Language.ContainsKey("of") Then
                Etichetta.Text = (Language("of"))
            Else
                Etichetta.Text = "of"
            End If
            ' Shows "of" followed by the TotalPage just recomputed by StampaTabella_Dati.
            Etichetta.Text &= " " & TotalPage.ToString
            Colonna.Controls.Add(Etichetta)
            Pulsante = New HtmlControls.HtmlInputButton
            Pulsante.Attributes.Add("Class", "ButtonGo")
            ScriptAzione = "app=" & JsEncode(Request("app"))
            ScriptAzione &= "&page=" & JsEncode(Request("page"))
            ScriptAzione &= "&azione=pagego"
            GeneraUrl(ScriptAzione, True, True, True, True, True, True)
            ' The page number is read in the browser through the box's element id, ClientID &
            ' "_InputPage", and URL-encoded there.
            ScriptAzione &= "&inputpage='+ encodeURIComponent(" & Me.ClientID & "_InputPage.value) + '"
            Pulsante.Attributes.Add("onclick", "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "','POST');")
            If Language.ContainsKey("go") Then
                Pulsante.Value = (Language("go"))
            Else
                Pulsante.Value = "go"
            End If
            Colonna.Controls.Add(Pulsante)
            Pulsante = New HtmlControls.HtmlInputButton
            Pulsante.ID = "PageForward"
            Pulsante.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                Pulsante.Attributes.Add("Title", (Language("forward")))
            Else
                Pulsante.Attributes.Add("Title", "forward")
            End If
            ScriptAzione = "app=" & JsEncode(Request("app"))
            ScriptAzione &= "&page=" & JsEncode(Request("page"))
            ScriptAzione &= "&azione=pageforward"
            GeneraUrl(ScriptAzione, True, True, True, True, True, True)
            Pulsante.Attributes.Add("onclick", "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container1")) & "')")
            Colonna.Controls.Add(Pulsante)
            Riga.Cells.Add(Colonna)
            Tabella.Rows.Add(Riga)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region " PAGE BACKWARD "
    Private Sub PageBackward()
        ' Moves back one page, never below 1: page 3 becomes 2 and page 1 stays 1.
        If ActualPage > 1 Then
            ActualPage -= 1
        Else
            'Non tocco nulla siamo in pagina uno 
            ActualPage = 1
        End If
    End Sub
#End Region

#Region " PAGE FORWARD "
    Private Sub PageForward()
        ' Moves forward one page against the posted TotalPage: page 2 of 3 becomes 3, page 3 of 3
        ' stays 3, and a page below 1 jumps to the last page.
        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage += 1
        Else
            'non tocco nulla siamo alla fine 
            ActualPage = TotalPage
        End If
    End Sub
#End Region

#Region " PAGE GO "
    Private Sub PageGo()
        ' An empty validated value becomes 0, which the clamp below raises to 1.
        If Utility.ValidateString(Request("inputpage"), TelnoVan.TelnoVan.MatchType.Numeric).Trim = "" Then
            ActualPage = 0
        Else
            ' The number is parsed as Long and narrowed with CInt, so a value beyond Integer range
            ' throws and Page_Load logs it without rendering the table.
            ActualPage = CInt(Long.Parse(Utility.ValidateString(Request("inputpage"), TelnoVan.TelnoVan.MatchType.Numeric)))
        End If

        ' Clamps to the posted page count: 99 with 5 pages becomes 5.
        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub
#End Region

#Region " LANCIA WINDOW INFORMAZIONI "
    ''' <summary>
    ''' Emits a script that asks page 2 to show the requested information in container2 after the
    ''' table has loaded.
    ''' </summary>
    Private Sub LanciaWindowInformazioni()
        Try
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim ScriptAzione As String = "app=" & JsEncode(Request("app"))
            ScriptAzione &= "&page=2"
            ScriptAzione &= "&azione=informazioni"
            ScriptAzione &= "&informazioni=" & JsEncode(Request("informazioni"))
            Script.InnerHtml = "AjaxExecute('" & ScriptAzione & "','" & JsEncode(Request("container2")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " CREAZIONE DEL PARAMETRO URL PER OGNI AZIONE "
    ''' <summary>
    ''' Appends state to an action URL in place, selected by flags. Search values are read in the
    ''' browser at click time by element id, so they reflect what the user typed even before a
    ''' search ran; page and sort values come from the server fields of this request. Each caller
    ''' turns off the groups it appends itself, so a key is not sent twice.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean, ByVal Cerca As Boolean, ByVal Paginazione As Boolean, ByVal Ordinamento As Boolean, ByVal ModRicerca As Boolean, ByVal ModEtichette As Boolean)
        Try
            If Container Then
                Url &= "&container1=" & JsEncode(Request("container1"))
                Url &= "&container2=" & JsEncode(Request("container2"))
                Url &= "&container3=" & JsEncode(Request("container3"))
            End If
            If ModRicerca Then
                Url &= "&modalitaricerca=" & JsEncode(Request("modalitaricerca"))
            End If

            If ModEtichette Then
                Url &= "&modalitaetich=" & JsEncode(Request("modalitaetich"))
            End If

            If Cerca Then
                ' The search pieces close and reopen the surrounding script literal to call
                ' encodeURIComponent on live element values.
                Url &= "&cercaanno='+encodeURIComponent($('" & Me.ClientID & "_TextCercaAnno').value)+'"
                Url &= "&cercalineaproduzione='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaLineaProduzione_Hidden').value)+'"
                Url &= "&cercanumeroordine='+encodeURIComponent($('" & Me.ClientID & "_TextCercaNumeroOrdine').value)+'"
                ' By product the value comes from the popup's hidden field; in other modes from
                ' the product text box of the filter row.
                If ModalitaRicerca = "perprodotto" Then
                    Url &= "&cercaprodotto='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaProdotto_Hidden').value)+'"
                Else
                    Url &= "&cercaprodotto='+encodeURIComponent($('" & Me.ClientID & "_TextCercaProdotto').value)+'"
                End If
                ' Only sent when MostraCommessa is true.
                If MostraCommessa Then
                    Url &= "&cercacommessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCommessa_Hidden').value)+'"
                End If
                Url &= "&cercastatoordine='+encodeURIComponent($('" & Me.ClientID & "_DropCercaStatoOrdine').value)+'"
                Url &= "&cercasettimana='+encodeURIComponent($('" & Me.ClientID & "_TextCercaSettimana').value)+'"
            End If
            If Paginazione Then
                ' Current page and page count, read back by InizializzaValori on the next request.
                Url &= "&actualpage=" & ActualPage
                Url &= "&totalpage=" & TotalPage
            End If
            If Ordinamento Then
                Url &= "&orddettaglio=" & JsEncode(Ord_Dettaglio)
                Url &= "&ordverso=" & JsEncode(Ord_Verso)
            End If
            If ListaParametri.ContainsKey("FILTAGGT_DATACREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_DATACREAZIONE")) Then
                ' Year, month and day are padded to 4, 2 and 2 digits (day 7 becomes 07) and
                ' joined into the yyyyMMdd value parsed by StampaTabella_Dati.
                Url &= "&finddatacreazione='+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONE_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONE_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONE_Giorno').value,2) +'"
            End If
            If ListaParametri.ContainsKey("FILTAGGT_USERCREAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_USERCREAZIONE")) Then
                ' Creation user and warehouse are sent from the popups' hidden fields only when
                ' their filters are configured.
                Url &= "&cercautcreazione='+ $('" & Me.ClientID & "_FindUtCreazione_Hidden').value +'"
            End If
            If ListaParametri.ContainsKey("FILTAGGT_MAGAZZINO") AndAlso Boolean.Parse(ListaParametri("FILTAGGT_MAGAZZINO")) Then
                Url &= "&cercamagazzino='+ $('" & Me.ClientID & "_CercaMagazzino_Hidden').value +'"
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Function JsEncode(ByVal Valore As String) As String
        ' Appending an empty string turns Nothing into "", and JavaScriptStringEncode escapes
        ' quotes and backslashes so the value can sit inside a single-quoted script literal.
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function
#End Region

#Region " TORNA A DESKTOP "
    Private Sub TornaADesktop()
        Try
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' Redirects the browser to page 1 of the same app with forzato=true.
            Script.InnerHtml = "window.location.href = 'default.aspx?app=" & JsEncode(Request("app")) & "&page=1&forzato=true'"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
