' Renders a page section that lists recorded production hours from dt_ordprz_ril, with filters,
' sortable columns, a per-row edit/delete menu and per-department totals. Page_Load reads the
' login from session and runs InizializzaValori to fill the module, function and parameter
' dictionaries and the feature flags, then dispatches on the azione request value. The first
' request, with no recognised azione, only emits three empty containers and a script that calls
' back with azione=caricatabella. That second request builds the toolbar, heading, tabs and
' scrolling grid inside Container1. Filter and sort state lives only in the query string:
' GeneraUrl copies container IDs, filters, dates, tab and sort order into every generated
' AjaxExecute URL, so each reload reproduces the same view.
Imports System.Data.Odbc
Imports TelnoVan.Extensions
Imports TelnoVan
Imports PWKernel
Imports System.Web.UI

''' <summary>
''' One instance serves one request. Every field below is filled in Page_Load and InizializzaValori,
''' so all rendering methods assume InizializzaValori has already run.
''' </summary>
Public Class GestioneOreCommesse
    Inherits System.Web.UI.UserControl

    'Standard Attributes
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from the session login in Page_Load. It supplies dictionaries, description lookups and
    ''' SQL helper fragments, and every catch block in the class logs through it.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translation table for the login's language; every visible label and every error key passes
    ''' through Language.Translate.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' User modules for the current app. InizializzaValori uses its string values directly as
    ''' Boolean conditions, so they are converted implicitly from text.
    ''' </summary>
    Private ListaModuli As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Function-level settings for the app. Its NUMERODECIMALI overrides the parameter value, and
    ''' the feature flags need both this dictionary and ListaParametri to agree.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
    Private ListaParametri As Generic.Dictionary(Of String, String)

    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    ''' <summary>
    ''' Used by StampaTabella_Dati to expand each selected employee into the codes returned by
    ''' RecuperaListaCambiRuoloDipendente; the filter row creates its own local instance for the
    ''' subordinate tree.
    ''' </summary>
    Private FunzioniHR As PWKernel.FunzioniHR

    Private FormatoDecimali As System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' Digits after the decimal point for hours and costs, fed to the .NET "N" format. The default
    ''' is 2, so 7.5 prints as 7.50; with NUMERODECIMALI = 3 the format becomes "N3" and 7.500 is
    ''' shown. Group and decimal separators follow the thread culture.
    ''' </summary>
    Private NumeroDecimali As Integer

    Private FunzioniCommessa As PWKernel.FunzioniCommessa

    ''' <summary>
    ''' Column used in ORDER BY and to mark the active sort button. InizializzaValori restricts it
    ''' to six column names and falls back to DATAORAINIZIO.
    ''' </summary>
    Private Ord_Dettaglio As String
    ''' <summary>
    ''' Sort direction as text. Only "decrescente" adds DESC and any other value sorts ascending. It
    ''' is compared case-insensitively and copied unchanged into generated URLs.
    ''' </summary>
    Private Ord_Verso As String

    ''' <summary>
    ''' Comma-separated department type codes that scope the whole page. It is recomputed from the
    ''' request on every access, so its value can change only between requests. Without a
    ''' tipireparto value it is built from the type codes of the enabled modules, and a disabled
    ''' module contributes nothing. An empty result makes StampaTabella_Dati show an error row
    ''' instead of running the query.
    ''' </summary>
    Private ReadOnly Property FILTRO_REPARTI As String
        Get
            If Request("tipireparto") Is Nothing OrElse (Request("tipireparto") & "").IsEmpty() Then
                Return {If(MODULO_LAVORAZIONI, FunzioniAnagrafiche.TipoReparto.Lavorazione & "", ""), If(MODULO_MONTAGGIO, FunzioniAnagrafiche.TipoReparto.Montaggio & "", "")}.WhereNotEmpty().Concat(",")
            Else
                ' Splits on commas, trims each piece, keeps only the pieces made entirely of
                ' digits, then joins them again. For example " 1, x ,2," becomes "1,2", and "a,b"
                ' leaves nothing. The result is later placed inside SQL IN lists.
                Return String.Join(",", (Request("tipireparto") & "").Split(","c).Select(Function(Tipo) Tipo.Trim()).Where(Function(Tipo) Tipo <> "" AndAlso Tipo.All(Function(Carattere) Carattere >= "0"c AndAlso Carattere <= "9"c)))
            End If
        End Get
    End Property

    ''' <summary>
    ''' True only when the machining module is present, both GESTISCILAVORAZIONI switches are on,
    ''' and the current department filter contains the Lavorazione type code, compared as text.
    ''' Together with ABILITA_MONTAGGIO it decides whether the toolbar shows any insert buttons.
    ''' </summary>
    Private ReadOnly Property ABILITA_LAVORAZIONI As Boolean
        Get
            Return MODULO_LAVORAZIONI AndAlso GESTISCI_LAVORAZIONI AndAlso FILTRO_REPARTI.Split(",").Contains(CStr(FunzioniAnagrafiche.TipoReparto.Lavorazione))
        End Get
    End Property

    ''' <summary>
    ''' The same three-part test as ABILITA_LAVORAZIONI, applied to the assembly module, the
    ''' GESTISCIMONTAGGIO switches and the Montaggio type code.
    ''' </summary>
    Private ReadOnly Property ABILITA_MONTAGGIO As Boolean
        Get
            Return MODULO_MONTAGGIO AndAlso GESTISCI_MONTAGGIO AndAlso FILTRO_REPARTI.Split(",").Contains(CStr(FunzioniAnagrafiche.TipoReparto.Montaggio))
        End Get
    End Property

    ''' <summary>
    ''' MODULO_* flags record which modules the user has, and GESTISCI_* flags need both the
    ''' parameter and the function switch. InizializzaValori resets each one to False at the start
    ''' of its own block.
    ''' </summary>
    Private MODULO_LAVORAZIONI As Boolean
    Private GESTISCI_LAVORAZIONI As Boolean

    Private MODULO_MONTAGGIO As Boolean
    Private GESTISCI_MONTAGGIO As Boolean

    ''' <summary>
    ''' Adds the cost column to the header, the filter row, the data rows and the footer. Every
    ''' width that depends on it must change together, or the columns stop lining up.
    ''' </summary>
    Private VISUALIZZA_COSTI As Boolean
    ''' <summary>
    ''' When False, the employee picker offers only the login's subordinate tree plus the login
    ''' employee.
    ''' </summary>
    Private GESTISCI_TUTTI_DIPENDENTI As Boolean

    ''' <summary>
    ''' Enables the second, detailed insert button in the toolbar.
    ''' </summary>
    Private INSERISCI_MULTI_LAVORAZIONI As Boolean

    ''' <summary>
    ''' Fixes the control ID so ClientID is the same on every request. The generated scripts address
    ''' elements such as &lt;ClientID&gt;_Container1 or &lt;ClientID&gt;_DropReparto that an earlier
    ''' request rendered, so this prefix must not change.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ID = "GestioneOreCommesse"
    End Sub

    ''' <summary>
    ''' Each request does one of three things, chosen by azione: render the table, redirect to the
    ''' desktop, or, on the first call, emit the empty containers plus the script that asks for the
    ''' table.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Login
        Login = DirectCast(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
        ' Created before the Try, so the catch below can log through it.
        Utility = New TelnoVan.TelnoVan(Login)

        Try

            ' Loads the translations for the login's language from the application's Dictionary
            ' folder under the site root.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")

            ' Must run before the dispatch, because the toolbar, filters, query and totals all
            ' read the flags, sort fields and dictionaries it fills.
            Call InizializzaValori()

            ' The action is trimmed and lower-cased, so "CaricaTabella" also matches. A missing or
            ' unknown action falls through to GeneraContainer.
            Select Case (Request("azione") & "").Trim().ToLower

                    'Eventi Pagina
                Case "caricatabella"
                    Call StampaTabella()
                    ' When the request carries an informazioni value, a PWWindow built from it is
                    ' added after the table controls and therefore renders below them.
                    If (Request("informazioni") & "").Trim() <> "" Then
                        Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, (Request("informazioni") & "").Trim(), Request))
                    End If
                Case "tornaadesktop"
                    Call TornaADesktop()
                ' First load: only the empty containers and the bootstrap script are produced, and
                ' no data is read.
                Case Else
                    Call GeneraContainer()
            End Select

        Catch ex As Exception
            ' An exception from any step above is logged, and the response keeps whatever controls
            ' were added before it.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the dictionaries, helpers, number formatting, sort fields and feature flags.
    ''' Everything runs in one Try. An exception at any step, such as a non-numeric NUMERODECIMALI
    ''' or a non-Boolean switch, is logged and ends the method. Every later field then keeps its
    ''' previous value: False for the flags and Nothing for the sort strings.
    ''' </summary>
    Private Sub InizializzaValori()
        Try

            ' All three dictionaries are read for the app named in the request.
            ListaModuli = Utility.GetUserModules(Request("app"), True)
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True)
            ListaParametri = Utility.GetParameters(Request("app"), "")

            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniHR = New PWKernel.FunzioniHR(Login)

            FormatoDecimali = New System.Globalization.NumberFormatInfo()
            FormatoDecimali.CurrencyDecimalSeparator = ","
            NumeroDecimali = 2
            ' The parameter value is read first, and a non-blank function value then overrides it.
            ' Integer.Parse throws on text such as "2.5", which ends initialization early.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri("NUMERODECIMALI") & "").Trim() <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni("NUMERODECIMALI") & "").Trim() <> "" Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If

            FunzioniCommessa = New PWKernel.FunzioniCommessa(Login)

            Ord_Dettaglio = (Request("orddettaglio") & "")
            If Ord_Dettaglio.IsEmpty() Then
                Ord_Dettaglio = "DATAORAINIZIO"
            End If
            ' Whitelist check: the value is concatenated into ORDER BY, so only these six column
            ' names are kept. The comparison is case-sensitive, so anything else, including a
            ' lower-case "sede", falls back to DATAORAINIZIO.
            If Not {"CODICECOMMESSA", "SEDE", "REPARTO", "CENTRODILAVORO", "DATAORAINIZIO", "DATAORAFINE"}.Contains(Ord_Dettaglio) Then
                Ord_Dettaglio = "DATAORAINIZIO"
            End If
            ' Direction is not checked against a list. A value other than crescente or decrescente
            ' leaves the active sort button with no click action and no arrow style.
            Ord_Verso = (Request("ordverso") & "")
            If Ord_Verso.IsEmpty() Then
                Ord_Verso = "decrescente"
            End If

            MODULO_LAVORAZIONI = False
            ' AndAlso binds tighter than OrElse, so this reads as (key
            ' LAVORAZIONIPERCENTRODILAVORO present and true) or (key LAVORAZIONIPERCOMMESSA
            ' present and true). The string values are converted to Boolean implicitly, and text
            ' that is neither a Boolean nor a number throws.
            If ListaModuli.ContainsKey("LAVORAZIONIPERCENTRODILAVORO") AndAlso ListaModuli("LAVORAZIONIPERCENTRODILAVORO") OrElse
                ListaModuli.ContainsKey("LAVORAZIONIPERCOMMESSA") AndAlso ListaModuli("LAVORAZIONIPERCOMMESSA") Then
                MODULO_LAVORAZIONI = True
            End If

            MODULO_MONTAGGIO = False
            ' The same pattern, applied to the two assembly module keys.
            If ListaModuli.ContainsKey("MONTAGGIOPERCOMMESSA") AndAlso ListaModuli("MONTAGGIOPERCOMMESSA") OrElse
                ListaModuli.ContainsKey("MONTAGGIOPERDIPENDENTE") AndAlso ListaModuli("MONTAGGIOPERDIPENDENTE") Then
                MODULO_MONTAGGIO = True
            End If

            VISUALIZZA_COSTI = False
            ' Costs are shown only if both the parameter and the function say so; a key missing
            ' from either keeps them hidden.
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso ListaParametri("VISUALIZZACOSTI") Then
                If ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso ListaFunzioni("VISUALIZZACOSTI") Then
                    VISUALIZZA_COSTI = True
                End If
            End If

            GESTISCI_TUTTI_DIPENDENTI = False
            ' The inline If guards Boolean.Parse. A missing or blank key yields False, "true" or
            ' "False" in any letter case parse normally, and any other text throws.
            If If(ListaFunzioni.ContainsKey("GESTISCITUTTIDIPENDENTI") AndAlso (ListaFunzioni("GESTISCITUTTIDIPENDENTI") & "").Trim() <> "",
                  Boolean.Parse((ListaFunzioni("GESTISCITUTTIDIPENDENTI") & "").Trim()), False) Then
                GESTISCI_TUTTI_DIPENDENTI = True
            End If

            GESTISCI_LAVORAZIONI = False
            ' The parameter switch is checked first and the function switch second; both must
            ' parse as True.
            If If(ListaParametri.ContainsKey("GESTISCILAVORAZIONI") AndAlso (ListaParametri("GESTISCILAVORAZIONI") & "").Trim() <> "",
                  Boolean.Parse((ListaParametri("GESTISCILAVORAZIONI") & "").Trim()), False) Then
                If If(ListaFunzioni.ContainsKey("GESTISCILAVORAZIONI") AndAlso (ListaFunzioni("GESTISCILAVORAZIONI") & "").Trim() <> "",
                      Boolean.Parse((ListaFunzioni("GESTISCILAVORAZIONI") & "").Trim()), False) Then
                    GESTISCI_LAVORAZIONI = True
                End If
            End If

            GESTISCI_MONTAGGIO = False
            ' The same two-level check, applied to assembly.
            If If(ListaParametri.ContainsKey("GESTISCIMONTAGGIO") AndAlso (ListaParametri("GESTISCIMONTAGGIO") & "").Trim() <> "",
                  Boolean.Parse((ListaParametri("GESTISCIMONTAGGIO") & "").Trim()), False) Then
                If If(ListaFunzioni.ContainsKey("GESTISCIMONTAGGIO") AndAlso (ListaFunzioni("GESTISCIMONTAGGIO") & "").Trim() <> "",
                      Boolean.Parse((ListaFunzioni("GESTISCIMONTAGGIO") & "").Trim()), False) Then
                    GESTISCI_MONTAGGIO = True
                End If
            End If

            INSERISCI_MULTI_LAVORAZIONI = False
            ' Only the parameter controls this flag; no function-level switch is consulted.
            If ListaParametri.ContainsKey("INSERISCIMULTILAVORAZIONI") AndAlso (ListaParametri("INSERISCIMULTILAVORAZIONI") & "").Trim() <> "" Then
                INSERISCI_MULTI_LAVORAZIONI = Boolean.Parse((ListaParametri("INSERISCIMULTILAVORAZIONI") & "").Trim())
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' First-request bootstrap. Adds three empty divs and a script that loads the table into
    ''' Container1, using today as both ends of the date range and the situazione tab unless the
    ''' request names another. The containers' client IDs are passed on as container1..3, and later
    ''' requests use them as targets. container1 receives table reloads, container2 receives
    ''' insert/edit/delete responses, and container3 is handed to the pickers and date selectors.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            'Container1
            Dim objContainer1 As New HtmlControls.HtmlGenericControl("DIV")
            objContainer1.ID = "Container1"
            Me.Controls.Add(objContainer1)

            'Container2
            Dim objContainer2 As New HtmlControls.HtmlGenericControl("DIV")
            objContainer2.ID = "Container2"
            Me.Controls.Add(objContainer2)

            'Container3
            Dim objContainer3 As New HtmlControls.HtmlGenericControl("DIV")
            objContainer3.ID = "Container3"
            Me.Controls.Add(objContainer3)

            ' Sort, department types and informazioni are forwarded as received. InizializzaValori
            ' and FILTRO_REPARTI then check them on the next request.
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=caricatabella"
            Url &= "&container1=" & Me.ClientID & "_Container1"
            Url &= "&container2=" & Me.ClientID & "_Container2"
            Url &= "&container3=" & Me.ClientID & "_Container3"
            ' Both ends are set to today in yyyyMMdd, the format StampaTabella_Dati parses with
            ' ParseExact, so the first view lists the current day.
            Url &= "&cercadatada=" & DateTime.Now.ToString("yyyyMMdd")
            Url &= "&cercadataa=" & DateTime.Now.ToString("yyyyMMdd")
            Url &= "&orddettaglio=" & Request("orddettaglio")
            Url &= "&ordverso=" & Request("ordverso")
            Url &= "&tipireparto=" & Request("tipireparto")
            Url &= "&informazioni=" & Request("informazioni")
            If (Request("tab") & "").Trim() <> "" Then
                Url &= "&tab=" & Request("tab")
            Else
                Url &= "&tab=situazione"
            End If

            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The URL is embedded in a single-quoted JavaScript string literal, and the response
            ' is directed at Container1, which the next request knows as container1.
            Script.InnerHtml = "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container1','POST');"
            Me.Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the full view for azione=caricatabella, adding controls in display order: toolbar,
    ''' heading, tabs, scrolling grid and keyboard manager. One ODBC connection to the company
    ''' database is opened here and shared by every lookup in StampaTabella_Dati. The Finally block
    ''' closes it when an exception skips the normal Close.
    ''' </summary>
    Private Sub StampaTabella()
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Call StampaTabella_ToolBar()

            Call StampaTabella_Intestazione()

            Call StampaTabella_Tabs()

            'ScrollTable

            Dim objScroolTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScroolMontaggio", 95, False, 0, True, True)
            ' The scroll table is added to the page before its Header, Body and Footer are
            ' assigned; those three are separate tables built below.
            Me.Controls.Add(objScroolTable)

            Dim TotaleOreGenerale As Double = 0
            Dim TotaleCostoGenerale As Double = 0

            ' Per-department running totals keyed by department code. StampaTabella_Dati fills it
            ' while rendering rows and the footer reads it, so the body must be built before the
            ' footer. Because it is a SortedDictionary, the footer lists departments in key order.
            Dim HashTotaleReparti As New Generic.SortedDictionary(Of String, TotaleReparto)
            objScroolTable.Header = StampaTabella_HeaderRow()
            objScroolTable.Body = StampaTabella_Dati(DBData, HashTotaleReparti)

            objScroolTable.Footer = StampaTabella_Dati_FooterRow(HashTotaleReparti)

            'Attiva funzionalità da Tastiera
            Dim KeysEvents As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction()
            ' Enter clicks the search button created by StampaTabella_HeaderRow_Filtri, whose
            ' client ID is <ClientID>_ButtonCerca.
            KeysEvents.EnterKey = Me.ClientID & "_ButtonCerca"

            Dim KeyManager As New ControlliGrafici.KeyboardManager(Login, KeysEvents, "gestionemontaggio")
            Me.Controls.Add(KeyManager)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Toolbar with the insert actions and the back-to-desktop button. Every insert URL targets
    ''' page 13, renders into container2 and carries all current filters, dates, tab and sort order
    ''' through GeneraUrl.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolgestionemontaggio", False)
            ToolBar.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard
            Dim Url As String = ""
            Dim UrlNuovo As String = ""

            ' Insert actions appear only when at least one of the two department types is both
            ' enabled and inside the current filter.
            If ABILITA_LAVORAZIONI OrElse ABILITA_MONTAGGIO Then
                UrlNuovo = "app=" & Request("app")
                UrlNuovo &= "&page=13"
                UrlNuovo &= "&azione=inseriscilavorazione"
                ' The fragment '+encodeURIComponent(...)+' closes and reopens the JavaScript
                ' string around the URL. The order code is therefore read from the picker's hidden
                ' field when the button is clicked, not when the page is built. With order X123
                ' selected, the request carries commessa=X123.
                UrlNuovo &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Call GeneraUrl(UrlNuovo, True, True, True, True)
                ToolBar.AddButton("AjaxExecute('" & UrlNuovo & "','" & Request("container2") & "','POST')", "ButtonAdd", Language.Translate("inserisci"), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)
                ' A second insert button with the same URL plus dettagliato=true.
                If INSERISCI_MULTI_LAVORAZIONI Then
                    UrlNuovo = "app=" & Request("app")
                    UrlNuovo &= "&page=13"
                    UrlNuovo &= "&azione=inseriscilavorazione"
                    UrlNuovo &= "&dettagliato=true"
                    UrlNuovo &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                    Call GeneraUrl(UrlNuovo, True, True, True, True)
                    ToolBar.AddButton("AjaxExecute('" & UrlNuovo & "','" & Request("container2") & "','POST')", "ButtonAdd", Language.Translate("inseriscidettagliato"), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)
                End If

                ' Block insert also forwards the currently selected work centre, read on the
                ' client in the same way.
                UrlNuovo = "app=" & Request("app")
                UrlNuovo &= "&page=13"
                UrlNuovo &= "&azione=inseriscibloccolavorazione"
                UrlNuovo &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                UrlNuovo &= "&centrodilavoro='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCentroDiLavoro_Hidden').value)+'"
                Call GeneraUrl(UrlNuovo, True, True, True, True)
                ToolBar.AddButton("AjaxExecute('" & UrlNuovo & "','" & Request("container2") & "','POST')", "ButtonAdd", Language.Translate("inserisciblocco"), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)

                ' Options for one drop-down button: weekly insert by order (xcommessa) or by
                ' employee (xdipendente). Both forward the order and the work centre.
                Dim ListaOpzioni As New ArrayList

                ' xCommessa
                Dim OpzioneCommessa As New ControlliGrafici.ToolBar.OpzioniToolItem()
                OpzioneCommessa.Icona = "Progetto"
                OpzioneCommessa.Descrizione = Language.Translate("xcommessa")
                UrlNuovo = "app=" & Request("app")
                UrlNuovo &= "&page=13"
                UrlNuovo &= "&azione=inseriscilavorazionesettimana"
                UrlNuovo &= "&modalita=xcommessa"
                UrlNuovo &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                UrlNuovo &= "&centrodilavoro='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCentroDiLavoro_Hidden').value)+'"
                Call GeneraUrl(UrlNuovo, True, True, True, True)
                OpzioneCommessa.JavaScripts = "AjaxExecute('" & UrlNuovo & "','" & Request("container2") & "','POST');"
                ListaOpzioni.Add(OpzioneCommessa)

                ' xDipendente
                Dim OpzioneDipendente As New ControlliGrafici.ToolBar.OpzioniToolItem()
                OpzioneDipendente.Icona = "Elementi"
                OpzioneDipendente.Descrizione = Language.Translate("xdipendente")
                UrlNuovo = "app=" & Request("app")
                UrlNuovo &= "&page=13"
                UrlNuovo &= "&azione=inseriscilavorazionesettimana"
                UrlNuovo &= "&modalita=xdipendente"
                UrlNuovo &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                UrlNuovo &= "&centrodilavoro='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCentroDiLavoro_Hidden').value)+'"
                Call GeneraUrl(UrlNuovo, True, True, True, True)
                OpzioneDipendente.JavaScripts = "AjaxExecute('" & UrlNuovo & "','" & Request("container2") & "','POST');"
                ListaOpzioni.Add(OpzioneDipendente)

                ' The main button has no script of its own; only its two options send requests.
                ToolBar.AddButton("", "ButtonAdd", Language.Translate("inseriscisettimana"), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, ListaOpzioni)
            End If

            ' Back-to-desktop sends tornaadesktop into container1, and Page_Load answers with the
            ' redirect script from TornaADesktop.
            Url = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=tornaadesktop"
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & Request("container1") & "','POST');", "ButtonDesktop", Language.Translate("tornaadesktop"), ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)

            ToolBar.Caption = StampaTabella_ToolBar_Caption()

            Me.Controls.Add(ToolBar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Caption holding the department-type drop-down, whose change reloads the table. GeneraUrl
    ''' with Cerca set reads _DropReparto on the client, so the new selection becomes tipireparto
    ''' and therefore the next FILTRO_REPARTI. Returns Nothing if building fails.
    ''' </summary>
    Private Function StampaTabella_ToolBar_Caption() As HtmlControls.HtmlGenericControl
        Try

            Dim MainDiv As New HtmlControls.HtmlGenericControl("div")
            MainDiv.Attributes.Add("class", "BoldCell")

            'reparto
            MainDiv.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("reparto") & ": "})
            Dim objCombo As New WebControls.DropDownList
            objCombo.ID = "DropReparto"
            objCombo.CssClass = "InputWhite"
            ' The combined choice exists only when both modules are present, and it is listed
            ' first. Its value, the Lavorazione code then the Montaggio code, equals the default
            ' FILTRO_REPARTI built when no tipireparto is sent and both modules are on.
            If MODULO_LAVORAZIONI AndAlso MODULO_MONTAGGIO Then
                objCombo.Items.Add(New WebControls.ListItem(Language.Translate("lavormont"), FunzioniAnagrafiche.TipoReparto.Lavorazione & "," & FunzioniAnagrafiche.TipoReparto.Montaggio))
            End If
            If MODULO_LAVORAZIONI Then
                objCombo.Items.Add(New WebControls.ListItem(Language.Translate("lavorazioni"), FunzioniAnagrafiche.TipoReparto.Lavorazione))
            End If
            If MODULO_MONTAGGIO Then
                objCombo.Items.Add(New WebControls.ListItem(Language.Translate("montaggio"), FunzioniAnagrafiche.TipoReparto.Montaggio))
            End If

            ' Preselects the option whose value equals the trimmed tipireparto from the request.
            objCombo.SelectedValue = (Request("tipireparto") & "").Trim()

            Dim UrlCambio As String = "app=" & Request("app")
            UrlCambio &= "&page=" & Request("page")
            UrlCambio &= "&azione=caricatabella"
            Call GeneraUrl(UrlCambio, True, True, True, True)

            ' onchange reloads the whole table into container1.
            objCombo.Attributes.Add("onchange", "AjaxExecute('" & UrlCambio & "', '" & Request("container1") & "', 'POST')")
            MainDiv.Controls.Add(objCombo)

            Return MainDiv

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Heading row with the login icon and a label naming the departments in view. The label is
    ''' chosen by exact text comparison with FILTRO_REPARTI, so only the three values the drop-down
    ''' produces match. The two codes in reverse order, or a list with an extra code, leave the cell
    ''' empty.
    ''' </summary>
    Private Sub StampaTabella_Intestazione()
        Try
            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = WebControls.Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            Dim Row As New WebControls.TableRow
            Dim Cella As WebControls.TableCell

            Cella = New WebControls.TableCell
            Cella.Width = WebControls.Unit.Pixel(60)
            Dim Icona As New HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(Icona)
            Row.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If FILTRO_REPARTI = FunzioniAnagrafiche.TipoReparto.Lavorazione & "," & FunzioniAnagrafiche.TipoReparto.Montaggio Then
                Cella.Text = Language.Translate("lavormont")
            End If
            If FILTRO_REPARTI = FunzioniAnagrafiche.TipoReparto.Lavorazione Then
                Cella.Text = Language.Translate("lavorazioni")
            End If
            If FILTRO_REPARTI = FunzioniAnagrafiche.TipoReparto.Montaggio Then
                Cella.Text = Language.Translate("montaggio")
            End If
            Row.Cells.Add(Cella)

            Table.Rows.Add(Row)

            Me.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Two tabs that reload the table. situazione keeps the dates currently entered in the date
    ''' pickers, while anomalie resets both dates to today. Each tab appends its own tab value, so
    ''' GeneraUrl is called here without the tab and date parts.
    ''' </summary>
    Private Sub StampaTabella_Tabs()
        Try
            Dim Tabs As New ControlliGrafici.Tabs(Login)

            Dim Url As String = "app=" & Request("app")
            Url &= "&azione=caricatabella"
            Url &= "&page=" & Request("page")
            Call GeneraUrl(Url, False, True, False, True)

            Dim UrlTab As String = Url
            UrlTab &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelCercaDataDa", "cercadatada")
            UrlTab &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelCercaDataA", "cercadataa")
            ' A tab is marked active only when the request's tab equals its name exactly;
            ' GeneraContainer defaults it to situazione.
            Tabs.Add("AjaxExecute('" & UrlTab & "&tab=situazione','" & Request("container1") & "','POST');", Language.Translate("tabsituazione"), (Request("tab") & "" = "situazione"))

            UrlTab = Url
            UrlTab &= "&cercadatada=" & DateTime.Now.ToString("yyyyMMdd")
            UrlTab &= "&cercadataa=" & DateTime.Now.ToString("yyyyMMdd")
            Tabs.Add("AjaxExecute('" & UrlTab & "&tab=anomalie','" & Request("container1") & "','POST');", Language.Translate("tabanomalie"), (Request("tab") & "" = "anomalie"))

            Me.Controls.Add(Tabs)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header table whose percentage widths must match the data and footer rows. Without costs
    ''' 16+20+8+10+10+10+8+8+8+2 = 100; with costs 10+18+8+10+10+10+8+8+8+8+2 = 100. The first two
    ''' columns together (36 or 28) equal the single first data cell. The filter row is appended as
    ''' a second row before returning.
    ''' </summary>
    Private Function StampaTabella_HeaderRow() As WebControls.Table
        Try
            Dim Table As New WebControls.Table

            Table.CssClass = "HeaderTable"
            Table.Width = WebControls.Unit.Percentage(100)
            Table.CellSpacing = 0
            Table.CellPadding = 0

            Dim Row As New WebControls.TableRow
            Row.CssClass = "HeaderRow"

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=" & Request("azione")

            Dim HCell As New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(If(VISUALIZZA_COSTI, 10, 16))
            'Testatina
            HCell.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("commessa")})
            ' Sort buttons exist only on the six columns accepted by the Ord_Dettaglio whitelist.
            HCell.Controls.Add(StampaTabella_HeaderRow_ButtonOrdinamento("CODICECOMMESSA"))
            Row.Cells.Add(HCell)

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(If(VISUALIZZA_COSTI, 18, 20))
            HCell.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("componente")})
            Row.Cells.Add(HCell)

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(8)
            'Testatina
            HCell.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("sede")})
            HCell.Controls.Add(StampaTabella_HeaderRow_ButtonOrdinamento("SEDE"))
            Row.Cells.Add(HCell)

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(10)
            'Testatina
            HCell.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("reparto")})
            HCell.Controls.Add(StampaTabella_HeaderRow_ButtonOrdinamento("REPARTO"))
            Row.Cells.Add(HCell)

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(10)
            'Testatina
            HCell.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("centrodilavoro")})
            HCell.Controls.Add(StampaTabella_HeaderRow_ButtonOrdinamento("CENTRODILAVORO"))
            Row.Cells.Add(HCell)

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(10)
            'Testatina
            HCell.Text = Language.Translate("dipendente")
            Row.Cells.Add(HCell)

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(8)
            'Testatina
            HCell.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("datainizio")})
            HCell.Controls.Add(StampaTabella_HeaderRow_ButtonOrdinamento("DATAORAINIZIO"))
            Row.Cells.Add(HCell)

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(8)
            'Testatina
            HCell.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("datafine")})
            HCell.Controls.Add(StampaTabella_HeaderRow_ButtonOrdinamento("DATAORAFINE"))
            Row.Cells.Add(HCell)

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(8)
            HCell.Text = Language.Translate("totaleore")
            Row.Cells.Add(HCell)

            If VISUALIZZA_COSTI Then
                HCell = New WebControls.TableHeaderCell
                HCell.Width = WebControls.Unit.Percentage(8)
                HCell.Text = Language.Translate("costototale")
                Row.Cells.Add(HCell)
            End If

            HCell = New WebControls.TableHeaderCell
            HCell.Width = WebControls.Unit.Percentage(2)
            HCell.Text = "&nbsp;"
            Row.Cells.Add(HCell)

            Table.Rows.Add(Row)

            Call StampaTabella_HeaderRow_Filtri(Table)

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Second header row with one filter per column, in header order. Each picker is prefilled from
    ''' its cerca* request value, and the search button posts them all back through GeneraUrl. An
    ''' exception anywhere, such as a malformed VEDITUTTECOMMESSE or a failed subordinate lookup, is
    ''' logged and leaves this row out of the table.
    ''' </summary>
    Private Sub StampaTabella_HeaderRow_Filtri(ByRef Table As WebControls.Table)
        Try
            Dim Row As New WebControls.TableRow
            Row.CssClass = "TrSearch"

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=" & Request("azione")
            Call GeneraUrl(Url, True, True, True, True)

            Dim Cella As WebControls.TableCell

            Cella = New WebControls.TableCell
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Center
            Dim Ril As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCodiceCommessa", "dt_commes", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
            ' Unless VEDITUTTECOMMESSE is present and true, the order picker hides orders whose
            ' AVANZAMENTO is 'C'.
            If Not ListaFunzioni.ContainsKey("VEDITUTTECOMMESSE") OrElse Not Boolean.Parse(ListaFunzioni("VEDITUTTECOMMESSE")) Then
                Ril.Filter = "AVANZAMENTO<>'C'"
            End If
            Ril.Width = WebControls.Unit.Percentage(90)
            Ril.CssClass = "popupricercainline"
            If (Request("cercacodicecommessa") & "").Trim() <> "" Then Ril.Value = Request("cercacodicecommessa")
            Cella.Controls.Add(Ril)
            Row.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = "LabelBlue"
            Cella.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("barcode")})
            ' Barcode box: StampaTabella_Dati matches its text exactly against CHIAVECOMPONENTE,
            ' through an ODBC parameter.
            Dim InputCerca As New WebControls.TextBox
            InputCerca.Width = WebControls.Unit.Percentage(30)
            InputCerca.CssClass = "FieldSearch"
            InputCerca.ID = "TextComponente"
            If (Request("cercacomponente") & "").Trim() <> "" Then InputCerca.Text = Request("cercacomponente")
            Cella.Controls.Add(InputCerca)
            Cella.Controls.Add(New WebControls.Literal() With {.Text = " " & Language.Translate("codice")})
            ' Code box: matched as a substring of the product code of the production order.
            Dim InputCercaCodice As New WebControls.TextBox
            InputCercaCodice.Width = WebControls.Unit.Percentage(30)
            InputCercaCodice.CssClass = "FieldSearch"
            InputCercaCodice.ID = "TextCodice"
            If (Request("cercacodice") & "").Trim() <> "" Then InputCercaCodice.Text = Request("cercacodice")
            Cella.Controls.Add(InputCercaCodice)
            Row.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Center
            Ril = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaSede", "an_prz_sedi", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
            Ril.FiltraStato = True
            Ril.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            Ril.Width = WebControls.Unit.Percentage(90)
            Ril.CssClass = "popupricercainline"
            If (Request("cercasede") & "").Trim() <> "" Then Ril.Value = Request("cercasede")
            Cella.Controls.Add(Ril)
            Row.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Center
            Ril = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaReparto", "an_prz_reparti", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
            ' Only departments of the types in view are offered; a filter of "1,2" becomes TIPO IN
            ' ('1','2').
            Ril.Filter = "TIPO IN ('" & (FILTRO_REPARTI.Replace(",", "','")) & "')"
            Ril.FiltraStato = True
            Ril.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            Ril.Width = WebControls.Unit.Percentage(90)
            Ril.CssClass = "popupricercainline"
            If (Request("cercareparto") & "").Trim() <> "" Then Ril.Value = Request("cercareparto")
            Cella.Controls.Add(Ril)
            Row.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Center
            Ril = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCentroDiLavoro", "an_prz_impianti", Request("container2"), Login.DBAziendaString, Application, Request("container3"))
            ' Work centres are limited to those whose department is of a type in view, using the
            ' same company/state fragment as the data query.
            Ril.Filter = "REPARTO IN (SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA") & " AND TIPO IN ('" & (FILTRO_REPARTI.Replace(",", "','")) & "'))"
            Ril.FiltraStato = True
            Ril.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            Ril.Width = WebControls.Unit.Percentage(90)
            Ril.CssClass = "popupricercainline"
            If (Request("cercacentrodilavoro") & "").Trim() <> "" Then Ril.Value = Request("cercacentrodilavoro")
            Cella.Controls.Add(Ril)
            Row.Cells.Add(Cella)


            Cella = New WebControls.TableCell
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Center
            ' Employee picker with multiple selection, so cercadipendente arrives as a
            ' comma-separated list of codes. The extra STATO entry is passed to the picker
            ' unchanged.
            Ril = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaDipendente", "pop_dipendenti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, New Generic.Dictionary(Of String, String) From {{"STATO", "!A"}})
            Ril.DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
            Ril.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            Ril.Width = WebControls.Unit.Percentage(90)
            Ril.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            Ril.CssClass = "popupricercainline"
            Ril.FiltraStato = False
            If (Request("cercadipendente") & "").Trim() <> "" Then Ril.Value = Request("cercadipendente")
            ' An employee qualifies if their production department is of a type in view, or if
            ' their REPARTIABILITATI list names such a department. Wrapping both sides in commas
            ' makes the match whole-code, so code 12 matches ",3,12," but code 1 does not. In
            ' addition, STATO must be NULL or empty, or 'A' with no other employee pointing back
            ' to it through ELEMENTOORIGINE.
            Ril.Filter = "( REPARTOPROD IN ( " &
                         "  SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA") &
                         " AND TIPO IN (" & FILTRO_REPARTI & ") " &
                         ") OR EXISTS ( " &
                         "  SELECT 1 FROM an_prz_reparti " &
                         "  WHERE " & Utility.SQL_DittaStato(True, True, "DITTA") &
                         "   AND CONCAT(',', an_hr_dipendenti.REPARTIABILITATI ,',') LIKE CONCAT('%,', an_prz_reparti.CODICE, ',%') " &
                         "  AND TIPO IN (" & FILTRO_REPARTI & ") )) " &
                         "AND ( " &
                         "   (STATO IS NULL OR STATO = '') " &
                         "OR (STATO = 'A' AND NOT EXISTS ( " &
                         "      SELECT 1 FROM an_hr_dipendenti a2 " &
                         "      WHERE a2.ELEMENTOORIGINE = an_hr_dipendenti.CODICE AND an_hr_dipendenti.CODICE <> a2.CODICE " &
                         "   )))"

            ' Restricted mode: the picker offers only the login's subordinate tree plus the login
            ' employee. When the login has no HR employee, the list stays empty and the IN clause
            ' is built from an empty list.
            If Not GESTISCI_TUTTI_DIPENDENTI Then
                Dim FunzioniHR As New PWKernel.FunzioniHR(Login)
                Dim ListaAbilitati As New ArrayList
                If Login.DipendenteHR.IsNotEmpty() Then
                    ' recupera i dipendenti sottoposti che dipendono da me
                    ListaAbilitati = FunzioniHR.RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile(Login.DipendenteHR)
                    If ListaAbilitati Is Nothing Then
                        ' A Nothing result becomes an exception named after the employee; the
                        ' catch logs it and the filter row is not added.
                        Throw New Exception("er_RecuperaAlberoCompletoDipendentiSottopostiDaResponsabile_" & Login.DipendenteHR)
                    End If
                    ' aggiungi il responsabile alla lista dei sottoposti
                    If Not ListaAbilitati.Contains(Login.DipendenteHR) Then
                        ListaAbilitati.Add(Login.DipendenteHR)
                    End If
                End If
                ' Codes are joined into a quoted IN list, so A and B give CODICE IN ('A','B').
                Ril.Filter &= " AND CODICE IN ('" & String.Join("','", ListaAbilitati.ToArray()) & "')"
            End If

            Cella.Controls.Add(Ril)
            Row.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = "LabelBlue"
            Cella.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("da") & " "})
            Dim SelData_Da As New SelezionaData.SelezionaData(Login, "SelCercaDataDa", Request("container3"))
            SelData_Da.CssClass = "TextBottomAlign SelezionaDataInLine"
            ' The date pickers are highlighted only on the situazione tab, where the query
            ' requires both dates.
            SelData_Da.HighLight = (Request("tab") & "").Trim() = "situazione"
            ' Parse is called only for values that Utility.IsDate accepts.
            If Utility.IsDate(Request("cercadatada") & "") Then
                SelData_Da.Parse(Request("cercadatada"))
            End If
            Cella.Controls.Add(SelData_Da)
            Row.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = "CellaNoLeftBorder LabelBlue"
            Cella.Controls.Add(New WebControls.Literal() With {.Text = Language.Translate("a") & " "})
            Dim SelData_A As New SelezionaData.SelezionaData(Login, "SelCercaDataA", Request("container3"))
            SelData_A.CssClass = "TextBottomAlign SelezionaDataInLine"
            SelData_A.HighLight = (Request("tab") & "").Trim() = "situazione"
            If Utility.IsDate(Request("cercadataa") & "") Then
                SelData_A.Parse(Request("cercadataa"))
            End If
            Cella.Controls.Add(SelData_A)
            Row.Cells.Add(Cella)

            ' totale ore
            Cella = New WebControls.TableCell() With {.Text = ""}
            ' Empty cells keep the filter row aligned with the total-hours and cost columns.
            Row.Cells.Add(Cella)

            If VISUALIZZA_COSTI Then
                ' costo totale
                Cella = New WebControls.TableCell() With {.Text = ""}
                Row.Cells.Add(Cella)
            End If

            'Button
            Cella = New WebControls.TableCell
            ' The ID gives client ID <ClientID>_ButtonCerca, which the keyboard manager binds to
            ' Enter.
            Dim ButtonCerca As HtmlControls.HtmlInputButton
            ButtonCerca = New HtmlControls.HtmlInputButton
            ButtonCerca.ID = "ButtonCerca"
            ButtonCerca.Attributes.Add("class", "ButtonSearch")
            ButtonCerca.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Request("container1") & "','POST');")
            Cella.Controls.Add(ButtonCerca)
            Row.Cells.Add(Cella)

            Table.Rows.Add(Row)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the arrow button for one sortable column. GeneraUrl runs with Ordinamento False, so
    ''' the button appends its own orddettaglio and ordverso. On the active column, ascending shows
    ''' an up arrow and switches to descending, and descending shows a down arrow and switches to
    ''' ascending; other columns start descending. Example: sorted by SEDE crescente, clicking SEDE
    ''' asks for SEDE decrescente, and clicking REPARTO asks for REPARTO decrescente.
    ''' </summary>
    Private Function StampaTabella_HeaderRow_ButtonOrdinamento(ByVal Colonna As String) As HtmlControls.HtmlInputButton
        Try
            Dim ButtonOrdinamento As New HtmlControls.HtmlInputButton

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=" & Request("azione")
            Call GeneraUrl(Url, True, True, True, False)

            If Colonna = Ord_Dettaglio Then
                If Ord_Verso.ToLower() = "crescente" Then
                    Url &= "&orddettaglio=" & Colonna
                    Url &= "&ordverso=decrescente"
                    ButtonOrdinamento.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Request("container1") & "','POST');")
                    ButtonOrdinamento.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower() = "decrescente" Then
                    Url &= "&orddettaglio=" & Colonna
                    Url &= "&ordverso=crescente"
                    ButtonOrdinamento.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Request("container1") & "','POST');")
                    ButtonOrdinamento.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else
                Url &= "&orddettaglio=" & Colonna
                Url &= "&ordverso=decrescente"
                ButtonOrdinamento.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Request("container1") & "','POST');")
                ButtonOrdinamento.Attributes.Add("class", "ButtonNotActiveDownArrow")
            End If

            Return ButtonOrdinamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds and runs the grid query, filling HashTotaleReparti along the way. Request filters are
    ''' appended one by one to the base query. A missing department filter, or a missing date
    ''' outside the anomalie tab, produces a single error row instead of a query. Description
    ''' lookups go through per-call caches, so each distinct code reaches the database once. Returns
    ''' Nothing after logging if anything throws.
    ''' </summary>
    Private Function StampaTabella_Dati(ByRef DBData As OdbcConnection, ByRef HashTotaleReparti As Generic.SortedDictionary(Of String, TotaleReparto)) As WebControls.Table
        Try
            Dim Table As New WebControls.Table
            Table.ID = "TableGestioneMontaggio"
            Table.CssClass = "CoolGridSmall"
            Table.Width = WebControls.Unit.Percentage(100)
            Table.CellSpacing = 0
            Table.CellPadding = 0

            Dim Errore As String = ""

            Dim Query As String = "SELECT * FROM dt_ordprz_ril WHERE STATO=''"
            ' Scopes rows to departments whose TIPO is one of the types in view. An empty filter
            ' means no department type is enabled or valid.
            If FILTRO_REPARTI.Trim() <> "" Then
                Query &= " AND REPARTO IN (SELECT CODICE FROM an_prz_reparti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA") & " AND TIPO IN ('" & (FILTRO_REPARTI.Replace(",", "','")) & "'))"
            Else
                Errore = "er_centrodilavorolavorazione"
            End If
            ' Rows for the product code set in the PRODOTTOSOLLEVAMENTO company parameter are
            ' always excluded.
            If Login.ParametriAziendali.ContainsKey("PRODOTTOSOLLEVAMENTO") AndAlso (Login.ParametriAziendali("PRODOTTOSOLLEVAMENTO") & "").Trim() <> "" Then
                Query &= " AND CODICEPRODOTTO<>'" & Login.ParametriAziendali("PRODOTTOSOLLEVAMENTO") & "'"
            End If

            If (Request("cercacodicecommessa") & "").Trim() <> "" Then
                Query &= " AND CODICECOMMESSA='" & Utility.ValidateString(Request("cercacodicecommessa") & "") & "'"
            End If
            Dim CercaComponente As String = (Request("cercacomponente") & "").Trim()
            If CercaComponente <> "" Then
                ' Positional ODBC marker whose value is bound just before Fill. ODBC matches
                ' markers by position, not by name, so a ? placed before this one would need its
                ' parameter added first.
                Query &= " AND CHIAVECOMPONENTE=?"
            End If
            If (Request("cercacodice") & "") <> "" Then
                ' Substring match on the product code of the parent production order in dt_ordprz,
                ' linked through CHIAVEORDINE.
                Query &= " AND CHIAVEORDINE IN (SELECT CHIAVE FROM dt_ordprz WHERE CODICEPRODOTTO LIKE '%" & Utility.ValidateString(Request("cercacodice") & "") & "%' )"
            End If
            If (Request("cercasede") & "").Trim() <> "" Then
                Query &= " AND SEDE='" & Utility.ValidateString(Request("cercasede") & "") & "'"
            End If
            If (Request("cercareparto") & "").Trim() <> "" Then
                Query &= " AND REPARTO='" & Utility.ValidateString(Request("cercareparto") & "") & "'"
            End If
            If (Request("cercacentrodilavoro") & "").Trim() <> "" Then
                Query &= " AND CENTRODILAVORO='" & Utility.ValidateString(Request("cercacentrodilavoro") & "") & "'"
            End If
            ' Dates are compared as yyyyMMdd integers, so the range is inclusive by day: a row
            ' starting at 17:30 on the from-day passes. The from-date filters DATAORAINIZIO and
            ' the to-date filters DATAORAFINE, so a row must both start and end inside the range.
            ' The situazione tab requires both dates; the anomalie tab accepts either date or
            ' none.
            If Utility.IsDate(Request("cercadatada")) Then
                Query &= " AND " & Utility.SQL_ConvertDateToInt("DATAORAINIZIO") & ">=" & DateTime.ParseExact(Request("cercadatada"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyyMMdd")
            Else
                If (Request("tab") & "") <> "anomalie" Then
                    Errore = "at_vuotodata"
                End If
            End If
            If Utility.IsDate(Request("cercadataa")) Then
                Query &= " AND " & Utility.SQL_ConvertDateToInt("DATAORAFINE") & "<=" & DateTime.ParseExact(Request("cercadataa"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyyMMdd")
            Else
                If (Request("tab") & "") <> "anomalie" Then
                    Errore = "at_vuotodata"
                End If
            End If

            ' Anomalie tab: only rows with no end time, or with a start later than the end.
            If (Request("tab") & "") = "anomalie" Then
                Query &= " AND (DATAORAFINE IS NULL OR DATAORAINIZIO>DATAORAFINE)"
            End If

            ' Each selected employee is expanded into a list of codes, and each code is matched
            ' whole inside the comma-separated CODICEDIPENDENTE column. The clause starts with
            ' "1=0 OR " so that every term can end in " OR ", and the last four characters are cut
            ' off afterwards. Codes A and B give (1=0 OR ... LIKE '%,A,%' OR ... LIKE '%,B,%' ).
            ' If every entry is blank, only (1=0 ) remains and no rows match.
            If (Request("cercadipendente") & "") <> "" Then
                Query &= " AND (1=0 OR "
                For Each di As String In (Request("cercadipendente") & "").Trim().Split(",")
                    If (di & "").Trim() = "" Then
                        Continue For
                    End If
                    Dim ListaDip As List(Of String) = FunzioniHR.RecuperaListaCambiRuoloDipendente(DBData, di)
                    If ListaDip Is Nothing Then
                        ' A Nothing result aborts the whole grid: the exception is caught below
                        ' and the method returns Nothing.
                        Throw New Exception("er_RecuperaListaCambiRuoloDipendente_" & di)
                    Else
                        For Each Dip As String In ListaDip
                            Query &= String.Format(" CONCAT(',', CODICEDIPENDENTE, ',') LIKE '%,{0},%' OR ", Utility.ValidateSQL(Dip))
                        Next
                    End If
                Next
                Query = Query.Substring(0, Query.Length - 4)
                Query &= " )"
            End If

            ' After a complete InizializzaValori, Ord_Dettaglio is never blank. The fallback
            ' branch is reached only if initialization failed before setting it.
            If Ord_Dettaglio <> "" Then
                Query &= " ORDER BY " & Ord_Dettaglio
                If Ord_Verso.ToLower() = "decrescente" Then
                    Query &= " DESC "
                End If
                ' When sorting by order code, the components of each order are grouped by
                ' CHIAVECOMPONENTE in ascending order.
                If Ord_Dettaglio = "CODICECOMMESSA" Then
                    Query &= " ,CHIAVECOMPONENTE"
                End If
                Query &= ", CHIAVE" 'Necessaria per l'ordinamento univoco
            Else
                Query &= " ORDER BY DATAORAINIZIO, CHIAVE"
            End If

            Dim Row As WebControls.TableRow = Nothing
            Dim Cella As WebControls.TableCell = Nothing
            ' Per-call caches for employee names, work-centre, department and site descriptions,
            ' and component codes by key. Each distinct code is looked up once, even when many
            ' rows share it.
            Dim Risultati As New Generic.Dictionary(Of String, String)
            Dim Centro As New Generic.Dictionary(Of String, String)
            Dim Reparti As New Generic.Dictionary(Of String, String)
            Dim Sedi As New Generic.Dictionary(Of String, String)
            Dim ListaCodiciCommessa As New Generic.Dictionary(Of Integer, String)

            If Errore.Trim() = "" Then

                Dim Dati As New OdbcDataAdapter(Query, DBData)
                If CercaComponente <> "" Then
                    Dati.SelectCommand.Parameters.AddWithValue("@CHIAVECOMPONENTE", CercaComponente)
                End If
                Dim DataTable As New DataTable
                Dati.Fill(DataTable)
                ' The enumerator is also passed to StampaTabella_Dati_CascadeMenu, which reads the
                ' current row's CHIAVE from it.
                Dim DatiIterator As Generic.IEnumerator(Of DataRow) = DataTable.Rows.GetEnumerator()

                Dim Reparto As TotaleReparto
                While DatiIterator.MoveNext()

                    Reparto = Nothing
                    ' TotaleReparto is a structure, so Reparto is a copy. The changes made below
                    ' reach the dictionary only through the write-back at the end of the loop
                    ' body. A department seen for the first time starts from zero totals.
                    If Not HashTotaleReparti.TryGetValue(DatiIterator.Current("REPARTO"), Reparto) Then
                        Reparto = New TotaleReparto()
                        HashTotaleReparti.Add(DatiIterator.Current("REPARTO"), Reparto)
                    End If

                    Row = New WebControls.TableRow
                    ' check dell'anomalia di data fine mancante o minore della data inizio
                    If (Request("tab") & "") <> "anomalie" AndAlso
                        (DatiIterator.Current("DATAORAINIZIO") Is DBNull.Value OrElse
                         DatiIterator.Current("DATAORAFINE") Is DBNull.Value OrElse
                         DatiIterator.Current("DATAORAFINE").Subtract(DatiIterator.Current("DATAORAINIZIO")).TotalHours < 0) Then
                        Row.CssClass = "RedRow"
                    End If

                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(36)
                    If VISUALIZZA_COSTI Then
                        Cella.Width = WebControls.Unit.Percentage(28)
                    End If
                    ' A positive CHIAVECOMPONENTE shows the full component code from
                    ' FunzioniCommessa, cached per key, and a result with a negative Chiave shows
                    ' an empty cell. Otherwise the plain order code is shown.
                    If DatiIterator.Current("CHIAVECOMPONENTE") > 0 Then
                        If Not ListaCodiciCommessa.ContainsKey(DatiIterator.Current("CHIAVECOMPONENTE")) Then
                            Dim Ris As PWKernel.FunzioniCommessa.DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBData, DatiIterator.Current("CHIAVECOMPONENTE"))
                            Dim CodiceComm As String = ""
                            If Not Ris.Chiave < 0 Then
                                CodiceComm = Ris.CodiceCompleto
                            End If
                            ListaCodiciCommessa.Add(DatiIterator.Current("CHIAVECOMPONENTE"), CodiceComm)
                        End If
                        Cella.Text = ListaCodiciCommessa(DatiIterator.Current("CHIAVECOMPONENTE"))
                    Else
                        Cella.Text = DatiIterator.Current("CODICECOMMESSA")
                    End If
                    Row.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(8)
                    Cella.CssClass = "textTruncate"
                    ' Site and department descriptions are cached under the trimmed code. The
                    ' tooltip repeats the text because the cell truncates it.
                    If (DatiIterator.Current("SEDE") & "").ToString().Trim() <> "" Then
                        If Not Sedi.ContainsKey((DatiIterator.Current("SEDE") & "").ToString().Trim()) Then
                            Sedi.Add((DatiIterator.Current("SEDE") & "").ToString().Trim(), Utility.GetCodeValue(DBData, "an_prz_sedi", DatiIterator.Current("SEDE"), "CODICE", "DESCRIZIONE") & "")
                        End If
                        Cella.Text = Sedi((DatiIterator.Current("SEDE") & "").ToString().Trim())
                        Cella.ToolTip = Cella.Text
                    End If
                    Row.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(10)
                    Cella.CssClass = "textTruncate"
                    If (DatiIterator.Current("REPARTO") & "").ToString().Trim() <> "" Then
                        If Not Reparti.ContainsKey((DatiIterator.Current("REPARTO") & "").ToString().Trim()) Then
                            Reparti.Add((DatiIterator.Current("REPARTO") & "").ToString().Trim(), Utility.GetCodeValue(DBData, "an_prz_reparti", DatiIterator.Current("REPARTO"), "CODICE", "DESCRIZIONE") & "")
                        End If
                        ' The department description is stored in the running total so the footer
                        ' can label it. A row with a blank department leaves the description
                        ' unset.
                        Reparto.DescrizioneReparto = Reparti((DatiIterator.Current("REPARTO") & "").ToString().Trim())
                        Cella.Text = Reparto.DescrizioneReparto
                        Cella.ToolTip = Cella.Text
                    End If
                    Row.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(10)
                    Cella.CssClass = "textTruncate"
                    If (DatiIterator.Current("CENTRODILAVORO") & "").ToString().Trim() <> "" Then
                        If Not Centro.ContainsKey((DatiIterator.Current("CENTRODILAVORO") & "").ToString().Trim()) Then
                            Centro.Add((DatiIterator.Current("CENTRODILAVORO") & "").ToString(), Utility.GetCodeValue(DBData, "an_prz_impianti", DatiIterator.Current("CENTRODILAVORO"), "CODICE", "DESCRIZIONE") & "")
                        End If
                        ' Shown as "code - description".
                        Cella.Text = DatiIterator.Current("CENTRODILAVORO") & " - " & Centro((DatiIterator.Current("CENTRODILAVORO") & "").ToString())
                        Cella.ToolTip = Cella.Text
                    End If
                    Row.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(10)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Left
                    Cella.CssClass = "textTruncate"
                    ' CODICEDIPENDENTE holds comma-separated codes, and each non-blank one is
                    ' resolved to "NOME COGNOME" once per call. The text collects "name, " pieces,
                    ' and Trim().Trim(",") then removes the trailing comma, so "A,B" becomes "Name
                    ' A, Name B". The tooltip lists one name per line.
                    If DatiIterator.Current("CODICEDIPENDENTE") <> "" Then
                        For Each Dip As String In (DatiIterator.Current("CODICEDIPENDENTE") & "").Trim().Split(",")
                            If (Dip & "").Trim() = "" Then
                                Continue For
                            End If
                            If Not Risultati.ContainsKey(Dip.Trim()) Then
                                Risultati.Add(Dip.Trim(), (Utility.GetCodeValue(DBData, "an_hr_dipendenti", Dip, "CODICE", "CONCAT(NOME, ' ', COGNOME)") & ""))
                            End If
                            Dim ValoreDipendente As String = Risultati(Dip.Trim())
                            Cella.Text &= ValoreDipendente & ", "
                            Cella.ToolTip &= ValoreDipendente & Environment.NewLine
                        Next
                        Cella.Text = Cella.Text.Trim().Trim(",")
                    End If
                    Row.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(8)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Left
                    If DatiIterator.Current("DATAORAINIZIO") IsNot DBNull.Value Then
                        ' Day and 24-hour time, or an empty cell when the value is NULL.
                        Cella.Text = CDate(DatiIterator.Current("DATAORAINIZIO")).ToString("dd/MM/yyyy HH:mm")
                    End If
                    Row.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(8)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Left
                    If DatiIterator.Current("DATAORAFINE") IsNot DBNull.Value Then
                        Cella.Text = CDate(DatiIterator.Current("DATAORAFINE")).ToString("dd/MM/yyyy HH:mm")
                    End If
                    Row.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(8)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
                    ' Hours are shown with NumeroDecimali digits and added to the department total
                    ' after an implicit conversion to Decimal.
                    Cella.Text = Double.Parse(DatiIterator.Current("TOTALEORE")).ToString("N" & NumeroDecimali)
                    Reparto.TotaleOre += DatiIterator.Current("TOTALEORE")
                    Row.Cells.Add(Cella)

                    If VISUALIZZA_COSTI Then
                        Cella = New WebControls.TableCell
                        Cella.Width = WebControls.Unit.Percentage(8)
                        Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
                        ' Cost follows the same rules as hours and is summed into TotaleCosto.
                        Cella.Text = Double.Parse(DatiIterator.Current("VALORETOTALE")).ToString("N" & NumeroDecimali)
                        Reparto.TotaleCosto += DatiIterator.Current("VALORETOTALE")
                        Row.Cells.Add(Cella)
                    End If

                    ' The action-menu cell is always the last cell, matching the 2% header column.
                    Call StampaTabella_Dati_CascadeMenu(Row, DatiIterator)

                    Table.Rows.Add(Row)

                    ' Writes the updated copy back into the dictionary.
                    HashTotaleReparti(DatiIterator.Current("REPARTO")) = Reparto

                End While

            Else
                ' Error path: one row with one cell holding the translated key
                ' (er_centrodilavorolavorazione or at_vuotodata). HashTotaleReparti stays empty in
                ' this case.
                Row = New WebControls.TableRow

                Cella = New WebControls.TableCell
                Cella.Text = Language.Translate(Errore)
                Row.Cells.Add(Cella)
                Table.Rows.Add(Row)
            End If

            Return Table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Running totals per department. As a value type it is copied on every read, which is why
    ''' StampaTabella_Dati writes it back after each row.
    ''' </summary>
    Private Structure TotaleReparto
        Public DescrizioneReparto As String

        Public TotaleOre As Decimal
        Public TotaleCosto As Decimal
    End Structure

    ''' <summary>
    ''' Adds the last cell of a data row: a button that opens a cascade menu with edit and delete
    ''' for that recording. Both URLs go to page 13 with the row's CHIAVE as chiaverilevazione,
    ''' render into container2 and carry the current view state. The button and menu IDs are built
    ''' from CHIAVE.
    ''' </summary>
    Private Sub StampaTabella_Dati_CascadeMenu(ByRef Row As WebControls.TableRow, ByVal RigheDati As Generic.IEnumerator(Of DataRow))
        Try
            Dim Cella As New WebControls.TableCell
            Cella.Width = WebControls.Unit.Percentage(2)
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Right

            Dim ButtonMenu As New HtmlControls.HtmlInputButton
            ButtonMenu.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
            ButtonMenu.Attributes.Add("class", "ButtonDownload")

            Dim Menu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, Language.Translate("azioni"), 0)
            'Aggiunta chiavi al menu
            ' modifica lavorazione
            Dim UrlNuovo As String = "app=" & Request("app")
            UrlNuovo &= "&page=13"
            UrlNuovo &= "&azione=modificalavorazione"
            UrlNuovo &= "&chiaverilevazione='+encodeURIComponent('" & Utility.ValidateString(RigheDati.Current("CHIAVE"), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "')+'"
            Call GeneraUrl(UrlNuovo, True, True, True, True)
            Menu.AddButton("AjaxExecute('" & UrlNuovo & "','" & Request("container2") & "','POST');", "ButtonModify", Language.Translate("modifica"))

            ' elimina lavorazione
            UrlNuovo = "app=" & Request("app")
            UrlNuovo &= "&page=13"
            UrlNuovo &= "&azione=eliminalavorazione"
            UrlNuovo &= "&chiaverilevazione='+encodeURIComponent('" & Utility.ValidateString(RigheDati.Current("CHIAVE"), TelnoVan.TelnoVan.MatchType.Alfanumerico) & "')+'"
            Call GeneraUrl(UrlNuovo, True, True, True, True)
            Menu.AddButton("AjaxExecute('" & UrlNuovo & "','" & Request("container2") & "','POST');", "ButtonDelete", Language.Translate("elimina"))

            Cella.Controls.Add(ButtonMenu)
            ' The menu is added to the user control itself, not to the cell, and is then attached
            ' to the button for a left click, opening to the right.
            Me.Controls.Add(Menu)
            Menu.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra)
            Row.Cells.Add(Cella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole page with default.aspx for the same app at page 1, passing forzato=true.
    ''' </summary>
    Private Sub TornaADesktop()
        Try
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Script.InnerHtml = "window.location.href = 'default.aspx?app=" & Request("app") & "&page=1&forzato=true'"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Footer with one row per department in HashTotaleReparti, in key order; the first row also
    ''' carries the "totale" label cell, whose RowSpan covers all department rows. Widths line up
    ''' with the header: 44 = 16+20+8, or 36 = 10+18+8 with costs. 46 = 10+10+10+8+8 spans
    ''' department through end date, followed by hours 8, the optional cost 8 and 2.
    ''' </summary>
    Private Function StampaTabella_Dati_FooterRow(ByVal HashTotaleReparti As Generic.SortedDictionary(Of String, TotaleReparto)) As WebControls.Table
        Try
            Dim Table As New WebControls.Table
            Table.CssClass = "CoolGridNoHover"
            Table.Width = WebControls.Unit.Percentage(100)
            Table.CellSpacing = 0
            Table.CellPadding = 0
            Dim Row As New WebControls.TableRow
            Row.CssClass = "WhiteRow"
            Dim Cella As New WebControls.TableCell
            ' When the dictionary is empty the loop never runs, so even the label row is not added
            ' and the footer is an empty table.
            Cella.RowSpan = HashTotaleReparti.Count()
            Cella.Width = WebControls.Unit.Percentage(44)
            If VISUALIZZA_COSTI Then
                Cella.Width = WebControls.Unit.Percentage(36)
            End If
            Cella.CssClass = "BlueCell"
            Cella.Text = Language.Translate("totale")
            Row.Cells.Add(Cella)
            For Each Reparto As KeyValuePair(Of String, TotaleReparto) In HashTotaleReparti
                ' Only the first department reuses the row that holds the label. Later iterations
                ' start a new row because Row is reset to Nothing at the end of each pass.
                If Row Is Nothing Then
                    Row = New WebControls.TableRow
                    Row.CssClass = "WhiteRow"
                End If

                Cella = New WebControls.TableCell
                Cella.Width = WebControls.Unit.Percentage(46)
                Cella.HorizontalAlign = WebControls.HorizontalAlign.Left
                Cella.Text = Reparto.Value.DescrizioneReparto
                Row.Cells.Add(Cella)

                Cella = New WebControls.TableCell
                Cella.Width = WebControls.Unit.Percentage(8)
                Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
                ' The Decimal total is formatted with NumeroDecimali digits, like the data cells.
                Cella.Text = Double.Parse(Reparto.Value.TotaleOre).ToString("N" & NumeroDecimali)
                Row.Cells.Add(Cella)
                Table.Rows.Add(Row)

                If VISUALIZZA_COSTI Then
                    Cella = New WebControls.TableCell
                    Cella.Width = WebControls.Unit.Percentage(8)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
                    Cella.Text = Double.Parse(Reparto.Value.TotaleCosto).ToString("N" & NumeroDecimali)
                    Row.Cells.Add(Cella)
                End If

                Cella = New WebControls.TableCell
                Cella.Width = WebControls.Unit.Percentage(2)
                Row.Cells.Add(Cella)

                Table.Rows.Add(Row)

                Row = Nothing

            Next

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends the shared query-string state to Url in place. Container IDs are always copied, and
    ''' the flags add the tab, the search fields, the two dates and the sort order. The text boxes
    ''' and the department drop-down are read by JavaScript fragments when the link runs, so the
    ''' result only works inside a single-quoted JavaScript literal. Picker and date values come
    ''' from those controls' GetRequest helpers.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Tab As Boolean, ByVal Cerca As Boolean, ByVal UsaData As Boolean, ByVal Ordinamento As Boolean)
        Try
            Url &= "&container1=" & Request("container1")
            Url &= "&container2=" & Request("container2")
            Url &= "&container3=" & Request("container3")

            If Tab Then
                Url &= "&tab=" & Request("tab")
            End If

            If Cerca Then
                Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaCercaCodiceCommessa", "cercacodicecommessa")
                Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaCercaSede", "cercasede")
                Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaCercaReparto", "cercareparto")
                Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaCercaCentroDiLavoro", "cercacentrodilavoro")
                Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaCercaDipendente", "cercadipendente")

                ' '+encodeURIComponent($(id).value)+' closes the JavaScript string, inserts the
                ' encoded current value and reopens the string. Typing "A B" in the barcode box
                ' therefore sends cercacomponente=A%20B.
                Url &= "&cercacomponente='+encodeURIComponent($('" & Me.ClientID & "_TextComponente').value)+'"
                Url &= "&cercacodice='+encodeURIComponent($('" & Me.ClientID & "_TextCodice').value)+'"
                ' Reads the drop-down in the toolbar caption, so every reload built here carries
                ' the department types currently selected there into FILTRO_REPARTI.
                Url &= "&tipireparto='+encodeURIComponent($('" & Me.ClientID & "_DropReparto').value)+'"
            End If

            If UsaData Then
                Url &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelCercaDataDa", "cercadatada")
                Url &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelCercaDataA", "cercadataa")
            End If

            If Ordinamento Then
                ' Copied as InizializzaValori left them, so a rejected sort column becomes
                ' DATAORAINIZIO in every generated link.
                Url &= "&orddettaglio=" & Ord_Dettaglio
                Url &= "&ordverso=" & Ord_Verso
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
