' Renders a filterable, sortable, paged grid of label-printing configuration rows read from
' pw_config_xstampa, and does it in two steps. A request with no azione only emits three DIV
' containers and a script that posts back to this same control with azione=showtable. That
' request, and every later one, then draws the toolbar, banner, grid and pager into the first
' container. No state is kept on the server between requests: every button, dropdown and menu item
' builds its own AjaxExecute call through GeneraUrl, which carries the container ids, page, sort
' and current search values forward as query parameters. Page_Load reads those values in
' InizializzaValori, moves the page for the paging actions, and then StampaCorpo builds everything
' on one ODBC connection. When origine is GestioneProdotti, the toolbar and banner are left out,
' the product and user columns are dropped, and the row menu offers only printing.
Imports System.Data.Odbc
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ControlliGrafici.CascadeMenu
Imports ControlliGrafici.KeyboardManager
Imports ControlliGrafici.ToolBar
Imports PWKernel.FunzioniProdotti
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniStampe
Imports PopUpRicerca.PopupRicerca
Imports System.Web.HttpContext
Imports WebWindow
Imports System.Linq
''' <summary>
''' Each part is appended to this control's own Controls collection as it is built, so the order of
''' the Add calls in Page_Load and StampaCorpo is the order in which the parts appear in the
''' returned markup.
''' </summary>
Public Class GestioneConfigurazioneEtichette
    Inherits System.Web.UI.UserControl

#Region "Variabili"

    ''' <summary>
    ''' Built anew on each request in Page_Load from the session login. It supplies the dictionary,
    ''' the function and parameter lists, logging, code-to-description lookups and input validation.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Lookups mostly use ContainsKey and fall back to the key itself, so a missing translation
    ''' shows the raw key instead of failing. Header and the search button's title index the
    ''' dictionary directly, so those two keys must exist.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Application functions for the app named in the request. TableBody reads RIGHEPERPAGINA from
    ''' it, and it is also passed to the PWWindow that Page_Load may add.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String)
    Private FunzioniStampe As PWKernel.FunzioniStampe
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Set only inside TableBody, either from RIGHEPERPAGINA or to 20. Before TableBody runs it is
    ''' 0, and it is used for both the LIMIT/OFFSET clause and the page count.
    ''' </summary>
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' Holds the total page count the client sent back, which is the count from the previous
    ''' render. PageForward and PageGo clamp against that value. TableBody then overwrites it with
    ''' the count for the current filter, and that new value is what the pager shows and what later
    ''' URLs carry.
    ''' </summary>
    Private TotalPage As Integer
    ''' <summary>
    ''' 1-based page number. PageForward or PageGo can leave it at 0 when TotalPage is 0, and
    ''' TableBody treats 0 (or any non-positive value) as the first page.
    ''' </summary>
    Private ActualPage As Integer
    ''' <summary>
    ''' Name of the column currently sorted on, compared case-sensitively by the header sort
    ''' buttons. It defaults to CHIAVE, which has no header button, so on a default load no column
    ''' shows as active.
    ''' </summary>
    Private Ord_Dettaglio As String
    ''' <summary>
    ''' Sort direction word, either crescente or decrescente. Only these two values make the active
    ''' column's sort button clickable.
    ''' </summary>
    Private Ord_Verso As String
    ''' <summary>
    ''' Mirrors the three FunzioniStampe.enumModalitaCopie values, so that the copy-mode filter
    ''' dropdown and the copy-mode cell in the grid use the same numbers as the stored MODCOPIE
    ''' column.
    ''' </summary>
    Private Enum Stampa_ModCopie
        nessuna_modalita_di_copia = PWKernel.FunzioniStampe.enumModalitaCopie.Nessuno : per_pezzo = PWKernel.FunzioniStampe.enumModalitaCopie.PerPezzo : per_imballo = PWKernel.FunzioniStampe.enumModalitaCopie.PerImballo
    End Enum

#End Region

    ''' <summary>
    ''' Fixes the control ID so that ClientID comes out the same on the first request and on every
    ''' AJAX request. Every element id the generated scripts look up (containers, dropdowns, popups,
    ''' the search button, the page box) is prefixed with it.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ID = "GestioneConfigurazioneEtichette"
    End Sub


    ''' <summary>
    ''' Entry point on every request. It initialises state from the query, then either emits the
    ''' container skeleton (no azione) or redraws the grid, adjusting the page first for the three
    ''' paging actions.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The login record comes from session. The database strings, company, language, user and
        ' DB type used everywhere below are all read from it.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            ' Loads the translation dictionary for the user's language from the application's
            ' Dictionary folder. A failure here is caught below, and nothing is rendered for the
            ' request.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneEtichette\Dictionary"), "application")
            Call InizializzaValori()

            ' Concatenating an empty string turns a missing azione into an empty string, so the
            ' first load falls into Case "" instead of failing on Nothing.
            Select Case (Request("azione") & "")
                Case ""
                    ' First load: only containers and a bootstrap script are emitted, and the grid
                    ' itself arrives through the showtable request that the script sends.
                    Call CreaContainer()
                Case "pagebackward"
                    ' Paging actions adjust ActualPage before StampaCorpo, so TableBody's
                    ' LIMIT/OFFSET already uses the new page. For example, actualpage=3 with
                    ' pagebackward renders page 2.
                    Call PageBackward()
                    Call StampaCorpo()
                Case "pageforward"
                    Call PageForward()
                    Call StampaCorpo()
                Case "pagego"
                    Call PageGo()
                    Call StampaCorpo()
                Case Else
                    ' Covers showtable and every other action, including the sort and search
                    ' requests that resend the current azione. The grid is redrawn with the page
                    ' that arrived in the query.
                    Call StampaCorpo()
                    ' When the request carries elimina=true, a PWWindow built with the key
                    ' ok_EliminaTemporanee is added after the redrawn grid.
                    If (Request("elimina") & "").Trim() = "true" Then
                        Dim wpw_ok_conferma_eliminaitem As PWWindow = New PWWindow(Login, Language, ListaFunzioni,
                                                                                               "ok_EliminaTemporanee", Request,
                                                                                               String.Empty, String.Empty,
                                                                                               String.Empty, String.Empty,
                                                                                               String.Empty, String.Empty)
                        Me.Controls.Add(wpw_ok_conferma_eliminaitem)
                    End If
            End Select

        Catch ex As Exception
            ' Exceptions are only logged, so a failing request returns whatever controls were
            ' added before the failure.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the app's function and parameter lists, creates the print and product helpers, and
    ''' loads paging and sort state from the query, with defaults of page 1 of 1 and CHIAVE
    ''' descending.
    ''' </summary>
    Private Sub InizializzaValori()
        Try

            ' Request("app") selects which application's configured functions are loaded.
            ' RIGHEPERPAGINA among them controls the page size in TableBody.
            ListaFunzioni = Utility.GetFunctions(Request("app"), String.Empty, True, False)
            ListaParametri = Utility.GetParameters(Request("app"), String.Empty, True)

            'Inizializzazione FunzioniStampe
            FunzioniStampe = New PWKernel.FunzioniStampe(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)

            ' A non-numeric actualpage makes Integer.Parse throw. The catch below logs it, and the
            ' assignments after it are skipped, so those fields keep their type defaults.
            If Not (Request("actualpage") & "" = "") Then
                ActualPage = Integer.Parse(Request("actualpage"))
            Else
                ActualPage = 1
            End If

            If Not (Request("totalpage") & "" = "") Then
                ' This is the count from the previous render. It is used only for clamping in
                ' PageForward and PageGo before TableBody recomputes it.
                TotalPage = Integer.Parse(Request("totalpage"))
            Else
                TotalPage = 1
            End If

            If (Request("orddettaglio") & "").Trim() <> "" Then
                Ord_Dettaglio = Request("orddettaglio")
            Else
                ' This default matches TableBody's ORDER BY CHIAVE DESC when orddettaglio is
                ' absent, so the header arrows and the query agree on first load.
                Ord_Dettaglio = "CHIAVE"
            End If

            If (Request("ordverso") & "").Trim() <> "" Then
                Ord_Verso = Request("ordverso")
            Else
                Ord_Verso = "decrescente"
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Emits three empty DIVs and a script that immediately posts back with azione=showtable. The
    ''' grid is then loaded into the first DIV, while the toolbar actions and popups later use the
    ''' second and third DIVs.
    ''' </summary>
    Private Sub CreaContainer()


        Try

            ' The server ID is Container1, but the browser sees ClientID_Container1. The script
            ' below passes these full client ids, so that later requests can target the same DIVs.
            Dim Container1 As HtmlGenericControl = New HtmlGenericControl("DIV")
            Container1.ID = "Container1"
            Me.Controls.Add(Container1)
            Dim Container2 As HtmlGenericControl = New HtmlGenericControl("DIV")
            Container2.ID = "Container2"
            Me.Controls.Add(Container2)
            Dim Container3 As HtmlGenericControl = New HtmlGenericControl("DIV")
            Container3.ID = "Container3"
            Me.Controls.Add(Container3)

            Dim wscript As HtmlGenericControl = New HtmlGenericControl("SCRIPT")

            ' Every value is JavaScript-string-encoded by ParametroScript, because it is spliced
            ' into a single-quoted JavaScript literal passed to AjaxExecute.
            wscript.InnerHtml = "AjaxExecute('app=" & ParametroScript("app")
            wscript.InnerHtml &= "&page=" & ParametroScript("page")
            wscript.InnerHtml &= "&azione=showtable"
            wscript.InnerHtml &= "&container1=" & Me.ClientID & "_" & Container1.ID
            wscript.InnerHtml &= "&container2=" & Me.ClientID & "_" & Container2.ID
            wscript.InnerHtml &= "&container3=" & Me.ClientID & "_" & Container3.ID

            ' Paging, sort and search values present on the incoming URL are forwarded, so a page
            ' opened with filters in its address shows the filtered grid on first draw.
            wscript.InnerHtml &= "&actualpage=" & ParametroScript("actualpage")
            wscript.InnerHtml &= "&totalpage=" & ParametroScript("totalpage")
            wscript.InnerHtml &= "&orddettaglio=" & ParametroScript("orddettaglio")
            wscript.InnerHtml &= "&ordverso=" & ParametroScript("ordverso")

            wscript.InnerHtml &= "&cercastato=" & ParametroScript("cercastato")
            wscript.InnerHtml &= "&cercatipo=" & ParametroScript("cercatipo")
            wscript.InnerHtml &= "&cercacausale=" & ParametroScript("cercacausale")
            wscript.InnerHtml &= "&cercanazione=" & ParametroScript("cercanazione")
            wscript.InnerHtml &= "&cercaelemento=" & ParametroScript("cercaelemento")
            wscript.InnerHtml &= "&cercaprodotto=" & ParametroScript("cercaprodotto")
            wscript.InnerHtml &= "&cercacopie=" & ParametroScript("cercacopie")
            wscript.InnerHtml &= "&cercasovrascrivi=" & ParametroScript("cercasovrascrivi")
            wscript.InnerHtml &= "&cercaformato=" & ParametroScript("cercaformato")
            wscript.InnerHtml &= "&cercastampante=" & ParametroScript("cercastampante")

            ' Closes the query-string literal and names Container1 as the DIV that receives the
            ' showtable response.
            wscript.InnerHtml &= "','" & Me.ClientID & "_" & Container1.ID & "','POST');"

            Me.Controls.Add(wscript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ''' <summary>
    ''' Draws one full grid response on a single ODBC connection to the company database: tab
    ''' script, optional toolbar and banner, then the scroll table with search header, body rows,
    ''' optional pager, and the Enter-key binding.
    ''' </summary>
    Private Sub StampaCorpo()

        Dim DBData As New OdbcConnection

        Try
            ' The company database holds pw_config_xstampa and the lookup tables. User names are
            ' read later through Login.DBString instead.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim wscript As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            ' Emits the script that Utility builds for the Etichette tab title.
            wscript.InnerHtml = Utility.CreaScriptAggirnaTab("Etichette", "Gestione etichette", "")
            Me.Controls.Add(wscript)
            ' Embedded from product management, the control shows only the grid without its own
            ' toolbar and banner.
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                Call InserisciToolBar(DBData)
                Call Header()
            End If

            Dim ScrollingTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ScrollTable", 96, False, 0, True, True)
            Me.Controls.Add(ScrollingTable)
            ' The header is built before the body, but it does not depend on it. It reads only the
            ' request and fixed lists.
            ScrollingTable.Header = TableHeader(DBData)
            ScrollingTable.Body = TableBody(DBData)

            'Funzioni tastiera

            Dim KeyboardButtons As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' TableBody has already replaced TotalPage with the count for the current filter, so
            ' the pager appears only when that filter spans more than one page. For example, 45
            ' rows at 20 per page gives 3 pages and a pager, while 12 rows gives none.
            If TotalPage > 1 Then
                ScrollingTable.Footer = TableFooter()
            End If
            ' The id must match the search button created in TableHeader (ButtonCerca, prefixed
            ' with ClientID), so that Enter triggers the same search request as clicking it.
            KeyboardButtons.EnterKey = Me.ClientID & "_ButtonCerca"

            Dim KeyboardManagerSearch As New ControlliGrafici.KeyboardManager(Login, KeyboardButtons, "paginaprincipale")

            Me.Controls.Add(KeyboardManagerSearch)

            ' The explicit close on success is repeated in Finally. That covers the exception
            ' path, where the Try block stops before this line.
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Adds the main toolbar. Its actions all post to page 2 of the app with the grid's current
    ''' containers, page, sort and search appended, and the responses are shown in the second
    ''' container.
    ''' </summary>
    Private Sub InserisciToolBar(ByRef DBData As OdbcConnection)

        Try

            Dim ToolBar1 As New ControlliGrafici.ToolBar(Login, "MainToolBar", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)

            Dim Titolo As String = ""

            ' Each label falls back to its dictionary key when no translation exists. The same
            ' pattern is used for every caption in this control.
            Titolo = If(Language.ContainsKey("aggiungiconfig"), Language.Item("aggiungiconfig"), "aggiungiconfig")

            Dim v_url As String = "app=" & ParametroScript("app") & "&page=2" & "&azione=aggiungiconfig"
            ' All four groups are passed, so the page 2 action receives the grid's full state and
            ' can redraw it with the same page, sort and filters.
            Call GeneraUrl(v_url, True, True, True, True)
            ToolBar1.AddButton("AjaxExecute('" & v_url & "','" & ParametroScript("container2") & "', 'POST')", "ButtonAdd", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)


            Titolo = If(Language.ContainsKey("configurastampante"), Language.Item("configurastampante"), "configurastampante")

            v_url = "app=" & ParametroScript("app") & "&page=2" & "&azione=configurastampante"
            Call GeneraUrl(v_url, True, True, True, True)
            ToolBar1.AddButton("AjaxExecute('" & v_url & "','" & ParametroScript("container2") & "', 'POST')", "ButtonGear", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            '''' IMPORTAZIONE RIGHE TEMPORANEE ' '''
            Dim v_sql As String = "SELECT COUNT(*) from tm_config_xstampa  "
            Dim cmd As New OdbcCommand(v_sql, DBData)
            ' The temporary-rows button is shown only when tm_config_xstampa holds at least one
            ' row. The count is over the whole table, with no company or search filter.
            If cmd.ExecuteScalar() > 0 Then

                ' Unlike the other buttons, v_url here is built as the complete AjaxExecute call,
                ' so the closing quote, container and method are appended to it directly below.
                v_url = "AjaxExecute('app=" & ParametroScript("app") & "&page=2" & "&azione=generawindowsospese"
                ' Sort is left out of this URL. Only containers, paging and search are passed to
                ' generawindowsospese.
                Call GeneraUrl(v_url, True, True, False, True)
                v_url &= "','" & ParametroScript("container2") & "','POST');"

                If Language.ContainsKey("visualizzarighetemp") Then
                    Titolo = Language.Item("visualizzarighetemp")
                Else
                    Titolo = "visualizzarighetemp"
                End If
                ToolBar1.AddButton(v_url, "ButtonError", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)
            End If


            '''''''''''''''''''''''''''''' IMPORTAZIONE ''''''''''''''''''''''''''''''''''
            ' IMPORTAZIONE EXCEL
            Dim menu_xls As New ControlliGrafici.ToolBar.OpzioniToolItem
            ' The Excel entries are collected here and attached as a drop-down menu of the Excel
            ' toolbar button, which has no action of its own.
            Dim MenuAddAlienDocument As New System.Collections.ArrayList

            menu_xls = New ControlliGrafici.ToolBar.OpzioniToolItem
            menu_xls.Icona = "Xls"
            If Language.ContainsKey("importaxls") Then
                menu_xls.Descrizione = Language.Item("importaxls")
            Else
                menu_xls.Descrizione = "importaxls"
            End If
            v_url = "app=" & ParametroScript("app") & "&page=2" & "&azione=importaxls"
            Call GeneraUrl(v_url, True, True, True, True)
            menu_xls.JavaScripts = "AjaxExecute('" & v_url & "','" & ParametroScript("container2") & "','POST');"
            MenuAddAlienDocument.Add(menu_xls)

            menu_xls = New ControlliGrafici.ToolBar.OpzioniToolItem
            menu_xls.Icona = "Xls"
            If Language.ContainsKey("reportxls") Then
                menu_xls.Descrizione = Language.Item("reportxls")
            Else
                menu_xls.Descrizione = "reportxls"
            End If
            v_url = "app=" & ParametroScript("app") & "&page=2" & "&azione=reportxls"
            Call GeneraUrl(v_url, True, True, True, True)
            menu_xls.JavaScripts = "AjaxExecute('" & v_url & "','" & ParametroScript("container2") & "','POST');"
            MenuAddAlienDocument.Add(menu_xls)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            If Language.ContainsKey("excel") Then
                Titolo = Language.Item("excel")
            Else
                Titolo = "excel"
            End If
            ' The Excel button has an empty script and relies on its submenu. It is bound to F5
            ' through the keyboard function argument.
            ToolBar1.AddButton("", "ButtonFileXls", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, MenuAddAlienDocument)
            ' TORNA A DESKTOP
            Titolo = If(Language.ContainsKey("tornaadesktop"), Language.Item("tornaadesktop"), "tornaadesktop")
            ' The desktop button is a plain navigation to page 4 of the app, not an AJAX call, so
            ' it leaves this grid entirely.
            ToolBar1.AddButton("window.location.href = 'default.aspx?app=" & ParametroScript("app") & "&page=4'", "ButtonDesktop", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F11Key, Nothing)

            Me.Controls.Add(ToolBar1)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub


    ''' <summary>
    ''' Builds the banner above the grid: a 6% icon cell and a 94% cell holding a one-row title
    ''' table.
    ''' </summary>
    Private Sub Header()

        Dim TableHeader As New Table
        TableHeader.CssClass = "WhiteTable"
        TableHeader.Width = Unit.Percentage(100)
        TableHeader.CellPadding = 1
        TableHeader.CellSpacing = 1

        Dim TableRowHeader As New TableRow
        Dim Cell As New TableCell

        Cell.Width = Unit.Percentage(6)
        Dim div As New HtmlGenericControl("DIV")
        div.Attributes.Add("Class", "IconDiv Barcode")
        Cell.Controls.Add(div)
        TableRowHeader.Cells.Add(Cell)

        Cell = New TableCell
        Cell.Width = Unit.Percentage(94)

        Dim SubHeaderTable As New Table
        SubHeaderTable.Width = Unit.Percentage(100)
        SubHeaderTable.CellPadding = 0
        SubHeaderTable.CellSpacing = 0
        SubHeaderTable.CssClass = "WhiteTable"

        Dim RowHeaderComponent As New TableRow
        RowHeaderComponent.CssClass = "WhiteRow"
        Dim CellTitle As New TableCell()
        CellTitle.Width = Unit.Percentage(100)

        CellTitle.CssClass = "BlueCell"
        ' The title uses the dictionary indexer without a fallback, so the
        ' gestioneconfigurazioneetichette key must be present. Otherwise the exception ends
        ' StampaCorpo's rendering at this point.
        CellTitle.Text = Language("gestioneconfigurazioneetichette")
        RowHeaderComponent.Cells.Add(CellTitle)

        SubHeaderTable.Rows.Add(RowHeaderComponent)
        Cell.Controls.Add(SubHeaderTable)
        TableRowHeader.Cells.Add(Cell)

        TableHeader.Rows.Add(TableRowHeader)

        Me.Controls.Add(TableHeader)

    End Sub


    ''' <summary>
    ''' Builds the grid's header table, with one row of column captions and sort buttons and a
    ''' second row of search inputs whose ids GeneraUrl reads back in the browser. It returns
    ''' Nothing after logging if anything fails.
    ''' </summary>
    Private Function TableHeader(ByRef DBData As OdbcConnection) As Table
        Try

            '''''''''''''''''''''''''''''''''''' PARAMETRI SCRIPT NEW WINDOW '''''''''''''''''''''''''''''''
            Dim v_script As String = "app=" & ParametroScript("app")
            v_script &= "&page=" & ParametroScript("page")
            v_script &= "&azione=showtable"
            ' Paging and sort are left out of the search URL. A new search or a new type choice
            ' therefore returns to page 1 and to the default CHIAVE descending order set in
            ' InizializzaValori.
            Call GeneraUrl(v_script, True, False, False, True)
            ''''''''''''''''''''''''''''''''''' FINE ''''''''''''''''''''''''''''''''''''''''''''''''''''''

            '''''''''''''''''''''''''''''''''''' Dichiarazione Variabili '''''''''''''''''''''''''''''''''''
            ' -- Per le ricerche standard --
            Dim CercaTextBox As TextBox = Nothing
            Dim CercaPopUp As PopUpRicerca.PopupRicerca = Nothing
            '''''''''''''''''''''''''''''''''''' FINE ''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim TabellaHeader As New Table
            TabellaHeader.Width = Unit.Percentage(100)
            TabellaHeader.CellPadding = 0
            TabellaHeader.CellSpacing = 0
            TabellaHeader.CssClass = "TableGenerica"

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '''''''''''''''''''''''''''''''''''''''''' BUILD HEADER TABLE ''''''''''''''''''''''''''''''''''''''''''''
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim TableRowHeader As New TableRow
            TableRowHeader.CssClass = "HeaderRow"
            Dim TableCellHeader As TableHeaderCell

            ' TD STATO
            TableCellHeader = New TableHeaderCell()
            ' Outside product management, the header widths sum to 100%. The body cells in
            ' TableBody repeat these same percentages column by column, so a width change here
            ' must be made there too.
            TableCellHeader.Width = Unit.Percentage(4)

            Dim Label As New Label
            Label.Text = If(Language.ContainsKey("stato"), Language.Item("stato"), "stato")
            TableCellHeader.Controls.Add(Label)
            ' The column name sent with the sort button must be one of the names accepted by
            ' TableBody's ORDER BY list. Otherwise the query quietly falls back to CHIAVE.
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("STATO"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD TIPO
            TableCellHeader = New TableHeaderCell
            TableCellHeader.Width = Unit.Percentage(8)

            Label = New Label
            Label.Text = If(Language.ContainsKey("tpoetichetta"), Language.Item("tpoetichetta"), "tpoetichetta")
            TableCellHeader.Controls.Add(Label)
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("TIPOLOGIA"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD CAUSALE DOCUMENTO
            TableCellHeader = New TableHeaderCell
            TableCellHeader.Width = Unit.Percentage(7)

            Label = New Label
            Label.Text = If(Language.ContainsKey("causale"), Language.Item("causale"), "causale")
            TableCellHeader.Controls.Add(Label)
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("CAUSALE"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD NAZIONE
            TableCellHeader = New TableHeaderCell
            TableCellHeader.Width = Unit.Percentage(8)

            Label = New Label
            Label.Text = If(Language.ContainsKey("nazione"), Language.Item("nazione"), "nazione")
            TableCellHeader.Controls.Add(Label)
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("NAZIONE"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD ELEMENTO
            TableCellHeader = New TableHeaderCell
            ' In product management the product and user columns are dropped, and the element,
            ' format and printer columns are each widened by 5 points to use the freed space.
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                TableCellHeader.Width = Unit.Percentage(15)
            Else
                TableCellHeader.Width = Unit.Percentage(20)
            End If

            Label = New Label
            Label.Text = If(Language.ContainsKey("elemento"), Language.Item("elemento"), "elemento")
            TableCellHeader.Controls.Add(Label)
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("ELEMENTO"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD PRODOTTO
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                TableCellHeader = New TableHeaderCell
                TableCellHeader.Width = Unit.Percentage(15)

                Label = New Label
                Label.Text = If(Language.ContainsKey("prodotto"), Language.Item("prodotto"), "prodotto")
                TableCellHeader.Controls.Add(Label)
                TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("PRODOTTO"))
                TableRowHeader.Cells.Add(TableCellHeader)
            End If

            ' TD FORMATO
            TableCellHeader = New TableHeaderCell
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                TableCellHeader.Width = Unit.Percentage(16)
            Else 'If GestioneProdotti
                TableCellHeader.Width = Unit.Percentage(21)
            End If

            Label = New Label
            Label.Text = If(Language.ContainsKey("formato"), Language.Item("formato"), "formato")
            TableCellHeader.Controls.Add(Label)
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("FORMATO"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD STAMPANTE
            TableCellHeader = New TableHeaderCell
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                TableCellHeader.Width = Unit.Percentage(8)
            Else 'If GestioneProdotti
                TableCellHeader.Width = Unit.Percentage(13)
            End If

            Label = New Label
            Label.Text = If(Language.ContainsKey("stampante"), Language.Item("stampante"), "stampante")
            TableCellHeader.Controls.Add(Label)
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("STAMPANTE"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD MODALITA COPIE
            TableCellHeader = New TableHeaderCell
            TableCellHeader.Width = Unit.Percentage(6)

            Label = New Label
            Label.Text = If(Language.ContainsKey("mcopie"), Language.Item("mcopie"), "mcopie")
            TableCellHeader.Controls.Add(Label)
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("MODCOPIE"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD SOVRASCRIVI
            TableCellHeader = New TableHeaderCell
            TableCellHeader.Width = Unit.Percentage(6)

            Label = New Label
            Label.Text = If(Language.ContainsKey("sovrascrivi"), Language.Item("sovrascrivi"), "sovrascrivi")
            TableCellHeader.Controls.Add(Label)
            TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("SOVRASCRIVI"))
            TableRowHeader.Cells.Add(TableCellHeader)

            ' TD UTENTE
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                TableCellHeader = New TableHeaderCell
                TableCellHeader.Width = Unit.Percentage(5)

                Label = New Label
                Label.Text = If(Language.ContainsKey("utente"), Language.Item("utente"), "utente")
                TableCellHeader.Controls.Add(Label)
                TableCellHeader.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("UTENTE"))
                TableRowHeader.Cells.Add(TableCellHeader)
            End If


            ' TD VUOTO
            TableCellHeader = New TableHeaderCell
            TableCellHeader.Width = Unit.Percentage(2)
            TableCellHeader.Text = ""
            TableRowHeader.Cells.Add(TableCellHeader)

            TabellaHeader.Rows.Add(TableRowHeader)


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '''''''''''''''''''''''''''''''''''''''''''' BUILD BODY SEARCH ''''''''''''''''''''''''''''''''''''''''''''
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim TableCell As TableCell
            Dim TableRow As New TableRow

            ' Search row: each cell sits under the matching caption, so the product and user
            ' inputs are skipped under the same origine test as their captions.
            TableRow.CssClass = "TrSearch"
            ' TD STATO
            TableCell = New TableCell()

            ' The item values attivo, sospeso and annullato are mapped by TableBody to STATO
            ' values of '', 'S' and 'A'. The empty item means no status filter.
            Dim DropListStato As New DropDownList
            DropListStato.ID = "DropCercaStato"
            DropListStato.CssClass = "FieldSearch"
            DropListStato.Width = Unit.Percentage(90)
            DropListStato.Items.Add(New ListItem(String.Empty, String.Empty))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("attivo"), Language.Item("attivo"), "attivo"), "attivo"))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("sospeso"), Language.Item("sospeso"), "sospeso"), "sospeso"))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("annullato"), Language.Item("annullato"), "annullato"), "annullato"))
            TableCell.Controls.Add(DropListStato)

            ' The selection is restored from cercastato, so the chosen status survives each AJAX
            ' redraw.
            DropListStato.SelectedValue = If(Request("cercastato") & "" = "", String.Empty, Request("cercastato"))

            TableRow.Cells.Add(TableCell)

            ' RICERCA TIPOLOGIA
            TableCell = New TableCell()

            ' The same variable is reused for the type dropdown. Item values are the numeric
            ' TIPOLOGIA codes compared directly in the SQL, and they are listed in display order,
            ' not numeric order.
            DropListStato = New DropDownList
            DropListStato.ID = "DropCercaTipo"
            DropListStato.Width = Unit.Percentage(90)
            DropListStato.Items.Add(New ListItem(String.Empty, String.Empty))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("generica"), Language.Item("generica"), "generica"), 0))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("ddtfornitore"), Language.Item("ddtfornitore"), "ddtfornitore"), 1))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("produzioneinterna"), Language.Item("produzioneinterna"), "produzioneinterna"), 2))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("ordineproduzione"), Language.Item("ordineproduzione"), "ordineproduzione"), 3))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("ordineterzista"), Language.Item("ordineterzista"), "ordineterzista"), 4))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("docallestimento"), Language.Item("docallestimento"), "docallestimento"), 5))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("docddtven"), Language.Item("docddtven"), "docddtven"), 6))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("docordter"), Language.Item("docordter"), "docordter"), 7))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("docfatven"), Language.Item("docfatven"), "docfatven"), 9))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("etichvettore"), Language.Item("etichvettore"), "etichvettore"), 10))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("ubicazioni"), Language.Item("ubicazioni"), "ubicazioni"), 8))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("etichpklist"), Language.Item("etichpklist"), "etichpklist"), 11))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("ordineacquisto"), Language.Item("ordineacquisto"), "ordineacquisto"), 12))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("trasportomerci"), Language.Item("trasportomerci"), "trasportomerci"), 13))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("prelddtven"), Language.Item("prelddtven"), "prelddtven"), 15))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("etichettaospite"), Language.Item("etichettaospite"), "etichettaospite"), 16))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("etichettareclamo"), Language.Item("etichettareclamo"), "etichettareclamo"), 17))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("tavolaprodotto"), Language.Item("tavolaprodotto"), "tavolaprodotto"), 18))

            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("distintaordineproduzione"), Language.Item("distintaordineproduzione"), "distintaordineproduzione"), 19))

            ' Type 14 is offered only outside product management, because TableBody always
            ' excludes TIPOLOGIA 14 in that mode.
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("cespite"), Language.Item("cespite"), "cespite"), 14))
            End If
            ' Changing the type reloads the whole grid. This is needed because the causale search
            ' box below exists only for some types and must be rebuilt for the new one.
            DropListStato.Attributes.Add("OnChange", "AjaxExecute('" & v_script & "','" & ParametroScript("container1") & "','POST');")
            TableCell.Controls.Add(DropListStato)

            DropListStato.SelectedValue = If(Request("cercatipo") & "" = "", String.Empty, Request("cercatipo"))

            TableRow.Cells.Add(TableCell)

            ' TD CAUSALE DOCUMENTO
            TableCell = New TableCell

            ' True when no causale search box should be drawn. That happens when cercatipo is
            ' empty, or is one of 0, 2, 3, 8, 13, 14, 16, 17, 18, 19. For example, cercatipo=3
            ' gives true, so the cell is blank, while cercatipo=1 gives false, so the causale
            ' table for type 1 is looked up below.
            Dim v_tipologia_val As Boolean = (Request("cercatipo") & "").Trim() = "" _
                                            OrElse Not ((Request("cercatipo") & "").Trim() = String.Empty OrElse Not ((Request("cercatipo") & "").Trim() = 2 OrElse (Request("cercatipo") & "").Trim() = 3 OrElse (Request("cercatipo") & "").Trim() = 0 OrElse (Request("cercatipo") & "").Trim() = 14 OrElse (Request("cercatipo") & "").Trim() = 8 OrElse (Request("cercatipo") & "").Trim() = 13)) _
                                            OrElse (Request("cercatipo") & "").Trim() = 16 OrElse (Request("cercatipo") & "").Trim() = 17 _
                                            OrElse (Request("cercatipo") & "").Trim() = 18 OrElse (Request("cercatipo") & "").Trim() = 19

            If v_tipologia_val Then
                TableCell.Text = ""
            Else

                ' The causale lookup table depends on the selected type. An empty selection is
                ' parsed as 0.
                Dim CausaleTable As String = FunzioniStampe.recuperaTabellaCausaleDaTipologia(Integer.Parse(If(DropListStato.SelectedValue = "", 0, DropListStato.SelectedValue)))

                ' A type whose lookup returns an empty table name also gets no search box.
                ' GeneraUrl applies the same test, so it never reads a causale field that was not
                ' drawn.
                If CausaleTable <> "" Then

                    ' GeneraUrl reads ClientID_RicercaCausale_Hidden in the browser, so this popup
                    ' id and that element name must change together. Results open in the second
                    ' and third containers.
                    CercaPopUp = New PopUpRicerca.PopupRicerca(Login, "RicercaCausale", CausaleTable, Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                    CercaPopUp.Width = Unit.Percentage(98)
                    CercaPopUp.HeightWindow = 500
                    CercaPopUp.WidthWindow = 700
                    CercaPopUp.DescriptionField = "DESCRIZIONE"
                    CercaPopUp.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione

                    If (Request("cercacausale") & "").Trim() <> "" Then
                        CercaPopUp.Value = If(Request("cercacausale") Is Nothing, "", Request("cercacausale"))
                    End If
                    If DropListStato.SelectedValue = "" Then
                        CercaPopUp.Enable = False
                    End If

                    TableCell.Controls.Add(CercaPopUp)
                End If


            End If

            TableRow.Cells.Add(TableCell)

            ' TD  CERCA NAZIONE
            TableCell = New TableCell

            ' The nation filter sends a numeric key that TableBody passes through CLng.
            ' FiltraDitta is off, so nations are not restricted by company.
            CercaPopUp = New PopUpRicerca.PopupRicerca(Login, "RicercaNazione", "an_nazioni", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            CercaPopUp.Width = Unit.Percentage(98)
            CercaPopUp.HeightWindow = 500
            CercaPopUp.WidthWindow = 700
            CercaPopUp.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            CercaPopUp.FiltraDitta = False
            If (Request("cercanazione") & "").Trim() <> "" Then
                CercaPopUp.Value = If(Request("cercanazione") Is Nothing, "", Request("cercanazione"))
            End If

            TableCell.Controls.Add(CercaPopUp)
            TableRow.Cells.Add(TableCell)


            ' TD CERCA ELEMENTO
            TableCell = New TableCell

            ' The element popup shows code and company name (RAGIONE) from an_enti. The chosen
            ' code is matched exactly against ELEMENTO.
            CercaPopUp = New PopUpRicerca.PopupRicerca(Login, "RicercaElemento", "an_enti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            CercaPopUp.Width = Unit.Percentage(98)
            CercaPopUp.HeightWindow = 500
            CercaPopUp.WidthWindow = 700
            CercaPopUp.DescriptionField = "RAGIONE"
            CercaPopUp.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            If (Request("cercaelemento") & "").Trim() <> "" Then
                CercaPopUp.Value = If(Request("cercaelemento") Is Nothing, "", Request("cercaelemento"))
            End If

            TableCell.Controls.Add(CercaPopUp)
            TableRow.Cells.Add(TableCell)

            ' TD CERCA PRODOTTO
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                TableCell = New TableCell

                ' Shown only outside product management. In product management, GeneraUrl instead
                ' forwards the fixed cercaprodotto from the request, because this popup does not
                ' exist there.
                CercaPopUp = New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                CercaPopUp.Width = Unit.Percentage(98)
                CercaPopUp.HeightWindow = 500
                CercaPopUp.WidthWindow = 1200
                CercaPopUp.CodeField = "CODICE"
                CercaPopUp.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                If (Request("cercaprodotto") & "").Trim() <> "" Then
                    CercaPopUp.Value = If(Request("cercaprodotto") Is Nothing, "", Request("cercaprodotto"))
                End If

                TableCell.Controls.Add(CercaPopUp)
                TableRow.Cells.Add(TableCell)
            End If
            ' TD CERCA FORMATO
            TableCell = New TableCell

            ' No window size is set for the format popup, unlike the others. The chosen CODICE is
            ' matched exactly against FORMATO.
            CercaPopUp = New PopUpRicerca.PopupRicerca(Login, "RicercaFormato", "an_formatifoglio", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            CercaPopUp.Width = Unit.Percentage(98)
            CercaPopUp.CodeField = "CODICE"
            CercaPopUp.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            If (Request("cercaformato") & "").Trim() <> "" Then
                CercaPopUp.Value = Request("cercaformato")
            End If
            TableCell.Controls.Add(CercaPopUp)
            TableRow.Cells.Add(TableCell)


            ' TD CERCA STAMPANTE
            TableCell = New TableCell
            ' The printer popup uses CHIAVE as its code field, and that value is matched against
            ' the STAMPANTE column.
            CercaPopUp = New PopUpRicerca.PopupRicerca(Login, "RicercaStampante", "an_stampanti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            CercaPopUp.Width = Unit.Percentage(98)
            CercaPopUp.HeightWindow = 500
            CercaPopUp.WidthWindow = 1200
            CercaPopUp.CodeField = "CHIAVE"
            CercaPopUp.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            If (Request("cercastampante") & "").Trim() <> "" Then
                CercaPopUp.Value = If(Request("cercastampante") Is Nothing, "", Request("cercastampante"))
            End If
            TableCell.Controls.Add(CercaPopUp)
            TableRow.Cells.Add(TableCell)

            ' TD CERCA MODALITA COPIE
            TableCell = New TableCell

            ' The values come from Stampa_ModCopie, so the filter compares MODCOPIE with the same
            ' numbers that the grid's copy-mode column decodes.
            DropListStato = New DropDownList
            DropListStato.ID = "DropCercaModCopie"
            DropListStato.Width = Unit.Percentage(90)
            DropListStato.Items.Add(New ListItem(String.Empty, String.Empty))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("nessuno"), Language.Item("nessuno"), "nessuno"), Stampa_ModCopie.nessuna_modalita_di_copia))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("perpezzo"), Language.Item("perpezzo"), "perpezzo"), Stampa_ModCopie.per_pezzo))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("perimballo"), Language.Item("perimballo"), "perimballo"), Stampa_ModCopie.per_imballo))
            TableCell.Controls.Add(DropListStato)
            DropListStato.SelectedValue = If(Request("cercacopie") & "" = "", String.Empty, Request("cercacopie"))

            TableRow.Cells.Add(TableCell)

            ' TD CERCA SOVRASCRIVI
            TableCell = New TableCell

            ' The values are the FunzioniStampe.SovrascriviDefault members that TableBody compares
            ' SOVRASCRIVI against, both in the filter and when decoding each row.
            DropListStato = New DropDownList
            DropListStato.ID = "DropCercaSovrascrivi"
            DropListStato.Width = Unit.Percentage(90)
            DropListStato.Items.Add(New ListItem(String.Empty, String.Empty))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("usadefault"), Language.Item("usadefault"), "usadefault"), FunzioniStampe.SovrascriviDefault.usa_default))
            DropListStato.Items.Add(New ListItem(If(Language.ContainsKey("sovrascrivi"), Language.Item("sovrascrivi"), "sovrascrivi"), FunzioniStampe.SovrascriviDefault.sovrascrivi))
            TableCell.Controls.Add(DropListStato)
            DropListStato.SelectedValue = If(Request("cercasovrascrivi") & "" = "", String.Empty, Request("cercasovrascrivi"))

            TableRow.Cells.Add(TableCell)

            ' TD CERCA UTENTE
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                TableCell = New TableCell
                ' The user popup reads an_utenti through Login.DBString, not the company database,
                ' and shows first and last name joined. The same source is used for the user
                ' column in TableBody.
                CercaPopUp = New PopUpRicerca.PopupRicerca(Login, "RicercaUtente", "an_utenti", Request("container2"), Login.DBString, Application, Request("container3"), False, Nothing)
                CercaPopUp.Width = Unit.Percentage(98)
                CercaPopUp.HeightWindow = 500
                CercaPopUp.WidthWindow = 700
                CercaPopUp.DescriptionField = "CONCAT(NOME,' ',COGNOME)"
                CercaPopUp.CodeField = "CODICE"
                If (Request("cercautente") & "").Trim() <> "" Then
                    CercaPopUp.Value = If(Request("cercautente") Is Nothing, "", Request("cercautente"))
                End If
                CercaPopUp.FiltraDitta = False
                TableCell.Controls.Add(CercaPopUp)
                TableRow.Cells.Add(TableCell)
            End If

            ' TD TASTO CERCA
            TableCell = New TableCell()
            TableCell.VerticalAlign = VerticalAlign.Top
            TableCell.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonSearchStato As New HtmlInputButton
            ' The KeyboardManager created in StampaCorpo binds Enter to this id. The search title
            ' below indexes the dictionary directly, so the search key must exist.
            ButtonSearchStato.ID = "ButtonCerca"
            ButtonSearchStato.Attributes.Add("Class", "ButtonSearch")
            ButtonSearchStato.Attributes.Add("Title", Language("search"))
            ' Clicking search reloads the grid in the first container with the current
            ' browser-side filter values collected by GeneraUrl.
            ButtonSearchStato.Attributes.Add("OnClick", "AjaxExecute('" & v_script & "','" & ParametroScript("container1") & "','POST');")
            TableCell.Controls.Add(ButtonSearchStato)

            TableRow.Cells.Add(TableCell)

            TabellaHeader.Rows.Add(TableRow)

            ' If an exception occurs, the function returns Nothing, and StampaCorpo assigns that
            ' to the scroll table header.
            Return TabellaHeader
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the sort arrow for one column. Its click requests the opposite direction when the
    ''' column is already the sort column, and descending otherwise. The CSS class shows whether the
    ''' column is active and which way it points.
    ''' </summary>
    Private Function StampaTabella_HerderRow_ButtonOrdinamento(ByVal Colonna As String) As HtmlInputButton
        Try
            Dim Button_Ord As New HtmlInputButton
            Dim v_script As String = "app=" & ParametroScript("app")
            v_script &= "&page=" & ParametroScript("page")
            ' The current azione is resent, so a sort issued after a paging action repeats that
            ' action. Paging values are not passed, though, so the page starts again from
            ' InizializzaValori's default of 1.
            v_script &= "&azione=" & ParametroScript("azione")

            Call GeneraUrl(v_script, True, False, False, True)

            ' For example, with Ord_Dettaglio=STATO and Ord_Verso=crescente, the STATO button
            ' shows an active up arrow and requests decrescente. Every other column shows an
            ' inactive down arrow. A direction other than the two words leaves the active button
            ' without a click handler or class.
            If Colonna = Ord_Dettaglio Then
                If Ord_Verso.ToLower() = "crescente" Then
                    v_script &= "&orddettaglio=" & Colonna
                    v_script &= "&ordverso=decrescente"
                    Button_Ord.Attributes.Add("onclick", "AjaxExecute('" & v_script & "','" & ParametroScript("container1") & "','POST');")

                    Button_Ord.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower() = "decrescente" Then
                    v_script &= "&orddettaglio=" & Colonna
                    v_script &= "&ordverso=crescente"
                    Button_Ord.Attributes.Add("onclick", "AjaxExecute('" & v_script & "','" & ParametroScript("container1") & "','POST');")

                    Button_Ord.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else
                v_script &= "&orddettaglio=" & Colonna
                v_script &= "&ordverso=decrescente"
                Button_Ord.Attributes.Add("onclick", "AjaxExecute('" & v_script & "','" & ParametroScript("container1") & "','POST');")

                Button_Ord.Attributes.Add("class", "ButtonNotActiveDownArrow")
            End If
            Return Button_Ord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid body: composes the WHERE clause from the search parameters, counts matching
    ''' rows to set TotalPage, fetches one sorted page, and renders one table row per record with
    ''' lookups for descriptions plus the action menu cell.
    ''' </summary>
    Private Function TableBody(ByRef DBData As OdbcConnection) As Table

        Try

            Dim TabellaBody As New Table
            TabellaBody.CellPadding = 0
            TabellaBody.CellSpacing = 0
            TabellaBody.CssClass = "CoolGridSmall"

            Dim RowBody As TableRow = Nothing
            Dim CellBody As TableCell = Nothing
            Dim v_nazione As String = ""

            Dim sql As String = "SELECT * FROM pw_config_xstampa "
            ' Rows with no company, or with the current login company, are visible. Configurations
            ' with an empty DITTA therefore show for every company.
            Dim where As String = "WHERE (DITTA IS NULL OR DITTA='' OR DITTA = '" & Login.Azienda & "') "

            ' Maps the status dropdown to the stored codes: active is an empty STATO, suspended is
            ' S, and cancelled is A. Any other value adds no status condition.
            Select Case (Request("cercastato") & "").Trim
                Case "attivo"
                    where &= " AND STATO=''"
                Case "sospeso"
                    where &= " AND STATO='S'"
                Case "annullato"
                    where &= " AND STATO='A'"
            End Select

            ' The type is inserted unquoted, so it is compared as a number after passing through
            ' Utility.ValidateString.
            If Request("cercatipo") & "" <> "" Then
                where &= " AND TIPOLOGIA=" & Utility.ValidateString(Request("cercatipo") & "", MatchType.StartString)
            End If

            ' In product management, asset rows (type 14) are always excluded, whatever type is
            ' selected.
            If (Request("origine") & "").Trim() = "GestioneProdotti" Then
                where &= " AND TIPOLOGIA<>14" 'Oltre a togliere vecchio check tolgo cespite perchè troppa specificità 
            End If

            ' The causale filter is a contains match. For example, AB also finds XABY.
            If Request("cercacausale") & "" <> "" Then
                where &= " AND CAUSALE LIKE '%" & Utility.ValidateString(Request("cercacausale") & "", MatchType.StartString) & "%'"
            End If

            ' The nation value must be numeric. CLng throws on anything else, and the catch
            ' returns Nothing for the whole body.
            If Request("cercanazione") & "" <> "" Then
                where &= " AND NAZIONE=" & CLng(Request("cercanazione"))
            End If

            If Request("cercaelemento") & "" <> "" Then
                where &= " AND ELEMENTO='" & Utility.ValidateString(Request("cercaelemento") & "", MatchType.StartString) & "'"
            End If

            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                If Request("cercaprodotto") & "" <> "" Then
                    where &= " AND PRODOTTO='" & Utility.ValidateString(Request("cercaprodotto") & "", MatchType.StartString) & "'"
                End If
            Else
                ' In product management, rows with no product are kept alongside rows for the
                ' given product, so generic configurations stay listed for every product.
                If Request("cercaprodotto") & "" <> "" Then
                    where &= " AND (PRODOTTO='' OR PRODOTTO='" & Utility.ValidateString(Request("cercaprodotto") & "", MatchType.StartString) & "')"
                End If
            End If

            If Request("cercacopie") & "" <> "" Then
                where &= " AND MODCOPIE=" & Utility.ValidateString(Request("cercacopie") & "", MatchType.StartString)
            End If

            If Request("cercasovrascrivi") & "" <> "" Then
                where &= " AND SOVRASCRIVI=" & Utility.ValidateString(Request("cercasovrascrivi") & "", MatchType.StartString)
            End If


            If Request("cercaformato") & "" <> "" Then
                where &= " AND FORMATO='" & Utility.ValidateString(Request("cercaformato") & "", MatchType.StartString) & "'"
            End If

            If Request("cercastampante") & "" <> "" Then
                where &= " AND STAMPANTE = '" & Utility.ValidateString(Request("cercastampante") & "", MatchType.StartString) & "'"
            End If

            ' The user code is trimmed, stripped of backslashes, and has single quotes doubled
            ' before being placed inside the quoted literal. In product management, rows with no
            ' user are kept as well.
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                If (Request("cercautente") & "").Trim() <> "" Then
                    where &= " AND UTENTE='" & (Request("cercautente") & "").Trim().Replace("\", "").Replace("'", "''") & "'"
                End If
            Else
                If (Request("cercautente") & "").Trim() <> "" Then
                    where &= " AND (UTENTE='' OR UTENTE='" & (Request("cercautente") & "").Trim().Replace("\", "").Replace("'", "''") & "')"
                End If
            End If

            sql &= where

            ' Calcolo in totale dei record con la select senza limit
            If Request("orddettaglio") & "" <> "" Then

                ' Only the listed column names may reach ORDER BY. Anything else, in any case,
                ' becomes CHIAVE. For example, orddettaglio=stato is upper-cased and accepted as
                ' STATO.
                Dim ColonnaOrdinamento As String = (Request("orddettaglio") & "").Trim().ToUpperInvariant()
                If Array.IndexOf(New String() {"CHIAVE", "STATO", "TIPOLOGIA", "CAUSALE", "NAZIONE", "ELEMENTO", "PRODOTTO", "FORMATO", "STAMPANTE", "MODCOPIE", "SOVRASCRIVI", "UTENTE"}, ColonnaOrdinamento) < 0 Then
                    ColonnaOrdinamento = "CHIAVE"
                End If

                sql &= " ORDER BY " & ColonnaOrdinamento

                ' Descending is used for decrescente or a blank direction, and ascending for
                ' anything else. A missing orddettaglio always sorts CHIAVE descending.
                If Request("ordverso") & "" = "decrescente" OrElse (Request("ordverso") & "").Trim() = "" Then
                    sql &= " DESC "
                Else
                    sql &= " ASC "
                End If
            Else
                sql &= " ORDER BY CHIAVE DESC"
            End If


            ' A non-numeric RIGHEPERPAGINA value would fail the implicit conversion here. Because
            ' the page count divides by this value, it must be positive.
            If ListaFunzioni.ContainsKey("RIGHEPERPAGINA") AndAlso (ListaFunzioni("RIGHEPERPAGINA") & "").Trim() <> "" Then
                NumeroRighePerPagina = ListaFunzioni("RIGHEPERPAGINA")
            Else
                NumeroRighePerPagina = 20
            End If

            ' The offset is (page − 1) × rows. For example, page 3 at 20 rows per page gives LIMIT
            ' 40,20. Database types not listed get no paging clause and return every matching row.
            Select Case Login.DBType
                Case DBType.MySql
                    If ActualPage > 0 Then
                        sql &= " LIMIT " & (ActualPage * NumeroRighePerPagina - NumeroRighePerPagina) & "," & NumeroRighePerPagina
                    Else
                        sql &= " LIMIT 0," & NumeroRighePerPagina
                    End If
                ' SQL Server's OFFSET…FETCH requires an ORDER BY, which the code above always
                ' appends. For example, page 3 at 20 rows gives OFFSET 40 ROWS FETCH NEXT 20 ROWS
                ' ONLY.
                Case DBType.Sql2000, DBType.Sql2007
                    If ActualPage > 0 Then
                        sql &= " OFFSET " & (ActualPage * NumeroRighePerPagina - NumeroRighePerPagina) & " ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    Else
                        sql &= " OFFSET 0 ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    End If
            End Select

            ' COnteggio totale righe

            Dim cmd As New OdbcCommand("SELECT COUNT(*) FROM pw_config_xstampa " & where, DBData)
            ' The count uses the same WHERE clause without ORDER BY or paging, so it covers all
            ' matching rows, not just the current page.
            Dim RecordCount As Integer = Long.Parse(cmd.ExecuteScalar())

            ' Rounded up. For example, 45 rows at 20 per page gives 2.25, which becomes 3 pages,
            ' and 0 rows gives 0 pages. This value feeds the pager and every URL built after this
            ' point.
            TotalPage = Math.Ceiling(RecordCount / NumeroRighePerPagina)

            Dim DA As New Odbc.OdbcDataAdapter(sql, DBData)
            Dim DT As New DataTable

            ' Only the current page of rows is loaded. The lookups below run once per displayed
            ' row, on the same open connection.
            DA.Fill(DT)

            Dim Righe As IEnumerator = DT.Rows.GetEnumerator()
            While Righe.MoveNext()
                RowBody = New TableRow()

                ' Suspended and cancelled rows are greyed. Their status light below shows which of
                ' the two they are.
                If (Righe.Current("STATO") & "").Trim = "A" OrElse (Righe.Current("STATO") & "").Trim = "S" Then
                    RowBody.CssClass = "GrayRow"
                End If

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''' CELLA STATO '''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''          
                CellBody = New TableCell
                CellBody.Width = Unit.Percentage(4)
                CellBody.HorizontalAlign = HorizontalAlign.Center

                Dim ButtonStato As New HtmlGenericControl("DIV")

                ' A red light marks A, yellow marks S, and green marks an empty status. Any other
                ' value leaves the DIV without a class.
                Select Case (Righe.Current("STATO") & "").Trim
                    Case "A" : ButtonStato.Attributes.Add("Class", "ButtonRedLight")
                    Case "S" : ButtonStato.Attributes.Add("Class", "ButtonYellowLight")
                    Case "" : ButtonStato.Attributes.Add("Class", "ButtonGreenLight")
                End Select
                CellBody.Controls.Add(ButtonStato)
                RowBody.Cells.Add(CellBody)


                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA TIPOLOGIA ''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''         
                CellBody = New TableCell
                CellBody.Width = Unit.Percentage(8)
                CellBody.HorizontalAlign = HorizontalAlign.Left
                CellBody.CssClass = "textTruncate"
                ' This is reset to 0 for each row. If TIPOLOGIA is empty or not numeric, the
                ' causale lookup below uses type 0.
                Dim TipologiaRiga As Integer = 0
                ' Only values matching a FunzioniStampe.Tipologia member get a caption. A numeric
                ' value outside the list leaves the cell empty.
                If Righe.Current("TIPOLOGIA") & "" <> "" AndAlso Integer.TryParse(Righe.Current("TIPOLOGIA") & "", TipologiaRiga) Then
                    Select Case TipologiaRiga
                        Case FunzioniStampe.Tipologia.Generica
                            CellBody.Text = If(Language.ContainsKey("generica"), Language.Item("generica"), "generica")

                        Case FunzioniStampe.Tipologia.DDT_FORNITORE_IN_ENTRATA
                            CellBody.Text = If(Language.ContainsKey("ddtfornitore"), Language.Item("ddtfornitore"), "ddtfornitore")

                        Case FunzioniStampe.Tipologia.PRODUZIONE_INTERNA
                            CellBody.Text = If(Language.ContainsKey("produzioneinterna"), Language.Item("produzioneinterna"), "produzioneinterna")

                        Case FunzioniStampe.Tipologia.ORDINE_DI_PRODUZIONE
                            CellBody.Text = If(Language.ContainsKey("ordineproduzione"), Language.Item("ordineproduzione"), "ordineproduzione")

                        Case FunzioniStampe.Tipologia.ORDINE_TERZISTA
                            CellBody.Text = If(Language.ContainsKey("ordineterzista"), Language.Item("ordineterzista"), "ordineterzista")
                        Case FunzioniStampe.Tipologia.ORDINE_DI_ACQUISTO
                            CellBody.Text = If(Language.ContainsKey("ordineacquisto"), Language.Item("ordineacquisto"), "ordineacquisto")

                        Case FunzioniStampe.Tipologia.ALLESTIMENTO

                            CellBody.Text = If(Language.ContainsKey("docallestimento"), Language.Item("docallestimento"), "docallestimento")


                        Case FunzioniStampe.Tipologia.DDT_CLIENTE_ENTRATA

                            CellBody.Text = If(Language.ContainsKey("docddtven"), Language.Item("docddtven"), "docddtven")


                        Case FunzioniStampe.Tipologia.Documento_Ordine_Ricezione

                            CellBody.Text = If(Language.ContainsKey("docordter"), Language.Item("docordter"), "docordter")

                        Case FunzioniStampe.Tipologia.Documento_Fatture

                            CellBody.Text = If(Language.ContainsKey("docfatven"), Language.Item("docfatven"), "docfatven")

                        Case FunzioniStampe.Tipologia.ETICHETTA_VETTORE
                            CellBody.Text = If(Language.ContainsKey("etichvettore"), Language.Item("etichvettore"), "etichvettore")

                        Case FunzioniStampe.Tipologia.UBICAZIONI

                            CellBody.Text = If(Language.ContainsKey("ubicazioni"), Language.Item("ubicazioni"), "ubicazioni")

                        Case FunzioniStampe.Tipologia.ETICHETTA_PACKING_LIST

                            CellBody.Text = If(Language.ContainsKey("etichpklist"), Language.Item("etichpklist"), "etichpklist")
                        Case FunzioniStampe.Tipologia.TRASPORTO_MERCI
                            CellBody.Text = If(Language.ContainsKey("trasportomerci"), Language.Item("trasportomerci"), "trasportomerci")
                        Case FunzioniStampe.Tipologia.CESPITE
                            CellBody.Text = If(Language.ContainsKey("cespite"), Language.Item("cespite"), "cespite")

                        Case FunzioniStampe.Tipologia.DOCUMENTO_GENERICO_RESO
                            CellBody.Text = If(Language.ContainsKey("prelddtven"), Language.Item("prelddtven"), "prelddtven")
                        Case FunzioniStampe.Tipologia.ETICHETTA_OSPITE
                            CellBody.Text = If(Language.ContainsKey("etichettaospite"), Language.Item("etichettaospite"), "etichettaospite")
                        Case FunzioniStampe.Tipologia.RECLAMO
                            CellBody.Text = If(Language.ContainsKey("etichettareclamo"), Language.Item("etichettareclamo"), "etichettareclamo")
                        Case FunzioniStampe.Tipologia.TAVOLA_PRODOTTO
                            CellBody.Text = If(Language.ContainsKey("tavolaprodotto"), Language.Item("tavolaprodotto"), "tavolaprodotto")
                        Case FunzioniStampe.Tipologia.DISTINTA_ORDINE_PRODUZIONE
                            CellBody.Text = If(Language.ContainsKey("distintaordineproduzione"), Language.Item("distintaordineproduzione"), "distintaordineproduzione")
                    End Select

                    CellBody.ToolTip = CellBody.Text
                End If
                RowBody.Cells.Add(CellBody)

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA CAUSALE ''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''         
                CellBody = New TableCell
                CellBody.Width = Unit.Percentage(7)
                CellBody.HorizontalAlign = HorizontalAlign.Left
                CellBody.CssClass = "textTruncate"
                ' The causale's lookup table depends on this row's type. The cell then shows the
                ' code and the description found in that table.
                If (Righe.Current("CAUSALE") & "").Trim <> "" Then
                    ' recupero tabellaCausale
                    Dim TabellaCausale As String = FunzioniStampe.recuperaTabellaCausaleDaTipologia(TipologiaRiga)
                    If TabellaCausale <> "" Then
                        CellBody.Text = (Righe.Current("CAUSALE") & "").Trim & " - " & Utility.GetCodeValue(DBData, TabellaCausale, (Righe.Current("CAUSALE") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                        CellBody.ToolTip = CellBody.Text
                    Else
                        ' A type with no causale table still shows a blank cell, so the row keeps
                        ' its column layout.
                        CellBody.Text = "&nbsp;"
                    End If
                End If

                RowBody.Cells.Add(CellBody)

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''' CELLA NAZIONE '''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''         
                CellBody = New TableCell
                CellBody.Width = Unit.Percentage(8)
                CellBody.HorizontalAlign = HorizontalAlign.Left
                CellBody.CssClass = "textTruncate"
                ' Only a positive nation key is looked up in an_nazioni, and only its description
                ' is shown.
                If Righe.Current("NAZIONE") > 0 Then
                    v_nazione = Utility.GetCodeValue(DBData, "an_nazioni", Righe.Current("NAZIONE"), "CODICE", "DESCRIZIONE", False, Nothing, "", -1)
                    CellBody.Text = v_nazione
                    CellBody.ToolTip = v_nazione
                End If
                RowBody.Cells.Add(CellBody)

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA ELEMENTO '''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''         
                CellBody = New TableCell
                If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                    CellBody.Width = Unit.Percentage(15)
                Else
                    CellBody.Width = Unit.Percentage(20)
                End If
                CellBody.HorizontalAlign = HorizontalAlign.Left
                CellBody.CssClass = "textTruncate LinkCell"
                If (Righe.Current("ELEMENTO") & "").Trim <> "" Then
                    ' The cell shows the code and the company name from an_enti. The tooltip
                    ' repeats the same lookup.
                    CellBody.Text = (Righe.Current("ELEMENTO") & "").Trim & " - " & (Utility.GetCodeValue(DBData, "an_enti", (Righe.Current("ELEMENTO") & "").Trim, "CODICE", "RAGIONE", True, Nothing, "", -1))

                    CellBody.ToolTip = (Righe.Current("ELEMENTO") & "").Trim & " - " & Utility.GetCodeValue(DBData, "an_enti", (Righe.Current("ELEMENTO") & "").Trim, "CODICE", "RAGIONE", True, Nothing, "", -1)

                    ' Double-clicking opens the element's record in the GestioneElementi app as a
                    ' new tab, in view mode.
                    CellBody.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & Righe.Current("ELEMENTO") & "&modalitascheda=visualizza", ""))

                End If
                RowBody.Cells.Add(CellBody)

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA PRODOTTO '''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                    CellBody = New TableCell
                    CellBody.Width = Unit.Percentage(15)
                    CellBody.HorizontalAlign = HorizontalAlign.Left
                    CellBody.CssClass = "textTruncate LinkCell"
                    If (Righe.Current("PRODOTTO") & "").Trim <> "" AndAlso (TipologiaRiga <> FunzioniStampe.Tipologia.ORDINE_DI_PRODUZIONE OrElse Not TipologiaRiga = FunzioniStampe.Tipologia.PRODUZIONE_INTERNA) Then
                        CellBody.Text = (Righe.Current("PRODOTTO") & "").Trim & " - " & (Utility.GetCodeValue(DBData, "an_prod", (Righe.Current("PRODOTTO") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1))

                        CellBody.ToolTip = (Righe.Current("PRODOTTO") & "").Trim & " - " & Utility.GetCodeValue(DBData, "an_prod", (Righe.Current("PRODOTTO") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)

                        CellBody.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & Righe.Current("PRODOTTO") & "&modalitascheda=visualizza", ""))
                    End If
                    RowBody.Cells.Add(CellBody)
                End If
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA FORMATO ''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''         
                CellBody = New TableCell
                If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                    CellBody.Width = Unit.Percentage(16)
                Else 'If GestioneProdotti
                    CellBody.Width = Unit.Percentage(21)
                End If

                CellBody.HorizontalAlign = HorizontalAlign.Left
                CellBody.CssClass = "textTruncate"
                ' The format and printer are shown as their raw stored codes, with no description
                ' lookup.
                If (Righe.Current("FORMATO") & "").Trim <> "" Then

                    CellBody.Text = (Righe.Current("FORMATO") & "").Trim
                    CellBody.ToolTip = (Righe.Current("FORMATO") & "").Trim
                End If
                RowBody.Cells.Add(CellBody)

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA STAMPANTE '''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''         
                CellBody = New TableCell
                If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                    CellBody.Width = Unit.Percentage(8)
                Else
                    CellBody.Width = Unit.Percentage(13)
                End If
                CellBody.HorizontalAlign = HorizontalAlign.Left
                CellBody.CssClass = "textTruncate"
                If (Righe.Current("STAMPANTE") & "").Trim <> "" Then

                    CellBody.Text = (Righe.Current("STAMPANTE") & "").Trim
                    CellBody.ToolTip = (Righe.Current("STAMPANTE") & "").Trim

                End If
                RowBody.Cells.Add(CellBody)

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA MODALITA COPIE '''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''         
                CellBody = New TableCell
                CellBody.Width = Unit.Percentage(6)
                CellBody.HorizontalAlign = HorizontalAlign.Center
                CellBody.CssClass = "textTruncate"
                ' TipologiaRiga is reused as the parse target here, so from this point it holds
                ' the copy mode, not the type. A failed parse sets it to 0.
                If (Righe.Current("MODCOPIE") & "").Trim <> "" AndAlso Integer.TryParse((Righe.Current("MODCOPIE") & "").Trim, TipologiaRiga) Then
                    Select Case TipologiaRiga
                        Case Stampa_ModCopie.nessuna_modalita_di_copia
                            CellBody.Text = If(Language.ContainsKey("nessuno"), Language.Item("nessuno"), "nessuno")

                        Case Stampa_ModCopie.per_pezzo
                            CellBody.Text = If(Language.ContainsKey("perpezzo"), Language.Item("perpezzo"), "perpezzo")

                        Case Stampa_ModCopie.per_imballo
                            CellBody.Text = If(Language.ContainsKey("perimballo"), Language.Item("perimballo"), "perimballo")
                    End Select
                    CellBody.ToolTip = CellBody.Text
                End If
                RowBody.Cells.Add(CellBody)

                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA SOVRASCRIVI ''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''         
                CellBody = New TableCell
                CellBody.Width = Unit.Percentage(6)
                CellBody.HorizontalAlign = HorizontalAlign.Center
                CellBody.CssClass = "textTruncate"
                If (Righe.Current("SOVRASCRIVI") & "").Trim <> "" Then
                    ' The stored text is compared with the SovrascriviDefault members. Unmatched
                    ' values leave the text empty but still set the tooltip.
                    Select Case (Righe.Current("SOVRASCRIVI") & "").Trim
                        Case FunzioniStampe.SovrascriviDefault.usa_default
                            CellBody.Text = If(Language.ContainsKey("usadefault"), Language.Item("usadefault"), "usadefault")

                        Case FunzioniStampe.SovrascriviDefault.sovrascrivi
                            CellBody.Text = If(Language.ContainsKey("sovrascrivi"), Language.Item("sovrascrivi"), "sovrascrivi")

                    End Select
                    CellBody.ToolTip = CellBody.Text
                End If
                RowBody.Cells.Add(CellBody)
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''' CELLA UTENTE '''''''''''''''''''''''''''''''''''''''''
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                    CellBody = New TableCell
                    CellBody.Width = Unit.Percentage(5)
                    CellBody.HorizontalAlign = HorizontalAlign.Left
                    CellBody.CssClass = "textTruncate"
                    If (Righe.Current("UTENTE") & "").Trim <> "" Then
                        ' The user description is read through the Login.DBString connection
                        ' string, not the open company connection, because an_utenti is queried
                        ' there in the header popup too.
                        CellBody.Text = (Righe.Current("UTENTE") & "").Trim & " - " & Utility.GetCodeValue(Login.DBString, "an_utenti", (Righe.Current("UTENTE") & "").Trim, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "")

                        CellBody.ToolTip = (Righe.Current("UTENTE") & "").Trim & " - " & Utility.GetCodeValue(Login.DBString, "an_utenti", (Righe.Current("UTENTE") & "").Trim, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "")
                    End If
                    RowBody.Cells.Add(CellBody)
                End If

                ' creazione menù al click, in questo caso cascade

                TableBody_CascadeMenu(DBData, RowBody, Righe)

                TabellaBody.Rows.Add(RowBody)

            End While

            Return TabellaBody

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Appends the last cell of a row: a button that opens a per-row cascade menu. Outside product
    ''' management, the menu offers edit and cancel for active rows, or restore and delete for the
    ''' others. In product management, it offers only printing, for active generic configurations.
    ''' </summary>
    Private Sub TableBody_CascadeMenu(ByRef DBData As OdbcConnection, ByRef Row As TableRow,
                                          ByVal RigheDati As IEnumerator)
        Try
            Dim Cell As New TableCell
            Cell.Width = Unit.Percentage(2)
            Cell.HorizontalAlign = HorizontalAlign.Center

            Dim ButtonMenu As New HtmlInputButton
            ' The button and menu ids are built from CHIAVE, so CHIAVE must be distinct among
            ' displayed rows to keep the ids unique.
            ButtonMenu.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
            ButtonMenu.Attributes.Add("class", "ButtonDownload")

            Dim TitleMenu As String = ""
            If Language.ContainsKey("azioni") Then
                TitleMenu = Language.Item("azioni")
            Else
                TitleMenu = "azioni"
            End If

            Dim Menu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True,
                                                             False, TitleMenu, 0)
            Dim url As String = ""

            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                ' Only rows with an empty STATO (active) can be edited or cancelled. Each action
                ' posts to page 2 with the row's CHIAVE and the grid's full state.
                If (RigheDati.Current("STATO") & "").Trim = "" Then
                    url = "app=" & ParametroScript("app")
                    url &= "&page=2"
                    url &= "&azione=modificaconfig"
                    url &= "&chiave=" & RigheDati.Current("CHIAVE")
                    Call GeneraUrl(url, True, True, True, True)

                    If Language.ContainsKey("modificaconfig") Then
                        TitleMenu = Language.Item("modificaconfig")
                    Else
                        TitleMenu = "modificaconfig"
                    End If
                    Menu.AddButton("AjaxExecute('" & url & "','" & ParametroScript("container2") & "','POST');", "ButtonModify",
                                   TitleMenu, ControlliGrafici.CascadeMenu.Direzione.Destra)

                    url = "app=" & ParametroScript("app")
                    url &= "&page=2"
                    url &= "&azione=annullaconfig"
                    url &= "&chiave=" & RigheDati.Current("CHIAVE")
                    Call GeneraUrl(url, True, True, True, True)

                    If Language.ContainsKey("annullaconfig") Then
                        TitleMenu = Language.Item("annullaconfig")
                    Else
                        TitleMenu = "annullaconfig"
                    End If

                    Menu.AddButton("AjaxExecute('" & url & "','" & ParametroScript("container2") & "','POST');", "ButtonDelete",
                                   TitleMenu, ControlliGrafici.CascadeMenu.Direzione.Destra)

                Else
                    url = "app=" & ParametroScript("app")
                    url &= "&page=2"
                    url &= "&azione=ripristinaconfig"
                    url &= "&chiave=" & RigheDati.Current("CHIAVE")
                    Call GeneraUrl(url, True, True, True, True)

                    If Language.ContainsKey("ripristinaconfig") Then
                        TitleMenu = Language.Item("ripristinaconfig")
                    Else
                        TitleMenu = "ripristinaconfig"
                    End If
                    Menu.AddButton("AjaxExecute('" & url & "','" & ParametroScript("container2") & "','POST');", "ButtonRestore",
                                   TitleMenu, ControlliGrafici.CascadeMenu.Direzione.Destra)

                    url = "app=" & ParametroScript("app")
                    url &= "&page=2"
                    url &= "&azione=eliminaconfig"
                    url &= "&chiave=" & RigheDati.Current("CHIAVE")
                    Call GeneraUrl(url, True, True, True, True)

                    If Language.ContainsKey("eliminaconfig") Then
                        TitleMenu = Language.Item("eliminaconfig")
                    Else
                        TitleMenu = "eliminaconfig"
                    End If
                    Menu.AddButton("AjaxExecute('" & url & "','" & ParametroScript("container2") & "','POST');", "ButtonDelete",
                                   TitleMenu, ControlliGrafici.CascadeMenu.Direzione.Destra)

                End If

            Else
                ' In product management, only active rows of the Generica type get a print entry.
                ' For other rows the menu is added with no items.
                If RigheDati.Current("TIPOLOGIA") & "" <> "" AndAlso RigheDati.Current("TIPOLOGIA") & "" = FunzioniStampe.Tipologia.Generica Then
                    If (RigheDati.Current("STATO") & "").trim = "" Then
                        url = "app=" & ParametroScript("app")
                        url &= "&page=2"
                        url &= "&azione=stampaetichetta_esterna"
                        ' The print request carries the row key, the fixed product code from the
                        ' request, and programma=GestioneProdotti.
                        url &= "&chiaveriga=" & RigheDati.Current("CHIAVE")
                        url &= "&codprodotto=" & ParametroScript("cercaprodotto")
                        url &= "&programma=GestioneProdotti"

                        ' Quality parameters are read for the product being managed. A found
                        ' record (Chiave greater than 0) with traceability or incoming inspection
                        ' adds tracciabile=true, and anything else adds checkfittizio=true.
                        Dim param_quality As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, Request("cercaprodotto"))
                        If param_quality.Chiave > 0 AndAlso (param_quality.Tracciabilita OrElse param_quality.controllaIngresso) Then
                            url &= "&tracciabile=true"
                        Else
                            url &= "&checkfittizio=true"
                        End If

                        Call GeneraUrl(url, True, True, True, True)

                        If Language.ContainsKey("printconfig") Then
                            TitleMenu = Language.Item("printconfig")
                        Else
                            TitleMenu = "printconfig"
                        End If
                        Menu.AddButton("AjaxExecute('" & url & "','" & ParametroScript("container2") & "','POST');", "ButtonPrinter",
                                       TitleMenu, ControlliGrafici.CascadeMenu.Direzione.Destra)
                    End If
                End If
            End If
            ' The menu is added to the control itself, not to the cell. It is attached to the
            ' row's button for left clicks.
            Me.Controls.Add(Menu)
            Menu.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Sinistra, False)

            Cell.Controls.Add(ButtonMenu)

            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the grid's state to a query string for an AjaxExecute call. The Container,
    ''' Paginazione, Ordinamento and Cerca flags select which groups are added, and origine is
    ''' always added. The result is only valid inside a single-quoted JavaScript string, because the
    ''' search values are spliced in as live browser expressions.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean, ByVal Paginazione As Boolean, ByVal Ordinamento As Boolean, ByVal Cerca As Boolean)
        ' The container client ids are forwarded, so the next response targets the same DIVs
        ' created by CreaContainer.
        If Container Then
            Url &= "&container1=" & ParametroScript("container1")
            Url &= "&container2=" & ParametroScript("container2")
            Url &= "&container3=" & ParametroScript("container3")
        End If

        ' The current field values are used. The toolbar is built before TableBody, so its URLs
        ' carry the TotalPage from the request, while the row menus and pager built after
        ' TableBody carry the recomputed count.
        If Paginazione Then
            Url &= "&actualpage=" & ActualPage
            Url &= "&totalpage=" & TotalPage
        End If

        If Ordinamento Then
            Url &= "&orddettaglio=" & System.Web.HttpUtility.JavaScriptStringEncode(Ord_Dettaglio)
            Url &= "&ordverso=" & System.Web.HttpUtility.JavaScriptStringEncode(Ord_Verso)
        End If
        If Cerca Then
            ' Each search value is inserted by closing the JavaScript literal with a quote,
            ' concatenating the element's current value read through $ with its client id, and
            ' reopening the literal. This is why callers must wrap the result in single quotes.
            Url &= "&cercastato='+ $('" & Me.ClientID & "_DropCercaStato').value +'"
            ' Must stay in step with the causale condition in TableHeader for the same request,
            ' plus the empty-table case. Only when the causale popup was actually drawn is its
            ' hidden field read. CInt is reached only for a non-empty type outside the listed
            ' codes.
            If (Request("cercatipo") & "").Trim() = "" _
                OrElse Not ((Request("cercatipo") & "").Trim() = "" OrElse Not ((Request("cercatipo") & "").Trim() = 2 OrElse
                                                            (Request("cercatipo") & "").Trim() = 3 OrElse
                                                            (Request("cercatipo") & "").Trim() = 0 OrElse
                                                            (Request("cercatipo") & "").Trim() = 14 OrElse
                                                            (Request("cercatipo") & "").Trim() = 8 OrElse
                                                            (Request("cercatipo") & "").Trim() = 13)) _
                OrElse (Request("cercatipo") & "").Trim() = 16 OrElse (Request("cercatipo") & "").Trim() = 17 _
                OrElse (Request("cercatipo") & "").Trim() = 18 OrElse (Request("cercatipo") & "").Trim() = 19 _
                OrElse FunzioniStampe.recuperaTabellaCausaleDaTipologia(CInt((Request("cercatipo") & "").Trim())) = "" Then
                ' nessuna ricerca per causale con questa tipologia
                ' (nor for a kind with no causale table: the header draws no causale box for it)
            Else
                Url &= "&cercacausale='+ $('" & Me.ClientID & "_RicercaCausale_Hidden').value +'"
            End If

            Url &= "&cercatipo='+ $('" & Me.ClientID & "_DropCercaTipo').value +'"
            Url &= "&cercaelemento='+ $('" & Me.ClientID & "_RicercaElemento_Hidden').value +'"
            Url &= "&cercanazione='+ $('" & Me.ClientID & "_RicercaNazione_Hidden').value +'"
            ' In product management, the product and user popups were not drawn, so their values
            ' are passed on as the fixed request values instead of being read from the page.
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                Url &= "&cercaprodotto='+ $('" & Me.ClientID & "_RicercaProdotto_Hidden').value +'"
            Else
                Url &= "&cercaprodotto=" & System.Web.HttpUtility.JavaScriptStringEncode((Request("cercaprodotto") & "").Trim())
            End If

            Url &= "&cercacopie='+ $('" & Me.ClientID & "_DropCercaModCopie').value +'"
            Url &= "&cercasovrascrivi='+ $('" & Me.ClientID & "_DropCercaSovrascrivi').value +'"
            Url &= "&cercaformato='+ $('" & Me.ClientID & "_RicercaFormato_Hidden').value +'"
            Url &= "&cercastampante='+ $('" & Me.ClientID & "_RicercaStampante_Hidden').value +'"
            If (Request("origine") & "").Trim() <> "GestioneProdotti" Then
                Url &= "&cercautente='+ $('" & Me.ClientID & "_RicercaUtente_Hidden').value +'"
            Else
                Url &= "&cercautente=" & System.Web.HttpUtility.JavaScriptStringEncode((Request("cercautente") & "").Trim())
            End If
        End If
        ' origine is always carried, so the product-management layout and filters persist through
        ' every reload and action.
        Url &= "&origine=" & ParametroScript("origine")
    End Sub

    ''' <summary>
    ''' Returns the named request value, or an empty string when it is missing, escaped so that
    ''' quotes and backslashes in it cannot end the surrounding single-quoted JavaScript literal.
    ''' </summary>
    Private Function ParametroScript(ByVal Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function

    ''' <summary>
    ''' Builds the pager: back arrow, page box showing the current page, of N total, a go button and
    ''' a forward arrow. Each control posts the grid's full state, with its own paging action, back
    ''' into the first container.
    ''' </summary>
    Private Function TableFooter() As Table

        '''''''''''''' PARAMETRIZZA TABELLA FOOTER '''''''''''''''

        Try
            Dim TabellaFooter As New Table
            TabellaFooter.CssClass = "FooterTable"
            TabellaFooter.Width = Unit.Percentage(100)
            TabellaFooter.CellSpacing = 0
            TabellaFooter.CellPadding = 0

            Dim TableRowFooter As New TableRow
            TableRowFooter.CssClass = "Pager"

            Dim TableCellFooter As New TableCell
            TableCellFooter.HorizontalAlign = HorizontalAlign.Center

            '''''''''''''' BOTTONE INDIETRO '''''''''''''''

            Dim ButtonFooter As New HtmlInputButton
            ButtonFooter.ID = "PageBackward"
            ButtonFooter.Attributes.Add("Class", "LeftArrow")
            If Language.ContainsKey("backward") Then
                ButtonFooter.Attributes.Add("Title", Language.Item("backward"))
            Else
                ButtonFooter.Attributes.Add("Title", "backward")
            End If

            Dim v_url As String = "app=" & ParametroScript("app")
            v_url &= "&page=" & ParametroScript("page")
            v_url &= "&azione=pagebackward"
            ' The current ActualPage and the recomputed TotalPage are sent, so PageBackward and
            ' PageForward on the next request work from the page being displayed now.
            Call GeneraUrl(v_url, True, True, True, True)

            ButtonFooter.Attributes.Add("onclick", "AjaxExecute('" & v_url & "','" & ParametroScript("container1") & "','POST');")
            TableCellFooter.Controls.Add(ButtonFooter)

            '''''''''''''' LABEL PAGINA X DI X '''''''''''''''

            Dim LabelPage As New Label
            LabelPage.CssClass = "Label"
            If Language.ContainsKey("page") Then
                LabelPage.Text = Language.Item("page")
            Else
                LabelPage.Text = "page"
            End If
            TableCellFooter.Controls.Add(LabelPage)

            Dim TextBoxPage As New TextBox
            TextBoxPage.CssClass = "InputPage"
            TextBoxPage.ID = "InputPage"
            ' The page box accepts up to 5 characters. PageGo strips non-decimal input and clamps
            ' the result into the valid range.
            TextBoxPage.MaxLength = 5
            TextBoxPage.Attributes.Add("Size", "5")
            TextBoxPage.Text = ActualPage.ToString
            TableCellFooter.Controls.Add(TextBoxPage)

            LabelPage = New Label
            LabelPage.CssClass = "Label"
            If Language.ContainsKey("of") Then
                LabelPage.Text = Language.Item("of")
            Else
                LabelPage.Text = "of"
            End If
            LabelPage.Text &= " " & TotalPage.ToString
            TableCellFooter.Controls.Add(LabelPage)

            '''''''''''''' BOTTONE VAI '''''''''''''''

            ButtonFooter = New HtmlInputButton
            ButtonFooter.Attributes.Add("Class", "ButtonGo")
            v_url = "app=" & ParametroScript("app")
            v_url &= "&page=" & ParametroScript("page")
            v_url &= "&azione=pagego"
            Call GeneraUrl(v_url, True, True, True, True)
            ' The typed page number is URI-encoded and read at click time from the element with id
            ' ClientID_InputPage, so the box's id must stay InputPage.
            v_url &= "&inputpage='+ encodeURIComponent(" & Me.ClientID & "_InputPage.value) + '"

            ButtonFooter.Attributes.Add("onclick", "AjaxExecute('" & v_url & "','" & ParametroScript("container1") & "','POST');")

            If Language.ContainsKey("go") Then
                ButtonFooter.Value = Language.Item("go")
            Else
                ButtonFooter.Value = "go"
            End If
            TableCellFooter.Controls.Add(ButtonFooter)

            '''''''''''''' BOTTONE AVANTI '''''''''''''''

            ButtonFooter = New HtmlInputButton
            ButtonFooter.ID = "PageForward"
            ButtonFooter.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                ButtonFooter.Attributes.Add("Title", Language.Item("forward"))
            Else
                ButtonFooter.Attributes.Add("Title", "forward")
            End If
            v_url = "app=" & ParametroScript("app")
            v_url &= "&page=" & ParametroScript("page")
            v_url &= "&azione=pageforward"
            Call GeneraUrl(v_url, True, True, True, True)

            ButtonFooter.Attributes.Add("onclick", "AjaxExecute('" & v_url & "','" & ParametroScript("container1") & "')")
            TableCellFooter.Controls.Add(ButtonFooter)


            TableRowFooter.Cells.Add(TableCellFooter)
            TabellaFooter.Rows.Add(TableRowFooter)

            Return TabellaFooter

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Steps back one page but never below 1. For example, page 3 becomes 2, and page 1 (or 0)
    ''' becomes 1.
    ''' </summary>
    Private Sub PageBackward()

        If ActualPage > 1 Then
            ActualPage -= 1
        Else
            ActualPage = 1
        End If

    End Sub

    ''' <summary>
    ''' Steps forward while the current page is at least 1 and below TotalPage. Otherwise it sets
    ''' the page to TotalPage. For example, 2 of 5 becomes 3, 5 of 5 stays 5, and 0 of 5 jumps to 5.
    ''' TotalPage here is the value sent back from the previous render.
    ''' </summary>
    Private Sub PageForward()

        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage += 1
        Else
            ActualPage = TotalPage
        End If

    End Sub

    ''' <summary>
    ''' Jumps to the typed page after keeping only its decimal characters, then clamps it to the
    ''' range 1 to TotalPage. For example, with 4 pages, 9 becomes 4 and empty input becomes 1. When
    ''' TotalPage is 0, any typed page above 0 ends at 0, which TableBody renders as the first page.
    ''' </summary>
    Private Sub PageGo()

        If Utility.ValidateString(Request("inputpage"), MatchType.Decimal).Trim() = "" Then
            ActualPage = 0
        Else
            ActualPage = Long.Parse(Utility.ValidateString(Request("inputpage"), MatchType.Decimal))
        End If

        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub
End Class
