' Renders a filtered, sortable list of open production work records read from dt_ordprz_ril, with
' hour totals and, when enabled, cost totals. A plain request only emits three empty DIVs and a
' script that calls AjaxExecute back to this control with azione=caricatabella, today as both
' dates and a default tab. That second request runs StampaTabella, which opens one ODBC connection
' and builds, in page order, the toolbar, the heading, the tabs and a ScrollTable whose header,
' body and footer come from the StampaTabella_* helpers. InizializzaValori must run before any
' builder, because it fills the dictionaries, decimal count, work-centre list and sort state they
' all read. Most client-side URLs are extended by GeneraUrl, so the browser reads the current
' filter fields when a button is clicked.
Imports TelnoVan
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' User control whose output depends on the azione request value. Each AJAX round trip rebuilds the
''' whole control from request values; nothing is kept in view state or fields between requests.
''' </summary>
Public Class GestioneLavorazioni
    Inherits System.Web.UI.UserControl

    'Classi Custom
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the session login and used here for dictionaries, parameters, date checks,
    ''' code lookups and error logging.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translated phrases keyed by lowercase names. Every label in this control falls back to the
    ''' key itself when the phrase is missing, so a missing translation shows the raw key instead of
    ''' failing.
    ''' </summary>
    Private Language As Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Per-application functions for the app in the request. Feature switches such as
    ''' GESTISCILAVORAZIONI and VISUALIZZACOSTI are on only when they are present and true both here
    ''' and in ListaParametri.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Per-application parameters for the app in the request, also the source of NUMERODECIMALI and
    ''' CENTRODILAVOROLAVORAZIONE.
    ''' </summary>
    Private ListaParametri As Generic.Dictionary(Of String, String)
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Dim FormatoDecimali As System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' Number of decimals passed to the "N" format for hours and costs, so a value of 2 gives the
    ''' format string "N2".
    ''' </summary>
    Private NumeroDecimali As Integer
    Private FunzioniCommessa As PWKernel.FunzioniCommessa
    ''' <summary>
    ''' Current sort column and direction from the request. An empty direction is treated as
    ''' ascending by the header buttons and adds no DESC to the query.
    ''' </summary>
    Private Ordinamento As String, VersoOrdinamento As String

    ''' <summary>
    ''' Comma-separated work-centre codes from CENTRODILAVOROLAVORAZIONE. They restrict both the
    ''' list and the work-centre popup, and an empty value makes the list show a message row instead
    ''' of data.
    ''' </summary>
    Private ImpiantiLavorazione As String

    ''' <summary>
    ''' A fixed ID keeps Me.ClientID the same on every request. The container IDs and the field IDs
    ''' written into client scripts are built from it, so the AJAX requests can find the elements
    ''' rendered earlier.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.ID = "GestioneLavorazioni"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The login object is read from the session before the Try block, and every later step
        ' uses it for the connection string, language, icon and logging.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            'Carico il Dictionary con le frasi
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")

            ' Fills all per-request state. It must come before the action switch, since the
            ' builders assume the dictionaries and the sort fields are set.
            InizializzaValori()

            'Switch sulle Azioni possibili
            Select Case String.Concat(Request("azione")).Trim.ToLower
                Case "caricatabella"
                    ' AJAX request sent by the script from GeneraContainer, by the tabs, by the
                    ' sort buttons or by the search button.
                    StampaTabella()
                Case "tornaadesktop"
                    ' Sent by the toolbar's back button and answered only with a redirect script.
                    TornaADesktop()

                Case Else ' Stampo il container in cui caricherò gli elementi
                    ' First load, with no action or an unknown one: only the empty containers and
                    ' the loader script are rendered.
                    GeneraContainer()

            End Select
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the response holds whatever controls were
            ' added before the failure.
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub

#Region "Inizializza Variabili"
    ''' <summary>
    ''' Reads configuration and request state into fields. Each step runs in order inside one Try,
    ''' so an exception, for example from Integer.Parse on a non-numeric NUMERODECIMALI, is logged
    ''' and leaves every later field unset.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            ' inizializzo l'oggetto delle varibili locali
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True)
            ' Both dictionaries are loaded for the app named in the request, and the feature
            ' checks in the builders index them directly.
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FormatoDecimali = New System.Globalization.NumberFormatInfo()
            FormatoDecimali.CurrencyDecimalSeparator = ","


            ' leggo il numero di decimali per le valute
            NumeroDecimali = 2
            ' Decimals start at 2. A non-blank parameter overrides the default, and a non-blank
            ' function value is checked second, so it wins: a parameter of 3 and a function value
            ' of 1 give 1.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso String.Concat(ListaParametri("NUMERODECIMALI")).Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If

            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso String.Concat(ListaFunzioni("NUMERODECIMALI")).Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If

            FunzioniCommessa = New PWKernel.FunzioniCommessa(Login)

            ImpiantiLavorazione = ""
            ' Only a non-blank CENTRODILAVOROLAVORAZIONE is kept, so whitespace alone counts as no
            ' work centres configured.
            If ListaParametri.ContainsKey("CENTRODILAVOROLAVORAZIONE") AndAlso String.Concat(ListaParametri("CENTRODILAVOROLAVORAZIONE")).Trim <> "" Then
                ImpiantiLavorazione = ListaParametri("CENTRODILAVOROLAVORAZIONE")
            End If

            'preleva dai parametri il campo su cui ordinare
            Ordinamento = String.Concat(Request("ordinamento"))
            ' A missing direction stays an empty string here.
            VersoOrdinamento = String.Concat(Request("versoordinamento"))
            ' With no sort column the list defaults to start date, newest first. A direction sent
            ' without a column is discarded in that case.
            If Ordinamento = "" Then
                Ordinamento = "datainizio"
                VersoOrdinamento = "decrescente"
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Generazione Container"
    ''' <summary>
    ''' Emits three empty DIVs and a script that loads the real content into the first one.
    ''' Container2 and Container3 are passed along so later action pages and popups have targets of
    ''' their own.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            Dim newContainer As HtmlControls.HtmlGenericControl

            ' Each child gets the client ID ClientID_ContainerN. The same names are sent as the
            ' container1..3 request values, so later requests can address these DIVs.
            newContainer = New HtmlControls.HtmlGenericControl("DIV")
            newContainer.ID = "Container1"
            Me.Controls.Add(newContainer)

            newContainer = New HtmlControls.HtmlGenericControl("DIV")
            newContainer.ID = "Container2"
            Me.Controls.Add(newContainer)

            newContainer = New HtmlControls.HtmlGenericControl("DIV")
            newContainer.ID = "Container3"
            Me.Controls.Add(newContainer)

            Dim CaricaTabella As String

            ' ParametroScript escapes request values for a single-quoted JavaScript string,
            ' because the whole query string ends up inside AjaxExecute('...').
            CaricaTabella = "app=" & ParametroScript("app")
            CaricaTabella &= "&page=" & ParametroScript("page")
            CaricaTabella &= "&azione=caricatabella"
            CaricaTabella &= "&container1=" & Me.ClientID & "_Container1"
            CaricaTabella &= "&container2=" & Me.ClientID & "_Container2"
            CaricaTabella &= "&container3=" & Me.ClientID & "_Container3"
            ' Both date bounds are set to today's date in yyyyMMdd form, so the first list shows
            ' only today's records.
            CaricaTabella &= "&cercadatada=" & Date.Now.ToString("yyyyMMdd")
            CaricaTabella &= "&cercadataa=" & Date.Now.ToString("yyyyMMdd")
            ' Keeps a tab passed in the request and otherwise starts on the situazione tab.
            If String.Concat(Request("tab")).Trim <> "" Then
                CaricaTabella &= "&tab=" & ParametroScript("tab")
            Else
                CaricaTabella &= "&tab=situazione"
            End If

            Dim newScript As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The script runs when the DIVs reach the browser and posts the query to the same
            ' page, with Container1 as the target of the response.
            newScript.InnerHtml = "AjaxExecute('" & CaricaTabella & "','" & Me.ClientID & "_Container1','POST');"
            Me.Controls.Add(newScript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Stampa Tabella"

    ''' <summary>
    ''' Builds the full list view on one open connection. Controls are added in display order. The
    ''' two totals are passed by reference to StampaTabella_Dati and only then to the footer
    ''' builder, so the body must be built before the footer.
    ''' </summary>
    Private Sub StampaTabella()
        ' A single connection is shared by the intestazione and data builders. The Finally block
        ' closes it if an exception skips the normal Close.
        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'ToolBar
            StampaTabella_ToolBar()

            StampaTabella_Intestazione(DBData)

            StampaTabella_Tabs()

            'creo uno scrolltable
            Dim TheTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScroolMontaggio", 95, False, 0, True, True)

            Me.Controls.Add(TheTable)

            Dim TotaleOre As Double = 0
            Dim TotaleCosti As Double = 0
            ' Header holds the column titles, sort buttons and the search row. If a builder fails
            ' it returns Nothing, and that Nothing is assigned as it is.
            TheTable.Header = StampaTabella_HerderRow()
            ' Fills the rows and accumulates TotaleOre and TotaleCosti through the ByRef
            ' arguments.
            TheTable.Body = StampaTabella_Dati(DBData, TotaleOre, TotaleCosti)
            ' The footer receives the totals just accumulated, so its sums match the rows shown.
            TheTable.Footer = StampaTabella_Dati_FooterRow(TotaleOre, TotaleCosti)
            'aggiunto che comprende i tasti cerca
            Dim newButtonsList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the search button, whose client ID comes from ButtonCerca in
            ' StampaTabella_HerderRow_Filtri. Renaming that control requires changing this string.
            newButtonsList.EnterKey = Me.ClientID & "_ButtonCerca"

            Dim newKeyBoardManager As New ControlliGrafici.KeyboardManager(Login, newButtonsList, "gestionemontaggio")

            Me.Controls.Add(newKeyBoardManager)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the toolbar: three insert buttons when editing is enabled, and always a
    ''' back-to-desktop button. The toolbar is added to the page only at the end, so an exception
    ''' before that, such as CBool on a non-boolean flag value, leaves the page without a toolbar.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()
        Dim ToolBar As ControlliGrafici.ToolBar, Url As String, Descrizione As String
        Dim CascadeMenu As Collections.ArrayList

        Try

            ToolBar = New ControlliGrafici.ToolBar(Login, "toolgestionemontaggio", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            ToolBar.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard


            ' Inserisci una nuova lavorazione 
            Descrizione = ""
            Url = ""
            ' Insert buttons appear only when GESTISCILAVORAZIONI is present and true in both the
            ' parameters and the functions.
            If ListaParametri.ContainsKey("GESTISCILAVORAZIONI") AndAlso CBool(ListaParametri("GESTISCILAVORAZIONI")) AndAlso ListaFunzioni.ContainsKey("GESTISCILAVORAZIONI") AndAlso CBool(ListaFunzioni("GESTISCILAVORAZIONI")) Then

                ' Inserisci una nuova lavorazione 
                Url = "app=" & ParametroScript("app")
                Url &= "&page=13"
                Url &= "&azione=inseriscilavorazione"
                ' The '+...+' pieces close the single-quoted string, so the browser appends the
                ' current value of the commessa popup's hidden field when the button is clicked,
                ' not when the page is rendered.
                Url &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Url &= "&centrodilavoro='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCentroDiLavoro_Hidden').value)+'"
                ' GeneraUrl adds the containers, tab, all search fields, sort and date range, so
                ' the action page can reload the list with the same filters.
                GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

                If Language.ContainsKey("inseriscilavorazione") Then
                    Descrizione = Language("inseriscilavorazione")
                Else
                    Descrizione = "inseriscilavorazione"
                End If
                ' The insert form goes to container2 and leaves the list in container1 in place.
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST')", "ButtonAdd", Descrizione, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)


                ' Inserisci un blocco di lavori
                Url = "app=" & ParametroScript("app")
                Url &= "&page=13"
                Url &= "&azione=inseriscibloccolavorazione"
                Url &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Url &= "&centrodilavoro='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCentroDiLavoro_Hidden').value)+'"
                GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

                If Language.ContainsKey("inseriscibloccolavorazione") Then
                    Descrizione = Language("inseriscibloccolavorazione")
                Else
                    Descrizione = "inseriscibloccolavorazione"
                End If
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST')", "ButtonAdd", Descrizione, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)


                ' Both options below use the same weekly-insert action and differ only in modalita
                ' (xcommessa or xdipendente).
                CascadeMenu = New ArrayList
                Dim newObject As ControlliGrafici.ToolBar.OpzioniToolItem


                newObject = New ControlliGrafici.ToolBar.OpzioniToolItem
                newObject.Icona = "Progetto"
                Url = "app=" & ParametroScript("app")
                Url &= "&page=13"
                Url &= "&azione=inseriscilavorazionesettimana"
                Url &= "&modalita=xcommessa"
                Url &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Url &= "&centrodilavoro='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCentroDiLavoro_Hidden').value)+'"
                GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

                If Language.ContainsKey("xcommessa") Then
                    newObject.Descrizione = Language("xcommessa")
                Else
                    newObject.Descrizione = "xcommessa"
                End If
                ' Cascade items take the script through JavaScripts instead of AddButton, and each
                ' is a complete AjaxExecute call.
                newObject.JavaScripts = "AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');"
                CascadeMenu.Add(newObject)

                newObject = New ControlliGrafici.ToolBar.OpzioniToolItem
                newObject.Icona = "Elementi"
                Url = "app=" & ParametroScript("app")
                Url &= "&page=13"
                Url &= "&azione=inseriscilavorazionesettimana"
                Url &= "&modalita=xdipendente"
                Url &= "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Url &= "&centrodilavoro='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCentroDiLavoro_Hidden').value)+'"
                GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

                If Language.ContainsKey("xdipendente") Then
                    newObject.Descrizione = Language("xdipendente")
                Else
                    newObject.Descrizione = "xdipendente"
                End If
                newObject.JavaScripts = "AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');"
                CascadeMenu.Add(newObject)

                If Language.ContainsKey("inseriscilavorazionesettimana") Then
                    Descrizione = Language("inseriscilavorazionesettimana")
                Else
                    Descrizione = "inseriscilavorazionesettimana"
                End If
                ' Parent button for the weekly-insert options. It has an empty script and receives
                ' the two-item CascadeMenu.
                ToolBar.AddButton("", "ButtonAdd", Descrizione, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, CascadeMenu)

            End If


            If Language.ContainsKey("tornaadesktop") Then
                Descrizione = Language("tornaadesktop")
            Else
                Descrizione = "tornaadesktop"
            End If

            Url = "app=" & ParametroScript("app")
            Url &= "&page=" & ParametroScript("page")
            Url &= "&azione=tornaadesktop"
            ' Posts tornaadesktop into container1, where TornaADesktop answers with a script that
            ' leaves the page.
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');", "ButtonDesktop", Descrizione, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)


            Me.Controls.Add(ToolBar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds a one-row heading table with the user's icon class from Login and the translated title.
    ''' It reads nothing from the connection it receives.
    ''' </summary>
    Private Sub StampaTabella_Intestazione(ByRef DBData As Odbc.OdbcConnection)
        Dim Cella As TableCell, DivIcona As HtmlControls.HtmlGenericControl
        Dim Riga As TableRow, Tabella As Table
        Try
            'Creo la tabella Container che conterrà tutta la videata
            Tabella = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0


            'colonna con l'icona
            Riga = New TableRow

            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)
            DivIcona = New HtmlControls.HtmlGenericControl("DIV")
            ' The icon is a DIV styled by the IconDiv class plus the class name stored in
            ' Login.Icona.
            DivIcona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(DivIcona)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionegestionelavorazioni") Then
                Cella.Text = Language("intestazionegestionelavorazioni")
            Else
                Cella.Text = "intestazionegestionelavorazioni"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Me.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub

    ''' <summary>
    ''' Adds the two tabs, situazione and anomalie. Both reload the list into container1 with the
    ''' search fields and sort preserved. The tab value and the dates are added per tab, because
    ''' GeneraUrl is called here with Tab and UsaData set to false.
    ''' </summary>
    Private Sub StampaTabella_Tabs()
        Try

            Dim Tabs As New ControlliGrafici.Tabs(Login), Descrizione As String = "", Attivo As Boolean = False, Url As String, UrlAnomalie As String

            Url = "app=" & ParametroScript("app")
            Url &= "&azione=caricatabella"
            Url &= "&page=" & ParametroScript("page")
            GeneraUrl(Url, False, True, False, Ordinamento, VersoOrdinamento)

            ' Tab Situazione
            If Language.ContainsKey("tabsituazione") Then
                Descrizione = Language("tabsituazione")
            Else
                Descrizione = "tabsituazione"
            End If
            ' The active tab is chosen by an exact, case-sensitive match on the tab request value.
            If String.Concat(Request("tab")) = "situazione" Then
                Attivo = True
            Else
                Attivo = False
            End If
            UrlAnomalie = Url
            ' The situazione tab reads both dates from the year, month and day selectors at click
            ' time, padded to 4, 2 and 2 digits, so the result matches the yyyyMMdd form parsed in
            ' StampaTabella_Dati.
            UrlAnomalie &= "&cercadatada='+ PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Giorno').value, 2) +'"
            UrlAnomalie &= "&cercadataa='+ PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Giorno').value, 2) +'"
            Tabs.Add("AjaxExecute('" & UrlAnomalie & "&tab=situazione','" & ParametroScript("container1") & "','POST');", Descrizione, Attivo, "", "", False)

            ' Tab Anomalie
            If Language.ContainsKey("tabanomalie") Then
                Descrizione = Language("tabanomalie")
            Else
                Descrizione = "tabanomalie"
            End If
            If String.Concat(Request("tab")) = "anomalie" Then
                Attivo = True
            Else
                Attivo = False
            End If
            UrlAnomalie = Url
            ' The anomalie tab fixes both dates to the day the page was rendered.
            ' StampaTabella_Dati then adds the open-or-incoherent filter on top of that range.
            UrlAnomalie &= "&cercadatada=" & Date.Now.ToString("yyyyMMdd")
            UrlAnomalie &= "&cercadataa=" & Date.Now.ToString("yyyyMMdd")
            Tabs.Add("AjaxExecute('" & UrlAnomalie & "&tab=anomalie','" & ParametroScript("container1") & "','POST');", Descrizione, Attivo, "", "", False)

            Me.Controls.Add(Tabs)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the header table: column titles, four sort buttons and, through
    ''' StampaTabella_HerderRow_Filtri, a second row of search fields. Column widths add up to 100
    ''' with or without the cost column.
    ''' </summary>
    Private Function StampaTabella_HerderRow() As Table
        Dim Tabella As Table
        Dim Cell As TableHeaderCell, Riga As TableRow, Url As String, ButtonOrdina As HtmlControls.HtmlInputButton, Descrizione As Label

        Try
            ' Tabella contenitore
            Tabella = New Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0

            ' Header della tabella
            Riga = New TableRow
            Riga.CssClass = "HeaderRow"

            Url = "app=" & ParametroScript("app")
            Url &= "&page=" & ParametroScript("page")
            ' Keeps the current action, which is caricatabella on a list request, so a sort click
            ' reloads the list.
            Url &= "&azione=" & ParametroScript("azione")
            ' Each column's sort button starts from the same URL (GeneraUrl appends to it)
            Dim UrlOrdina As String = Url

            ' Commessa 
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(16)
            Descrizione = New Label
            Descrizione.CssClass = "LabelBlueBold"
            If Language.ContainsKey("commessa") Then
                Descrizione.Text = Language("commessa")
            Else
                Descrizione.Text = "commessa"
            End If
            Cell.Controls.Add(Descrizione)

            ButtonOrdina = New HtmlControls.HtmlInputButton
            If Ordinamento = "commessa" Then
                ' A click on the active column flips its direction. With datainizio sorted
                ' decrescente, the button shows a down arrow and sends crescente. A column that is
                ' not active always offers ascending first.
                If VersoOrdinamento.ToLower() = "crescente" OrElse VersoOrdinamento.ToLower() = "" Then
                    ButtonOrdina.Attributes.Add("class", "ButtonActiveUpArrow")
                    GeneraUrl(Url, True, True, True, "commessa", "decrescente")
                    ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
                Else
                    ButtonOrdina.Attributes.Add("class", "ButtonActiveDownArrow")
                    GeneraUrl(Url, True, True, True, "commessa", "crescente")
                    ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
                End If
            Else
                ButtonOrdina.Attributes.Add("class", "ButtonNotActiveUpArrow")
                GeneraUrl(Url, True, True, True, "commessa", "crescente")
                ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
            End If
            Cell.Controls.Add(ButtonOrdina)

            Riga.Cells.Add(Cell)

            ' Componente Commessa
            Cell = New TableHeaderCell
            ' With costs shown the widths are 16+34+12+10+10+8+8+2=100, and without them
            ' 16+42+12+10+10+8+2=100. The component column absorbs the 8 points taken by the cost
            ' column.
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                Cell.Width = Unit.Percentage(34)
            Else
                Cell.Width = Unit.Percentage(42)
            End If

            Descrizione = New Label
            Descrizione.CssClass = "LabelBlueBold"
            If Language.ContainsKey("componente") Then
                Descrizione.Text = Language("componente")
            Else
                Descrizione.Text = "componente"
            End If
            Cell.Controls.Add(Descrizione)

            Riga.Cells.Add(Cell)

            ' Centro di lavoro 
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(12)

            Descrizione = New Label
            Descrizione.CssClass = "LabelBlueBold"
            If Language.ContainsKey("centrodilavoro") Then
                Descrizione.Text = Language("centrodilavoro")
            Else
                Descrizione.Text = "centrodilavoro"
            End If
            Cell.Controls.Add(Descrizione)

            Url = UrlOrdina
            ButtonOrdina = New HtmlControls.HtmlInputButton
            If Ordinamento = "centrodilavoro" Then
                If VersoOrdinamento.ToLower() = "crescente" OrElse VersoOrdinamento.ToLower() = "" Then
                    ButtonOrdina.Attributes.Add("class", "ButtonActiveUpArrow")
                    GeneraUrl(Url, True, True, True, "centrodilavoro", "decrescente")
                    ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
                Else
                    ButtonOrdina.Attributes.Add("class", "ButtonActiveDownArrow")
                    GeneraUrl(Url, True, True, True, "centrodilavoro", "crescente")
                    ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
                End If
            Else
                ButtonOrdina.Attributes.Add("class", "ButtonNotActiveUpArrow")
                GeneraUrl(Url, True, True, True, "centrodilavoro", "crescente")
                ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
            End If
            Cell.Controls.Add(ButtonOrdina)

            Riga.Cells.Add(Cell)

            ' Data Inizio
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(10)

            Descrizione = New Label
            Descrizione.CssClass = "LabelBlueBold"
            If Language.ContainsKey("datainizio") Then
                Descrizione.Text = Language("datainizio")
            Else
                Descrizione.Text = "datainizio"
            End If
            Cell.Controls.Add(Descrizione)

            Url = UrlOrdina
            ButtonOrdina = New HtmlControls.HtmlInputButton
            If Ordinamento = "datainizio" Then
                If VersoOrdinamento.ToLower() = "crescente" OrElse VersoOrdinamento.ToLower() = "" Then
                    ButtonOrdina.Attributes.Add("class", "ButtonActiveUpArrow")
                    GeneraUrl(Url, True, True, True, "datainizio", "decrescente")
                    ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
                Else
                    ButtonOrdina.Attributes.Add("class", "ButtonActiveDownArrow")
                    GeneraUrl(Url, True, True, True, "datainizio", "crescente")
                    ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
                End If
            Else
                ButtonOrdina.Attributes.Add("class", "ButtonNotActiveUpArrow")
                GeneraUrl(Url, True, True, True, "datainizio", "crescente")
                ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
            End If
            Cell.Controls.Add(ButtonOrdina)

            Riga.Cells.Add(Cell)

            ' Data Fine
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(10)

            Descrizione = New Label
            Descrizione.CssClass = "LabelBlueBold"
            If Language.ContainsKey("datafine") Then
                Descrizione.Text = Language("datafine")
            Else
                Descrizione.Text = "datafine"
            End If
            Cell.Controls.Add(Descrizione)

            Url = UrlOrdina
            ButtonOrdina = New HtmlControls.HtmlInputButton
            If Ordinamento = "datafine" Then
                If VersoOrdinamento.ToLower() = "crescente" OrElse VersoOrdinamento.ToLower() = "" Then
                    ButtonOrdina.Attributes.Add("class", "ButtonActiveUpArrow")
                    GeneraUrl(Url, True, True, True, "datafine", "decrescente")
                    ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
                Else
                    ButtonOrdina.Attributes.Add("class", "ButtonActiveDownArrow")
                    GeneraUrl(Url, True, True, True, "datafine", "crescente")
                    ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
                End If
            Else
                ButtonOrdina.Attributes.Add("class", "ButtonNotActiveUpArrow")
                GeneraUrl(Url, True, True, True, "datafine", "crescente")
                ButtonOrdina.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
            End If
            Cell.Controls.Add(ButtonOrdina)

            Riga.Cells.Add(Cell)

            ' Totale Ore 
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(8)

            ' Hours and costs have no sort buttons. Their titles are set as cell text, not as
            ' styled labels.
            If Language.ContainsKey("totaleore") Then
                Cell.Text = Language("totaleore")
            Else
                Cell.Text = "totaleore"
            End If
            Riga.Cells.Add(Cell)

            ' se è abilitata la gestione dei costi allora aggiungo una cella per il costo totale
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                ' Costo Totale 
                Cell = New TableHeaderCell
                Cell.Width = Unit.Percentage(8)

                If Language.ContainsKey("costototale") Then
                    Cell.Text = Language("costototale")
                Else
                    Cell.Text = "costototale"
                End If
                Riga.Cells.Add(Cell)
            End If

            ' Colonna per bottone 
            Cell = New TableHeaderCell
            ' Narrow empty column above the per-row action button added by
            ' StampaTabella_Dati_CascadeMenu.
            Cell.Width = Unit.Percentage(2)
            Cell.Text = "&nbsp;"
            Riga.Cells.Add(Cell)

            Tabella.Rows.Add(Riga)

            ' The search row is appended to the same header table, so it stays fixed above the
            ' scrolling body.
            StampaTabella_HerderRow_Filtri(Tabella)

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Adds the search row: commessa popup, component and product-code text boxes, work-centre
    ''' popup, the two date selectors and the search button. Each field is prefilled from the
    ''' matching request value so the filters survive each reload.
    ''' </summary>
    Private Sub StampaTabella_HerderRow_Filtri(ByRef Table As Table)

        Try
            Dim Row As TableRow, Cell As TableCell, Descrizione As Label, PopUpRicerca As PopUpRicerca.PopupRicerca, SelezionaData As SelezionaData.SelezionaData, Url As String
            Dim RicercaCodice As TextBox, RicercaComponente As TextBox, ButtonCerca As HtmlControls.HtmlInputButton

            ' Oggetto riga di ricerca
            Row = New TableRow
            Row.CssClass = "TrSearch"

            ' url di ritorno
            Url = "app=" & ParametroScript("app")
            Url &= "&page=" & ParametroScript("page")
            Url &= "&azione=" & ParametroScript("azione")
            ' The search button's URL reads every field and both dates in the browser, and it
            ' keeps the current tab and sort.
            GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

            ' Ricerca per Commessa 
            Cell = New TableCell
            ' Popup over the dt_commes table. Its client ID ends in RicercaCercaCodiceCommessa,
            ' and GeneraUrl and the toolbar read that popup's _Hidden field.
            PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCodiceCommessa", "dt_commes", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            ' se non sono abilitato a vedere tutte le commesse allora vedo solo quelle che non sono anonime
            If Not (ListaFunzioni.ContainsKey("VEDITUTTECOMMESSE") AndAlso Boolean.Parse(ListaFunzioni("VEDITUTTECOMMESSE"))) Then
                PopUpRicerca.Filter = "AVANZAMENTO<>'C'"
            End If
            PopUpRicerca.Width = Unit.Percentage(90)
            If String.Concat(Request("cercacodicecommessa")).Trim <> "" Then
                ' The value is restored only when it is not blank, so a cleared field stays empty
                ' on reload.
                PopUpRicerca.Value = Request("cercacodicecommessa")
            End If
            Cell.Controls.Add(PopUpRicerca)
            Row.Cells.Add(Cell)


            ' ricerca Componente
            'Cerca Componente
            Cell = New TableCell
            Descrizione = New Label
            If Language.ContainsKey("barcode") Then
                Descrizione.Text &= Language("barcode")
            Else
                Descrizione.Text &= "barcode"
            End If
            Descrizione.CssClass = "LabelBlue"
            Cell.Controls.Add(Descrizione)

            RicercaComponente = New TextBox
            RicercaComponente.Width = Unit.Percentage(30)
            RicercaComponente.CssClass = "FieldSearch"
            ' GeneraUrl reads this box as ClientID_TextComponente. The value is sent as
            ' cercacomponente and parsed as an integer in StampaTabella_Dati.
            RicercaComponente.ID = "TextComponente"
            If String.Concat(Request("cercacomponente")).Trim <> "" Then
                RicercaComponente.Text = (Request("cercacomponente"))
            End If
            Cell.Controls.Add(RicercaComponente)

            Descrizione = New Label
            Descrizione.Text = " "
            If Language.ContainsKey("codice") Then
                Descrizione.Text &= Language("codice")
            Else
                Descrizione.Text &= "codice"
            End If
            Descrizione.CssClass = "LabelBlue"
            Cell.Controls.Add(Descrizione)

            RicercaCodice = New TextBox
            RicercaCodice.Width = Unit.Percentage(30)
            RicercaCodice.CssClass = "FieldSearch"
            ' Read by GeneraUrl as ClientID_TextCodice. The value is sent as cercacodice for the
            ' LIKE search on product codes.
            RicercaCodice.ID = "TextCodice"
            If String.Concat(Request("cercacodice")).Trim <> "" Then
                RicercaCodice.Text = (Request("cercacodice"))
            End If
            Cell.Controls.Add(RicercaCodice)
            Row.Cells.Add(Cell)

            ' Ricerca Centro di lavoro
            Cell = New TableCell
            PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCentroDiLavoro", "an_prz_impianti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            ' filtro solo gli impianti che sono stati selezionati nei parametri per la lavorazione
            PopUpRicerca.Filter = "CODICE IN ('" & ImpiantiLavorazione.Replace(",", "','") & "')"
            PopUpRicerca.FiltraStato = True
            PopUpRicerca.VisualizzaValue = Global.PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            PopUpRicerca.Width = Unit.Percentage(90)
            If String.Concat(Request("cercacentrodilavoro")).Trim <> "" Then
                ' Restores the selected work centre so the reload keeps the same filter.
                PopUpRicerca.Value = Request("cercacentrodilavoro")
            End If
            Cell.Controls.Add(PopUpRicerca)
            Row.Cells.Add(Cell)


            ' Ricerca per Data inizio e fine 
            Cell = New TableCell
            ' The date filters span the two date columns of the header above.
            Cell.ColumnSpan = 2
            Descrizione = New Label
            Descrizione.CssClass = "LabelBlue"
            Descrizione.Width = Unit.Percentage(10)
            If Language.ContainsKey("da") Then
                Descrizione.Text = Language("da")
            Else
                Descrizione.Text = "da"
            End If
            Descrizione.Text &= " "
            Cell.Controls.Add(Descrizione)

            ' Ricerca per Data inizio 
            SelezionaData = New SelezionaData.SelezionaData(Login, "SelCercaDataDa", Request("container3"), False)
            CType(SelezionaData, WebControl).Width = Unit.Percentage(40)
            ' The selectors are highlighted only in situazione, the tab whose links read them. The
            ' anomalie tab sends fixed dates instead.
            If String.Concat(Request("tab")).Trim = "situazione" Then
                SelezionaData.HighLight = True
            End If
            ' A date is prefilled only when Utility.IsDate accepts the request value, so an empty
            ' or malformed date leaves the selector at its own default.
            If Utility.IsDate(String.Concat(Request("cercadatada"))) Then
                SelezionaData.Parse(Request("cercadatada"))
            End If
            Cell.Controls.Add(SelezionaData)

            ' Label a
            Descrizione = New Label
            Descrizione.CssClass = "LabelBlue"
            Descrizione.Width = Unit.Percentage(10)
            Descrizione.Text &= " "
            If Language.ContainsKey("a") Then
                Descrizione.Text &= Language("a")
            Else
                Descrizione.Text &= "a"
            End If
            Descrizione.Text &= " "
            Cell.Controls.Add(Descrizione)

            ' Ricerca per Data Fine
            SelezionaData = New SelezionaData.SelezionaData(Login, "SelCercaDataA", Request("container3"), False)
            CType(SelezionaData, WebControl).Width = Unit.Percentage(40)
            If String.Concat(Request("tab")).Trim = "situazione" Then
                SelezionaData.HighLight = True
            End If
            If Utility.IsDate(String.Concat(Request("cercadataa"))) Then
                SelezionaData.Parse(Request("cercadataa"))
            End If
            Cell.Controls.Add(SelezionaData)
            Row.Cells.Add(Cell)

            ' cella vuota 
            Cell = New TableCell
            ' Blank cell under the hours column. The next one appears only when the cost column
            ' exists, so the button lands under the 2% column.
            Cell.Text = ""
            Row.Cells.Add(Cell)
            ' se ci sono i costi allora metto il terzo campo a vuoto
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                ' cella vuota 
                Cell = New TableCell
                Cell.Text = ""
                Row.Cells.Add(Cell)
            End If

            Cell = New TableCell
            ButtonCerca = New HtmlControls.HtmlInputButton
            ' The ID gives the client ID ClientID_ButtonCerca, which the KeyboardManager in
            ' StampaTabella uses as the Enter key target.
            ButtonCerca.ID = "ButtonCerca"
            ButtonCerca.Attributes.Add("class", "ButtonSearch")
            ButtonCerca.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & ParametroScript("container1") & "','POST');")
            Cell.Controls.Add(ButtonCerca)

            Row.Cells.Add(Cell)


            Table.Rows.Add(Row)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the data rows from one dynamic query on dt_ordprz_ril. TotaleRigheOre and
    ''' TotaleRigheCosti are increased for each row shown. If any precondition fails, ElencoChiavi
    ''' receives a phrase key and a single message row is shown instead.
    ''' </summary>
    Private Function StampaTabella_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef TotaleRigheOre As Double, ByRef TotaleRigheCosti As Double) As Table
        Dim ElencoChiavi As String, IElencoChiavi As String, ElencoRighe As String, TableElenco As Table
        Dim TabellaChiavi As DataTable, DATChiavi As Odbc.OdbcDataAdapter, DatiChiavi As IEnumerator
        Dim Tabella As DataTable, DAT As Odbc.OdbcDataAdapter, Dati As IEnumerator
        Dim TH As TableCell, TR As TableRow
        Dim risultato As PWKernel.FunzioniCommessa.DettaglioRigaCommessa
        Dim ParametriRicerca As New List(Of Object)

        Try
            ' tabella che conterrà tutto l'elenco ( in questo caso e solo una colonna ) 
            TableElenco = New Table
            TableElenco.ID = "TableGestioneMontaggio"
            TableElenco.CssClass = "CoolGridSmall"
            TableElenco.Width = Unit.Percentage(100)
            TableElenco.CellSpacing = 0
            TableElenco.CellPadding = 0

            ' ElencoChiavi works as a message key: if it is still empty when the query is ready,
            ' rows are read, otherwise its translated text is shown alone.
            ElencoChiavi = ""
            ElencoRighe = ""
            IElencoChiavi = ""


            ' leggo le commesse con un prodotto al loro interno che a che vedere con quello ricercato 
            If String.Concat(Request("cercacodice")) <> "" Then
                ElencoRighe = "SELECT distinct CHIAVE FROM dt_ordprz WHERE CODICEPRODOTTO LIKE ?"

                DATChiavi = New Odbc.OdbcDataAdapter(ElencoRighe, DBData)
                ' The % wrappers make the LIKE match the text anywhere in the product code.
                DATChiavi.SelectCommand.Parameters.AddWithValue("@codiceprodotto", "%" & Request("cercacodice") & "%")

                TabellaChiavi = New DataTable
                DATChiavi.Fill(TabellaChiavi)

                DatiChiavi = TabellaChiavi.Rows.GetEnumerator
                While DatiChiavi.MoveNext
                    IElencoChiavi &= DatiChiavi.Current("CHIAVE") & ","
                End While
                If IElencoChiavi.EndsWith(",") Then
                    IElencoChiavi = IElencoChiavi.TrimEnd(","c)
                End If


            End If


            ' recupero i dati dal database
            ElencoRighe = "SELECT * FROM dt_ordprz_ril WHERE STATO=''"

            ' The configured work centres are inlined with the same Replace expansion as the popup
            ' filter.
            If ImpiantiLavorazione.Trim() <> "" Then
                ElencoRighe &= " AND CENTRODILAVORO IN ('" & ImpiantiLavorazione.Replace(",", "','") & "')"
            Else
                ' se non ho impostato i centri di lavoro per la gestione della lavorazione allora non visualizzo nulla
                ElencoChiavi = "er_centrodilavorolavorazione"
            End If


            ' When the company parameter PRODOTTOSOLLEVAMENTO is set, rows for that product code
            ' are left out.
            If Login.ParametriAziendali.ContainsKey("PRODOTTOSOLLEVAMENTO") AndAlso (Login.ParametriAziendali("PRODOTTOSOLLEVAMENTO") & "").Trim <> "" Then
                ElencoRighe &= " AND CODICEPRODOTTO<>'" & Login.ParametriAziendali("PRODOTTOSOLLEVAMENTO") & "'"
            End If


            If String.Concat(Request("cercacodicecommessa")).Trim <> "" Then
                ' ODBC placeholders are positional, so values must be added to ParametriRicerca in
                ' the same order as the ? marks appear in the SQL.
                ElencoRighe &= " AND CODICECOMMESSA=?"
                ParametriRicerca.Add(Request("cercacodicecommessa"))
            End If

            If String.Concat(Request("cercacomponente")).Trim <> "" Then
                ElencoRighe &= " AND CHIAVECOMPONENTE=?"
                ' The component filter must be an integer. Any other text makes Integer.Parse
                ' throw, the exception is logged and the method returns Nothing.
                ParametriRicerca.Add(Integer.Parse(Request("cercacomponente").Trim))
            End If

            ' This must use the same test as the first product-code step, so that IElencoChiavi
            ' has been filled whenever it is used. With no matching orders the list is empty and
            ' the clause becomes IN (NULL), which matches nothing.
            If String.Concat(Request("cercacodice")) <> "" Then
                ' The key list from the first step is expanded by quoting each item, so "5,9"
                ' becomes IN ('5','9').
                ElencoRighe &= " AND CHIAVEORDINE IN (" & If(IElencoChiavi = "", "NULL", "'" & IElencoChiavi.Replace(",", "','") & "'") & ")"
            End If

            If String.Concat(Request("cercacentrodilavoro")).Trim <> "" Then
                ElencoRighe &= " AND CENTRODILAVORO=?"
                ParametriRicerca.Add(Request("cercacentrodilavoro"))
            End If

            ' A valid start date is reparsed as yyyyMMdd and appended unquoted as the lower bound
            ' on DATAORAINIZIO.
            If Utility.IsDate(Request("cercadatada")) Then
                ElencoRighe &= " AND DATAORAINIZIO>=" & Date.ParseExact(Request("cercadatada"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd")
            Else
                ' senza una data valida non visualizzo nulla
                If String.Concat(Request("tab")) <> "anomalie" Then
                    ' Outside anomalie, a missing or invalid start date replaces the rows with the
                    ' at_vuotodata message. The anomalie tab may run without it.
                    ElencoChiavi = "at_vuotodata"
                End If

            End If

            If Utility.IsDate(Request("cercadataa")) Then
                ' The end bound is the chosen day plus one, so records ending during the chosen
                ' day are included. Rows with no DATAORAFINE always pass, so open work stays
                ' visible.
                ElencoRighe &= " AND (DATAORAFINE IS NULL OR DATAORAFINE<=" & Date.ParseExact(Request("cercadataa"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).AddDays(1).ToString("yyyyMMdd") & ")"
            Else
                ' senza una data valida non visualizzo nulla
                If String.Concat(Request("tab")) <> "anomalie" Then
                    ' Same rule as for the start date: outside anomalie, an invalid end date shows
                    ' the at_vuotodata message.
                    ElencoChiavi = "at_vuotodata"
                End If
            End If

            ' Anomalies are entries still open (DATAORAFINE NULL, as the kernel stores it, or 0) or whose start is after their end.
            ' This filter is added on top of the date range whenever valid dates are sent.
            If String.Concat(Request("tab")) = "anomalie" Then
                ' aggiungo solo quelli rimasti aperti o con le date incoerenti
                ElencoRighe &= " AND (DATAORAFINE IS NULL OR DATAORAFINE=0 OR DATAORAINIZIO>DATAORAFINE)"

            End If

            ' preleva dai parametri il campo su cui ordinare
            If Ordinamento <> "" Then
                Select Case Ordinamento
                    Case "centrodilavoro"
                        ElencoRighe &= " ORDER BY CENTRODILAVORO "
                    Case "commessa"
                        ElencoRighe &= " ORDER BY CODICECOMMESSA "
                    Case "datainizio"
                        ElencoRighe &= " ORDER BY DATAORAINIZIO"
                    Case "datafine"
                        ElencoRighe &= " ORDER BY DATAORAFINE"
                End Select
                If VersoOrdinamento = "decrescente" Then
                    ElencoRighe &= " DESC "
                End If
                ' aggiungo l'ordinamento per commessa
                If Ordinamento = "commessa" Then
                    ElencoRighe &= " ,CHIAVECOMPONENTE "
                End If
            Else
                ' se non e settato nulla ordino per data inizio 
                ElencoRighe &= " ORDER BY DATAORAINIZIO"
            End If

            TR = Nothing
            TH = Nothing
            ' verifico che se ho solo le chiavi vuote allora compilo la tabella con quello che ho 
            If ElencoChiavi.Trim = "" Then
                DAT = New Odbc.OdbcDataAdapter(ElencoRighe, DBData)
                For Each Valore As Object In ParametriRicerca
                    ' Parameters are named @p0, @p1 and so on from the running count. With ODBC
                    ' only their order matters.
                    DAT.SelectCommand.Parameters.AddWithValue("@p" & DAT.SelectCommand.Parameters.Count, Valore)
                Next

                Tabella = New DataTable
                DAT.Fill(Tabella)

                Dati = Tabella.Rows.GetEnumerator
                While Dati.MoveNext
                    TR = New TableRow
                    ' evidenzio le attivita con le date mancanti o incoerenti quando non sono in modalita anomalie
                    If String.Concat(Request("tab")) <> "anomalie" AndAlso (Dati.Current("DATAORAINIZIO") Is DBNull.Value OrElse Dati.Current("DATAORAFINE") Is DBNull.Value OrElse Dati.Current("DATAORAFINE").Subtract(Dati.Current("DATAORAINIZIO")).TotalHours < 0) Then
                        TR.CssClass = "RedRow"
                    End If
                    TH = New TableCell
                    ' The first cell spans the commessa and component columns of the header:
                    ' 16+42=58 without costs and 16+34=50 with them.
                    TH.Width = Unit.Percentage(58)
                    If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                        TH.Width = Unit.Percentage(50)
                    End If
                    ' se trovo una riga di dt_ordprod_ril vuol dire che la chiave mi rimanda ad un componente specifico
                    If Dati.Current("CHIAVECOMPONENTE") > 0 Then
                        risultato = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBData, CInt(Dati.Current("CHIAVECOMPONENTE")))
                        If risultato.Chiave >= 0 Then
                            TH.Text = risultato.CodiceCompleto
                        End If
                    Else
                        TH.Text = Dati.Current("CODICECOMMESSA")
                    End If
                    TR.Cells.Add(TH)

                    TH = New TableCell
                    TH.Width = Unit.Percentage(12)
                    TH.CssClass = "textTruncate"
                    If (Dati.Current("CENTRODILAVORO") & "").ToString.Trim() <> "" Then
                        ' Shows the code followed by the description looked up in an_prz_impianti.
                        ' The same text goes into the tooltip because the cell uses the
                        ' textTruncate class.
                        TH.Text = Dati.Current("CENTRODILAVORO") & " - " & Utility.GetCodeValue(DBData, "an_prz_impianti", Dati.Current("CENTRODILAVORO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & " "
                        TH.ToolTip = TH.Text
                    End If
                    TR.Cells.Add(TH)

                    TH = New TableCell
                    TH.Width = Unit.Percentage(10)
                    TH.HorizontalAlign = HorizontalAlign.Left
                    If Dati.Current("DATAORAINIZIO") IsNot DBNull.Value Then
                        TH.Text = Dati.Current("DATAORAINIZIO")
                    End If
                    TR.Cells.Add(TH)

                    TH = New TableCell
                    TH.Width = Unit.Percentage(10)
                    TH.HorizontalAlign = HorizontalAlign.Left
                    If Dati.Current("DATAORAFINE") IsNot DBNull.Value Then
                        TH.Text = Dati.Current("DATAORAFINE")
                    End If
                    TR.Cells.Add(TH)

                    TH = New TableCell
                    TH.Width = Unit.Percentage(8)
                    TH.HorizontalAlign = HorizontalAlign.Right
                    ' Hours are formatted with NumeroDecimali digits in the current culture, so
                    ' 7.5 with two decimals shows as 7.50 with the culture's separators.
                    TH.Text = Double.Parse(Dati.Current("TOTALEORE")).ToString("N" & NumeroDecimali)
                    ' Raw hours are summed for the footer. The total is not rounded at this point.
                    TotaleRigheOre += Dati.Current("TOTALEORE")
                    TR.Cells.Add(TH)

                    TableElenco.Rows.Add(TR)

                    If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                        TH = New TableCell
                        TH.Width = Unit.Percentage(8)
                        TH.HorizontalAlign = HorizontalAlign.Right
                        ' The cost cell and the cost sum follow the same double switch as the
                        ' header, so the cost column lines up with its title.
                        TH.Text = Double.Parse(Dati.Current("VALORETOTALE")).ToString("N" & NumeroDecimali)
                        TotaleRigheCosti += Dati.Current("VALORETOTALE")
                        TR.Cells.Add(TH)
                        TableElenco.Rows.Add(TR)
                    End If

                    ' Appends the action-menu cell as the last cell of the row, under the 2%
                    ' header column.
                    StampaTabella_Dati_CascadeMenu(TR, Dati)

                    TableElenco.Rows.Add(TR)
                End While
            Else

                ' Message row showing the translated ElencoChiavi phrase, or the key itself if it
                ' has no translation.
                TR = New TableRow
                TH = New TableCell
                If Language.ContainsKey(ElencoChiavi) Then
                    TH.Text = Language(ElencoChiavi)
                Else
                    TH.Text = ElencoChiavi
                End If
                TR.Cells.Add(TH)
                TableElenco.Rows.Add(TR)

            End If

            Return TableElenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the caller assigns Nothing as the scroll table body.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the per-row action button and its cascade menu with edit and delete entries. Both the
    ''' button ID and the menu name include the row's CHIAVE, so each row's menu is distinct.
    ''' </summary>
    Private Sub StampaTabella_Dati_CascadeMenu(ByRef Row As TableRow, ByVal RigheDati As IEnumerator)
        Dim Cell As TableCell, ButtonFamiglia As HtmlControls.HtmlInputButton, Descrizione As String, MenuGruppo As ControlliGrafici.CascadeMenu
        Dim Url As String
        Try
            Cell = New TableCell
            Cell.Width = Unit.Percentage(2)
            Cell.HorizontalAlign = HorizontalAlign.Right

            ButtonFamiglia = New HtmlControls.HtmlInputButton
            ButtonFamiglia.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
            ButtonFamiglia.Attributes.Add("class", "ButtonDownload")

            ' definisco il titolo del menu in base agli attributi definiti in precedenza
            Descrizione = ""
            If Language.ContainsKey("azioni") Then
                Descrizione = Language("azioni")
            Else
                Descrizione = "azioni"
            End If

            ' creo il menu con tutte le sue opzioni
            MenuGruppo = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, Descrizione, 0)
            ' Modifica della lavorazione
            Url = "app=" & ParametroScript("app")
            Url &= "&page=13"
            Url &= "&azione=modificalavorazione"
            ' The record key is validated by ValidateString and embedded in an
            ' encodeURIComponent('...') call, so the browser URL-encodes it when the menu item is
            ' clicked.
            Url &= "&chiaverilevazione='+encodeURIComponent('" & Utility.ValidateString(RigheDati.Current("CHIAVE"), TelnoVan.TelnoVan.MatchType.Generico) & "')+'"
            GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)
            If Language.ContainsKey("modificalavorazione") Then
                Descrizione = Language("modificalavorazione")
            Else
                Descrizione = "modificalavorazione"
            End If
            ' Edit and delete both post to page 13 in container2 and carry the current filters, so
            ' that page can reload the list afterwards.
            MenuGruppo.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonModify", Descrizione, ControlliGrafici.CascadeMenu.Direzione.Destra)


            ' Eliminazione di una lavorazione (lo fa solo su quelle che vede di sua competenza) 
            Url = "app=" & ParametroScript("app")
            Url &= "&page=13"
            Url &= "&azione=eliminalavorazione"
            Url &= "&chiaverilevazione='+encodeURIComponent('" & Utility.ValidateString(RigheDati.Current("CHIAVE"), TelnoVan.TelnoVan.MatchType.Generico) & "')+'"
            GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)
            If Language.ContainsKey("eliminalavorazione") Then
                Descrizione = Language("eliminalavorazione")
            Else
                Descrizione = "eliminalavorazione"
            End If
            MenuGruppo.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonDelete", Descrizione, ControlliGrafici.CascadeMenu.Direzione.Destra)


            Cell.Controls.Add(ButtonFamiglia)

            ' The menu is added to the user control, not to the cell. LinkToControl then attaches
            ' it to the button, opening on a left click.
            Me.Controls.Add(MenuGruppo)
            MenuGruppo.LinkToControl(ButtonFamiglia, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra, False)

            Row.Cells.Add(Cell)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Answers the back action with a script that sends the whole window to default.aspx, page 1,
    ''' for the same app and with forzato=true.
    ''' </summary>
    Private Sub TornaADesktop()
        Try
            Dim newScript As New HtmlControls.HtmlGenericControl("SCRIPT")
            newScript.InnerHtml = "window.location.href = 'default.aspx?app=" & ParametroScript("app") & "&page=1&forzato=true'"
            Me.Controls.Add(newScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the totals table from the sums gathered by StampaTabella_Dati. Widths add up to 100:
    ''' 66+12+12+8+2 without costs and 58+12+12+8+8+2 with them.
    ''' </summary>
    Private Function StampaTabella_Dati_FooterRow(TotaleOre As Double, TotaleCosti As Double) As Table
        Dim Row As TableRow, Cell As TableCell, Tabella As Table
        Try

            'creo la tabella dei totali
            Tabella = New Table
            Tabella.CssClass = "CoolGrid"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Row = New TableRow
            Row.CssClass = "WhiteRow"

            Cell = New TableCell
            Cell.Width = Unit.Percentage(66)
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                Cell.Width = Unit.Percentage(58)
            End If
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("totale") Then
                Cell.Text = Language("totale")
            Else
                Cell.Text = "totale"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(12)
            Cell.HorizontalAlign = HorizontalAlign.Left
            Cell.Text = ""
            Row.Cells.Add(Cell)


            Cell = New TableCell
            Cell.Width = Unit.Percentage(12)
            Cell.HorizontalAlign = HorizontalAlign.Left
            Cell.Text = ""
            Row.Cells.Add(Cell)


            Cell = New TableCell
            Cell.Width = Unit.Percentage(8)
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' Hours total uses the same "N" format and decimals as the rows.
            Cell.Text = Double.Parse(TotaleOre).ToString("N" & NumeroDecimali)
            Row.Cells.Add(Cell)

            Tabella.Rows.Add(Row)

            ' se è attiva la visulaizzazione dei costi allora metto anche un ragistro con il totale dei costi
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                ' The cost total is appended to the same row object, so it shows after the hours
                ' total.
                Cell = New TableCell
                Cell.Width = Unit.Percentage(8)
                Cell.HorizontalAlign = HorizontalAlign.Right
                Cell.Text = Double.Parse(TotaleCosti).ToString("N" & NumeroDecimali)
                Row.Cells.Add(Cell)
            End If

            Cell = New TableCell
            Cell.Width = Unit.Percentage(2)
            Row.Cells.Add(Cell)

            Tabella.Rows.Add(Row)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Metodi Generici"

    ''' <summary>
    ''' Appends to a URL fragment that callers place inside a single-quoted JavaScript string. Each
    ''' '+...+' piece is evaluated in the browser, so the filters and dates sent are the ones on
    ''' screen at click time. Tab, Cerca and UsaData choose which groups are added.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, Tab As Boolean, Cerca As Boolean, UsaData As Boolean, ValoreCampoOrdinamento As String, ValoreVersoCampoOrdinamento As String)
        Try
            ' Url Contenitore 1
            Url &= "&container1=" & ParametroScript("container1")
            ' Url Contenitore 2
            Url &= "&container2=" & ParametroScript("container2")
            ' Url Contenitore 3
            Url &= "&container3=" & ParametroScript("container3")
            Url &= "&tipireparto=" & FunzioniAnagrafiche.TipoReparto.Lavorazione
            ' Tab
            If Tab Then
                ' Forwards the tab of the current request, not the one being clicked.
                Url &= "&tab=" & ParametroScript("tab")
            End If
            If Cerca Then
                ' Commessa 
                Url &= "&cercacodicecommessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Url &= "&cercacentrodilavoro='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCentroDiLavoro_Hidden').value)+'"

                'Tipo Articolo
                Url &= "&cercacomponente='+encodeURIComponent($('" & Me.ClientID & "_TextComponente').value)+'"
                'Tipo Articolo
                Url &= "&cercacodice='+encodeURIComponent($('" & Me.ClientID & "_TextCodice').value)+'"
                ' preservo anche ogni altro tipo di ordinamento
                If ValoreCampoOrdinamento <> "" Then
                    ' Sort values are added only with the search fields and only when a column is
                    ' given. They are JavaScript-escaped because they sit inside the string
                    ' literal.
                    Url &= "&ordinamento=" & HttpUtility.JavaScriptStringEncode(ValoreCampoOrdinamento)
                    Url &= "&versoordinamento=" & HttpUtility.JavaScriptStringEncode(String.Concat(ValoreVersoCampoOrdinamento))
                End If


            End If
            ' Data
            If UsaData Then
                ' Builds yyyyMMdd from the year, month and day selectors, padded to 4, 2 and 2
                ' digits, which is the form StampaTabella_Dati parses.
                Url &= "&cercadatada='+ PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Giorno').value, 2) +'"
                Url &= "&cercadataa='+ PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Giorno').value, 2) +'"
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub

    ''' <summary>
    ''' Returns a request value escaped for a JavaScript string, with a missing value turned into
    ''' "". The value is escaped for JavaScript but not URL-encoded.
    ''' </summary>
    Private Function ParametroScript(ByVal Nome As String) As String
        Return HttpUtility.JavaScriptStringEncode(String.Concat(Request(Nome)))
    End Function

#End Region

End Class
