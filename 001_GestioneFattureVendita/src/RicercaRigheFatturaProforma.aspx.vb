' Renders a search grid of proforma invoice lines read from vl_fatpro, with sortable columns, a
' filter row, lock markers, per-row action menus and paging. Page_Load takes the login from
' session, InizializzaValori loads configuration and the paging and sort state from the request,
' and the "azione" parameter chooses the path. With no action, CreaContainer emits three empty
' DIVs and a script that calls back with azione=caricatabella; that callback and each paging
' action call StampaTabella, which builds toolbar, title, header, body and footer. State between
' requests lives only in query parameters, which most buttons get from GeneraUrl, so the field and
' element names used there must stay in step with the controls created here.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports ControlliGrafici
''' <summary>
''' User control whose whole content is built in code on each request; nothing survives between
''' requests except what the generated URLs carry back as parameters.
''' </summary>
Public Class RicercaRigheFatturaProforma
    Inherits System.Web.UI.UserControl


#Region "Variabili Globali e Caricamento Pagina"

    ''' <summary>
    ''' Built in Page_Load from Login and used for dictionaries, configuration, validation, SQL
    ''' paging, lookups and error logging.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translation table; every label, title and menu text looks up a key here and shows the key
    ''' itself when it is missing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' User-level settings for the app in Request("app"): default sort, rows per page, double-click
    ''' mode (PASSAASCHEDAINMODALITA) and the agent and element authorization switches.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Global settings for the app, read here only for decimal counts and the number of
    ''' autocomplete rows.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private FunzioniFattureVendita As FunzioniFattureVendita
    Private FunzioniOrdiniVendita As FunzioniOrdiniVendita
    ''' <summary>
    ''' Rows per page, 20 unless RIGHEPERPAGINA is set; it is both the page size passed to
    ''' SQL_Paginate and the divisor in the page count.
    ''' </summary>
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' Both are 1-based. They arrive as request parameters, the Page* methods adjust ActualPage
    ''' before rendering, and StampaTabella_Body replaces TotalPage with a fresh count.
    ''' </summary>
    Private TotalPage, ActualPage As Integer
    ''' <summary>
    ''' Column name of the current sort. It is compared case-sensitively with the names given to
    ''' each header's sort button and becomes the ORDER BY column when CreaStringOrder accepts it.
    ''' </summary>
    Private Ord_Dettaglio As String
    ''' <summary>
    ''' Sort direction, "crescente" or "decrescente". A configured default is lowercased, a value
    ''' from the request is kept as sent.
    ''' </summary>
    Private Ord_Verso As String
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Fixed at 2 because no parameter is read for it; it formats the VATOT column.
    ''' </summary>
    Private NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Default 4, or RIGHEXAUTOCOMPLETAMENTO; handed to each PopupRicerca in the filter row as
    ''' LimiteDiRigheContainerOpzioni.
    ''' </summary>
    Private NumeroRigheAutocompletamento As Integer
    ''' <summary>
    ''' A fixed ID keeps ClientID the same on the first request and on every AJAX callback, so
    ''' client ids built as ClientID plus "_" plus a child ID (for example the search text box read
    ''' by GeneraUrl) resolve to the same elements each time.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'Setto l'ID così mi prende i subcontrolli
        Me.ID = "RicercaRigheFatturaProforma"
    End Sub
    ''' <summary>
    ''' Entry point for every request; each action rebuilds the control from scratch using only the
    ''' request parameters.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Login and Utility are assigned before the Try because the catch below logs through
        ' Utility.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)

        Try

            ' The dictionary is read from a folder under the application root mapped with
            ' Server.MapPath, in the login's language.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")

            'Inizializzo
            InizializzaValori()

            'Controllo che azione passare
            Select Case Request("azione")
                ' First table load and the search button send this action; sort buttons send
                ' pagestart instead, so the two unlock calls run here and not on sort or paging
                ' requests.
                Case "caricatabella"
                    FunzioniFattureVendita.SbloccaRecordFattureInTransito(False, "SessionID")
                    FunzioniFattureVendita.SbloccaRecordFattureVendita(False, Login.SessionID)
                    StampaTabella()
                ' Each paging action first moves ActualPage using the TotalPage posted by the
                ' previous render, then rebuilds the whole table for that page.
                Case "pagebackward"
                    PageBackward()
                    StampaTabella()
                Case "pageforward"
                    PageForward()
                    StampaTabella()
                Case "pagego"
                    PageGo()
                    StampaTabella()
                Case "pagestart"
                    PageStart()
                    StampaTabella()
                Case "pageend"
                    PageEnd()
                    StampaTabella()
                ' No action: the first request, which only places the empty containers and the
                ' script that asks for caricatabella.
                Case Else
                    CreaContainer()
            End Select

        Catch ex As Exception
            ' Failures are logged under "PWNET" here, while the other methods log under
            ' Login.Utente; whatever was added before the exception is still rendered.
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

    ''' <summary>
    ''' Loads configuration and decodes paging and sort state; every value has a built-in fallback
    ''' when the request or the setting is blank.
    ''' </summary>
    Private Sub InizializzaValori()

        Try

            ' ListaFunzioni must be filled before the sort defaults below and before the checks in
            ' the header, body and menu builders.
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)     'Prende le variabili legate all'utente
            ListaParametri = Utility.GetParameters(Request("app"), "", True)   'Prende le variabili globali
            FunzioniFattureVendita = New FunzioniFattureVendita(Login)  'Inizializzo Funzioni Fatture Vendita
            FunzioniOrdiniVendita = New FunzioniOrdiniVendita(Login)  'Inizializzo Funzioni Ordini Vendita
            ' A value that is not an integer throws; the catch logs it and every field assigned
            ' after that point keeps its type default (0 or Nothing).
            If Not (Request("actualpage") Is Nothing OrElse Request("actualpage") = "") Then
                ActualPage = Integer.Parse(Request("actualpage"))
            Else
                ActualPage = 1
            End If

            ' TotalPage from the request is the count made when the previous page was rendered;
            ' the paging methods clamp against it.
            If Not (Request("totalpage") Is Nothing OrElse Request("totalpage") = "") Then
                TotalPage = Integer.Parse(Request("totalpage"))
            Else
                TotalPage = 1
            End If

            'ordinamento
            'Colonna di ordinamento
            If (Not Request("orddettaglio") Is Nothing AndAlso Not Request("orddettaglio").trim = "") Then
                Ord_Dettaglio = Request("orddettaglio")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTRICERCAFATTURA") AndAlso Not (ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA") & "").Trim = "" Then
                    Ord_Dettaglio = ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA")
                Else
                    Ord_Dettaglio = "NUMEROFATTURA"
                End If
            End If
            ' Direction priority is the same: request, then the configured default lowercased,
            ' then "decrescente". Only a value exactly equal to "decrescente" adds DESC in
            ' CreaStringOrder, while the header buttons compare it lowercased.
            If Not Request("ordverso") Is Nothing AndAlso Not Request("ordverso").trim = "" Then
                Ord_Verso = Request("ordverso")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTVERSORICERCAFATTURA") AndAlso Not (ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAFATTURA") & "").Trim = "" Then
                    Ord_Verso = ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAFATTURA").ToLower
                Else
                    Ord_Verso = "decrescente"
                End If
            End If

            'Imposto Default dei decimali
            NumeroDecimaliValori = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso Not (ListaParametri("NUMERODECIMALIVALORI") & "").Trim = "" Then NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso Not (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim = "" Then NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso Not (ListaParametri("NUMERODECIMALISCONTI") & "").Trim = "" Then NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            NumeroDecimaliTotali = 2
            NumeroRigheAutocompletamento = 4
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso Not (ListaParametri("RIGHEXAUTOCOMPLETAMENTO") & "").Trim = "" Then NumeroRigheAutocompletamento = CInt(ListaParametri("RIGHEXAUTOCOMPLETAMENTO"))

            ' With RIGHEPERPAGINA set to 50, for example, 120 matching rows make 3 pages instead
            ' of 6.
            NumeroRighePerPagina = 20
            If ListaFunzioni.ContainsKey("RIGHEPERPAGINA") AndAlso Not (ListaFunzioni("RIGHEPERPAGINA") & "").Trim = "" Then NumeroRighePerPagina = CInt(ListaFunzioni("RIGHEPERPAGINA"))

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the empty layout for the first request and hands loading to the client. Container1
    ''' receives the table, while container2 and container3 are passed on as targets for popups,
    ''' exports and lock info.
    ''' </summary>
    Private Sub CreaContainer()

        Try

            '--CONTAINER1--
            Dim Container1 As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            Container1.ID = "Container1"
            ' The three DIVs are added in order and are empty; their client ids are sent as
            ' ClientID plus "_" plus the DIV ID, the same form the rest of the code uses for child
            ' elements.
            Me.Controls.Add(Container1)

            '--CONTAINER2--
            Dim Container2 As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            Container2.ID = "Container2"
            Me.Controls.Add(Container2)

            '--CONTAINER3--
            Dim Container3 As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            Container3.ID = "Container3"
            Me.Controls.Add(Container3)

            'Carico il container con il risultato 
            Dim Script As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")

            ' Every incoming filter, sort and paging value is forwarded unchanged, so a link that
            ' opens the page with these parameters gets them applied on the first table load.
            ' CodificaJs is needed because the URL ends up inside a single-quoted JavaScript
            ' string.
            Dim Url As String = "app=" + CodificaJs(Request("app"))
            Url &= "&page=" + CodificaJs(Request("page"))
            Url &= "&azione=caricatabella"
            Url &= "&container1=" + Me.ClientID + "_" + Container1.ID
            Url &= "&container2=" + Me.ClientID + "_" + Container2.ID
            Url &= "&container3=" + Me.ClientID + "_" + Container3.ID
            ' Blank when the page is opened plainly; InizializzaValori then falls back to page 1
            ' of 1.
            Url &= "&actualpage=" + CodificaJs(Request("actualpage"))
            Url &= "&totalpage=" + CodificaJs(Request("totalpage"))
            Url &= "&orddettaglio=" + CodificaJs(Request("orddettaglio"))
            Url &= "&ordverso=" + CodificaJs(Request("ordverso"))
            Url &= "&cercanumeroddt=" + CodificaJs(Request("cercanumeroddt"))
            Url &= "&cercacausale=" + CodificaJs(Request("cercacausale"))
            Url &= "&cercaintestatario=" + CodificaJs(Request("cercaintestatario"))
            Url &= "&cercaprodotto=" + CodificaJs(Request("cercaprodotto"))
            Url &= "&sezione=" + CodificaJs(Request("sezione"))
            Url &= "&cercanumerofattura=" + CodificaJs(Request("cercanumerofattura"))
            Url &= "&findcliefatt=" + CodificaJs(Request("findcliefatt"))
            Url &= "&findintestatario=" + CodificaJs(Request("findintestatario"))
            Url &= "&cercadatafatturada=" + CodificaJs(Request("cercadatafatturada"))
            Url &= "&cercadatafatturaa=" + CodificaJs(Request("cercadatafatturaa"))

            ' The script runs in the browser as the page loads and posts the URL back to this
            ' control, placing the response into Container1.
            Script.InnerHtml &= "AjaxExecute('" + Url + "','" + Me.ClientID + "_" + Container1.ID + "','POST');"
            Me.Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region "Stampa Tabella e SottoFunzioni"
    ''' <summary>
    ''' Renders one full page of results. The order matters: header URLs are built with the
    ''' TotalPage posted by the previous request, the body then counts rows and sets TotalPage, and
    ''' only after that does the footer decide whether to show and what totals to show.
    ''' </summary>
    Private Sub StampaTabella()

        'Se per caso ho effettuato dei filtri stampo la pagina per intero!
        'Creo Connessione
        Dim DBData As New Odbc.OdbcConnection

        ' The single ODBC connection is shared by the count, the page query and every per-row
        ' lookup made by the body; the Finally closes it even when an exception is logged.
        Try

            'Creo e apro le connessioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            'Creo lo script legato al div
            Dim Script As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
            Script.InnerHtml = Utility.CreaScriptAggirnaTab("Fatture Proforma", "Ricerca Righe Fatture Proforma", "")
            Me.Controls.Add(Script)

            'Stampo intestazione
            StampaTabella_ToolBar()
            StampaTabella_Intestazione()

            'Stampo Tabella
            Dim ScrollTable As ScrollTable = New ScrollTable(Login, Me.ClientID, "scrollricercarighefatturaproforma", 96, False, 0, True, True)
            Me.Controls.Add(ScrollTable)

            'Header
            ScrollTable.Header = StampaTabella_Header()

            'Body
            ScrollTable.Body = StampaTabella_Body(DBData)

            ' Keyboard bindings refer to buttons by client id. Enter always points at the search
            ' button created in the filter row.
            Dim ListaAzioni As KeyboardManager.KeyboardButtonsListAction

            'Footer
            ListaAzioni.EnterKey = Me.ClientID + "_ButtonCerca"

            '- Se il totale di pagine è maggiore di uno
            If TotalPage > 1 Then

                ScrollTable.Footer = StampaTabella_Paginazione()

                ListaAzioni.PageDownKey = Me.ClientID + "_PageForward"
                ListaAzioni.PageUpKey = Me.ClientID + "_PageBackward"
                ListaAzioni.StartKey = Me.ClientID + "_PageStart"
                ListaAzioni.EndKey = Me.ClientID + "_PageEnd"

            End If

            'Manager Tastiera
            Dim KM As KeyboardManager = New KeyboardManager(Login, ListaAzioni, "ricercarighefatturaproforma")
            Me.Controls.Add(KM)

            ' Closing here as well as in the Finally is harmless, since the Finally checks the
            ' state first.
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
    ''' Toolbar with two buttons: an XLS export of the result lines and a return to the app's
    ''' desktop page.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()

        Try
            Dim ToolBar As ToolBar = New ToolBar(Login, "toolricercarighefatturaproforma", False, ToolBar.AttivaStutturaTastiFunzione.NonAttivare)

            Dim Testo As String = ""

            'ButtonXLS
            Dim Url As String = "app=" + CodificaJs(Request("app"))
            ' The export posts to page 10 with containers, current filters and sort but no paging
            ' values, and its response goes into container2; F5 triggers it.
            Url += "&page=10"
            Url += "&azione=generaxlsrigheproforma"
            Url += "&report=ricercarighe"
            GeneraUrl(Url, True, True, False, True)
            If Language.ContainsKey("generaxlsrighefattureproforma") Then Testo = Language("generaxlsrighefattureproforma") Else Testo = "generaxlsrighefattureproforma"
            ToolBar.AddButton("AjaxExecute('" + Url + "','" + CodificaJs(Request("container2")) + "','POST');", "ButtonFileXls", Testo, KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)

            'BottoneDesktop
            If Language.ContainsKey("tornaadesktop") Then Testo = Language("tornaadesktop") Else Testo = "tornaadesktop"
            ' The desktop button is a full navigation to page 1 of the same app, not an AJAX call,
            ' so the current search state is not kept.
            ToolBar.AddButton("window.location.href = 'default.aspx?app=" + CodificaJs(Request("app")) + "&page=1';", "ButtonDesktop", Testo, KeyboardManager.KeyboardButtonsFunction.F9Key, Nothing)

            Me.Controls.Add(ToolBar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Title strip above the grid: a 6% cell with the section icon and a 94% cell holding a
    ''' one-cell table with the translated list title.
    ''' </summary>
    Private Sub StampaTabella_Intestazione()
        Try

            Dim Tabella As Table = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 1

            Dim Riga As TableRow = New TableRow

            Dim Cella As TableCell = New TableCell
            Cella.Width = Unit.Percentage(6)

            Dim DivImmagine As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            DivImmagine.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(DivImmagine)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(94)

            Dim TabellaTitolo As Table = New Table
            TabellaTitolo.Width = Unit.Percentage(100)
            TabellaTitolo.CellPadding = 0
            TabellaTitolo.CellSpacing = 0
            TabellaTitolo.CssClass = "WhiteTable"

            Dim RigaTabellaTitolo As TableRow = New TableRow
            RigaTabellaTitolo.CssClass = "WhiteRow"

            Dim CellaTabellaTitolo As TableCell = New TableCell
            CellaTabellaTitolo.Width = Unit.Percentage(100)
            CellaTabellaTitolo.CssClass = "BlueCell"
            If Language.ContainsKey("elencorighefattureproforma") Then CellaTabellaTitolo.Text = Language("elencorighefattureproforma") Else CellaTabellaTitolo.Text = "elencorighefattureproforma"
            RigaTabellaTitolo.Cells.Add(CellaTabellaTitolo)

            TabellaTitolo.Rows.Add(RigaTabellaTitolo)


            Cella.Controls.Add(TabellaTitolo)

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Me.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header table: a row of 11 column titles with sort buttons, then the filter row
    ''' from StampaTabella_Header_Filtri. Widths 2+6+8+8+14+14+14+12+10+10+2 add up to 100%. The
    ''' body splits some of these into narrower cells (prodotto 12+2, riford 10+2, quantita 2+8,
    ''' totale 3+7), so its 15 cells also total 100%.
    ''' </summary>
    Private Function StampaTabella_Header() As Table

        Try
            Dim Table As Table = New Table
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "TableGenerica"

            'Riga di ricerca
            Dim Riga As TableRow = New TableRow
            Riga.CssClass = "HeaderRow"

            'ButtonInfo
            Dim Cella As TableHeaderCell = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Riga.Cells.Add(Cella)

            'nfattura
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(6)
            Cella.VerticalAlign = VerticalAlign.Middle

            Dim Label As Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("nfattura") Then Label.Text = Language("nfattura") Else Label.Text = "nfattura"
            Label.Text &= "&nbsp;"
            Cella.Controls.Add(Label)
            ' The name passed to each sort button is both the value matched against Ord_Dettaglio
            ' and the column used in ORDER BY, so it must be a real column of vl_fatpro.
            Cella.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("NUMEROFATTURA"))
            Riga.Cells.Add(Cella)

            'datafattura
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(8)
            Cella.VerticalAlign = VerticalAlign.Middle

            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("datafattura") Then Label.Text = Language("datafattura") Else Label.Text = "datafattura"
            Label.Text &= "&nbsp;"
            Cella.Controls.Add(Label)
            Cella.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("DATAFATTURA"))
            Riga.Cells.Add(Cella)

            'causale
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(8)
            Cella.VerticalAlign = VerticalAlign.Middle

            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("causale") Then Label.Text = Language("causale") Else Label.Text = "causale"
            Label.Text &= "&nbsp;"
            Cella.Controls.Add(Label)
            Cella.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CAUSALE"))
            Riga.Cells.Add(Cella)

            'intestatario
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(14)
            Cella.VerticalAlign = VerticalAlign.Middle

            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("intestatario") Then Label.Text = Language("intestatario") Else Label.Text = "intestatario"
            Label.Text &= "&nbsp;"
            Cella.Controls.Add(Label)
            Cella.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("INTESTATARIO"))
            Riga.Cells.Add(Cella)

            'clientefatt
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(14)
            Cella.VerticalAlign = VerticalAlign.Middle

            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("clientefatt") Then Label.Text = Language("clientefatt") Else Label.Text = "clientefatt"
            Label.Text &= "&nbsp;"
            Cella.Controls.Add(Label)
            ' Several headers sort by a different field than their title suggests: clientefatt by
            ' CLIENTEFATTURAZIONE, prodotto by CODICEARTICOLO, riford by CHIAVEORDINE.
            Cella.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CLIENTEFATTURAZIONE"))
            Riga.Cells.Add(Cella)

            'prodotto
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(14)
            Cella.VerticalAlign = VerticalAlign.Middle

            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("prodotto") Then Label.Text = Language("prodotto") Else Label.Text = "prodotto"
            Label.Text &= "&nbsp;"
            Cella.Controls.Add(Label)
            Cella.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CODICEARTICOLO"))
            Riga.Cells.Add(Cella)

            'riford
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(12)
            Cella.VerticalAlign = VerticalAlign.Middle

            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("riford") Then Label.Text = Language("riford") Else Label.Text = "riford"
            Label.Text &= "&nbsp;"
            Cella.Controls.Add(Label)
            Cella.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CHIAVEORDINE"))
            Riga.Cells.Add(Cella)

            'quantita
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            Cella.VerticalAlign = VerticalAlign.Middle

            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("quantita") Then Label.Text = Language("quantita") Else Label.Text = "quantita"
            Label.Text &= "&nbsp;"
            Cella.Controls.Add(Label)
            Cella.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("QUANTITA"))
            Riga.Cells.Add(Cella)

            'totale
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            Cella.VerticalAlign = VerticalAlign.Middle

            Label = New Label
            Label.CssClass = "LabelBlueBold"
            ' The total column has no sort button and no trailing space; the last 2% cell lines up
            ' with the action-menu button in each body row.
            If Language.ContainsKey("totale") Then Label.Text = Language("totale") Else Label.Text = "totale"
            Cella.Controls.Add(Label)
            Riga.Cells.Add(Cella)

            'Cella aggiuntiva per il tasto azioni
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Riga.Cells.Add(Cella)

            Table.Rows.Add(Riga)

            'filtri
            StampaTabella_Header_Filtri(Table)

            Return Table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller receives Nothing, and the scroll table then has no header.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the arrow button for one column. GeneraUrl adds containers, the current filter inputs
    ''' and paging but not sort, because the sort this button requests is appended here. The button
    ''' shows the current state and sends the reverse.
    ''' </summary>
    Private Function StampaTabella_Herder_ButtonOrdinamento(ByVal Colonna As String) As HtmlControls.HtmlInputButton
        Try
            Dim ButtonOrd As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            Dim Url As String = "app=" + CodificaJs(Request("app"))
            Url += "&page=" + CodificaJs(Request("page"))
            ' A sort always reloads from the first page of the new order, without repeating a
            ' paging step or the lock release.
            Url += "&azione=pagestart"
            GeneraUrl(Url, True, True, True, False)

            'Se non ho ancora ordinato nulla o se è la colonna che sto inserendo ad aver effettuato l'ordinamento
            If Colonna = Ord_Dettaglio Then

                'Stampo bottone
                If Ord_Verso.ToLower = "crescente" Then
                    Url &= "&orddettaglio=" + Colonna
                    Url += "&ordverso=decrescente"
                    ButtonOrd.Attributes.Add("onclick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "','POST');")
                    ButtonOrd.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower = "decrescente" Then
                    Url &= "&orddettaglio=" + Colonna
                    Url += "&ordverso=crescente"
                    ButtonOrd.Attributes.Add("onclick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "','POST');")
                    ButtonOrd.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else

                'Stampo bottone
                Url &= "&orddettaglio=" + Colonna
                Url += "&ordverso=decrescente"
                ButtonOrd.Attributes.Add("onclick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "','POST');")
                ButtonOrd.Attributes.Add("class", "ButtonNotActiveDownArrow")

            End If

            ' Returns the button even when no branch attached an action; on an exception it
            ' returns Nothing.
            Return ButtonOrd

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the search row: one input per filterable column, restored from the request so the
    ''' filters persist across callbacks, and a search button. Every input's ID must match the
    ''' client ids that GeneraUrl reads when a button is clicked.
    ''' </summary>
    Private Sub StampaTabella_Header_Filtri(ByRef Table As Table)
        Try

            ' The search URL carries filters and sort but no paging, so the reloaded table starts
            ' at page 1 of 1 until the body counts again.
            Dim Url As String = "app=" + CodificaJs(Request("app"))
            Url &= "&page=" + CodificaJs(Request("page"))
            Url &= "&azione=caricatabella"
            GeneraUrl(Url, True, True, False, True)

            'Riga di ricerca
            Dim Riga As TableRow = New TableRow
            Riga.CssClass = "TrSearch"

            'ButtonInfo
            Dim Cella As TableCell = New TableCell
            Riga.Cells.Add(Cella)

            'cercanumerofattura
            Cella = New TableCell
            Cella.VerticalAlign = VerticalAlign.Top
            Dim InputTextNumeroFattura As TextBox = New TextBox
            InputTextNumeroFattura.Width = Unit.Percentage(96)
            InputTextNumeroFattura.CssClass = "FieldSearch"
            ' Read back by GeneraUrl as ClientID_TextCercaNumeroFattura and sent as
            ' cercanumerofattura.
            InputTextNumeroFattura.ID = "TextCercaNumeroFattura"
            If Not Request("cercanumerofattura") Is Nothing AndAlso Not Request("cercanumerofattura").trim = "" Then InputTextNumeroFattura.Text = Request("cercanumerofattura")
            Cella.Controls.Add(InputTextNumeroFattura)
            Riga.Cells.Add(Cella)

            'cercadatafattura
            Cella = New TableCell
            Cella.VerticalAlign = VerticalAlign.Top
            Dim Label As Label = New Label
            Label.CssClass = "labelblue"
            Label.Width = Unit.Percentage(15)
            Label.Text = "<font size=-4>Da</font>"
            Cella.Controls.Add(Label)

            'Seleziona data
            Dim SelData As SelezionaData.SelezionaData = New SelezionaData.SelezionaData(Login, "SelCercaDataFatturaDa", Request("container3") & "", False)
            SelData.Width = Unit.Percentage(85)

            'Se ha delle date selezionate allora devo comunque effettuare il ciclo
            If Utility.IsDate(Request("cercadatafatturada") & "") Then SelData.Parse(Request("cercadatafatturada") & "")

            Cella.Controls.Add(SelData)

            Label = New Label
            Label.Width = Unit.Percentage(15)
            Label.CssClass = "labelblue"
            Label.Text = "<font size=-4>a&nbsp;</font>"
            Cella.Controls.Add(Label)

            'Seleziona data
            SelData = New SelezionaData.SelezionaData(Login, "SelCercaDataFatturaA", Request("container3") & "", False)
            SelData.Width = Unit.Percentage(85)

            'Se ha delle date selezionate allora devo comunque effettuare il ciclo
            If Utility.IsDate(Request("cercadatafatturaa") & "") Then SelData.Parse(Request("cercadatafatturaa") & "")

            Cella.Controls.Add(SelData)

            Riga.Cells.Add(Cella)

            'cercacausale
            Cella = New TableCell
            Cella.VerticalAlign = VerticalAlign.Top
            ' Reason filter over an_causaliven, showing DESCRIZIONE, with multiple selection and
            ' suggestions after one typed character. Its value is read back from
            ' ClientID_RicercaCercaCausale_Hidden and sent as cercacausale.
            Dim PopUpCerca As PopUpRicerca.PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCausale", "an_causaliven", Request("container2") & "", Login.DBAziendaString, Application, Request("container3") & "", False, Nothing)
            PopUpCerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            PopUpCerca.DescriptionField = "DESCRIZIONE"
            PopUpCerca.Width = Unit.Percentage(98)
            PopUpCerca.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            PopUpCerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If Not Request("cercacausale") Is Nothing AndAlso Not Request("cercacausale").trim = "" Then PopUpCerca.Value = Request("cercacausale")
            Cella.Controls.Add(PopUpCerca)
            Riga.Cells.Add(Cella)

            'cercaintestatario
            Cella = New TableCell
            Cella.VerticalAlign = VerticalAlign.Top
            ' Account-holder filter over vl_enti_indi, read back from
            ' ClientID_RicercaCercaIntestatario_Hidden and sent as findintestatario, the same
            ' parameter that presets it here.
            PopUpCerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaIntestatario", "vl_enti_indi", Request("container2") & "", Login.DBAziendaString, Application, Request("container3") & "", False, Nothing)
            PopUpCerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            PopUpCerca.WidthWindow = 900
            PopUpCerca.Width = Unit.Percentage(98)
            PopUpCerca.DescriptionField = "RAGIONE"
            PopUpCerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If Not Request("findintestatario") Is Nothing AndAlso Not Request("findintestatario").trim = "" Then PopUpCerca.Value = Request("findintestatario")
            Dim FunzioniElementi As FunzioniElementi = New FunzioniElementi(Login)
            Dim ElementiAutorizzati As String = ""
            ' When VISUALIZZASOLOAUTORIZZATI is true, the choices are limited to the elements the
            ' linked element may see. The comma list becomes a SQL list, so "C1,C2" turns into
            ' CODICE IN('C1','C2'). Any value that is not "True" or "False" makes Boolean.Parse
            ' throw and the rest of the row is not built.
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                If Login.ElementoCollegato <> "" Then
                    ElementiAutorizzati = FunzioniElementi.RecuperaElementiAutorizzati(Login.ElementoCollegato)
                    PopUpCerca.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE IN('" + ElementiAutorizzati.Replace(",", "','") + "') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
                Else
                    ' With no linked element the filter can match no code and the popup is
                    ' disabled.
                    PopUpCerca.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE='' AND STATO <> 'A' AND DITTA='" + Login.Azienda + "'"
                    PopUpCerca.Enable = False
                End If

            Else
                PopUpCerca.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
            End If
            Cella.Controls.Add(PopUpCerca)
            Riga.Cells.Add(Cella)

            'cercaclientefattura
            Cella = New TableCell
            Cella.VerticalAlign = VerticalAlign.Top
            PopUpCerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaClieFatt", "vl_enti_indi", Request("container2") & "", Login.DBAziendaString, Application, Request("container3") & "", False, Nothing)
            PopUpCerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            PopUpCerca.WidthWindow = 900
            PopUpCerca.Width = Unit.Percentage(98)
            PopUpCerca.DescriptionField = "RAGIONE"
            PopUpCerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If Not Request("findcliefatt") Is Nothing AndAlso Not Request("findcliefatt").trim = "" Then PopUpCerca.Value = Request("findcliefatt")
            ' Reuses ElementiAutorizzati from the account-holder block above; both blocks test the
            ' same condition, so it is filled whenever this branch needs it.
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                If Login.ElementoCollegato <> "" Then
                    PopUpCerca.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE IN('" + ElementiAutorizzati.Replace(",", "','") + "') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "'"
                Else
                    PopUpCerca.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE='' AND STATO <> 'A' AND DITTA='" + Login.Azienda + "'"
                    PopUpCerca.Enable = False
                End If
            Else
                PopUpCerca.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
            End If
            Cella.Controls.Add(PopUpCerca)
            Riga.Cells.Add(Cella)

            'cercaprodotto
            Cella = New TableCell
            Cella.VerticalAlign = VerticalAlign.Top
            ' Product filter as plain text; GeneraUrl reads ClientID_RicercaCercaProdotto and the
            ' body matches it against code or description.
            Dim InputTextProdotto As TextBox = New TextBox()
            InputTextProdotto.CssClass = "InputWhite"
            InputTextProdotto.Width = Unit.Percentage(90)
            InputTextProdotto.ID = "RicercaCercaProdotto"
            If Not Request("cercaprodotto") Is Nothing AndAlso Not Request("cercaprodotto").trim = "" Then InputTextProdotto.Text = Request("cercaprodotto")
            Cella.Controls.Add(InputTextProdotto)

            ' Opens the detailed product search on page 3 with containers and current filters but
            ' no paging or sort, passing the text box's client id, with the result placed into
            ' container2.
            Dim ButtonRicercaProdotto As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            ButtonRicercaProdotto.Attributes.Add("class", "ButtonDetailedSearch")
            Dim Funzione As String = "app=" + CodificaJs(Request("app"))
            Funzione &= "&page=3"
            Funzione &= "&azione=detailedsearch"
            GeneraUrl(Funzione, True, False, False, False)
            Funzione &= "&id=" + Me.ClientID + "_" + "RicercaCercaProdotto"
            Funzione = "AjaxExecute('" + Funzione + "','" + CodificaJs(Request("container2")) + "','POST');"
            ButtonRicercaProdotto.Attributes.Add("onclick", Funzione)
            Cella.Controls.Add(ButtonRicercaProdotto)
            Riga.Cells.Add(Cella)

            'riford
            Cella = New TableCell
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)

            'quantita
            Cella = New TableCell
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)

            'Colonna vuota
            Cella = New TableCell
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)

            'Button Cerca
            Cella = New TableCell
            Cella.VerticalAlign = VerticalAlign.Top
            Cella.HorizontalAlign = HorizontalAlign.Right
            ' The ID ButtonCerca matches ListaAzioni.EnterKey in StampaTabella, so pressing Enter
            ' runs the same search as a click.
            Dim InputButtonCerca As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            InputButtonCerca.ID = "ButtonCerca"
            InputButtonCerca.Attributes.Add("Class", "ButtonSearch")
            If Language.ContainsKey("search") Then InputButtonCerca.Attributes.Add("Title", Language("search")) Else InputButtonCerca.Attributes.Add("Title", "search")
            InputButtonCerca.Attributes.Add("OnClick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "','POST');")
            Cella.Controls.Add(InputButtonCerca)
            Riga.Cells.Add(Cella)

            Table.Rows.Add(Riga)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Worked examples: QUANTITA with crescente gives " ORDER BY QUANTITA", with decrescente it
    ''' gives " ORDER BY QUANTITA DESC ". Any other direction adds no keyword, which SQL treats as
    ''' ascending. On an exception it returns Nothing, which adds nothing when concatenated.
    ''' </summary>
    Private Function CreaStringOrder() As String

        Try

            Dim StringOrder As String = ""
            ' The sort the header arrows show (Ord_Dettaglio: the request's, else the configured
            ' default) orders the query. A name with characters outside letters, digits and
            ' underscore sorts by DATAFATTURA DESC.
            If Ord_Dettaglio Is Nothing OrElse Ord_Dettaglio = "" OrElse Not System.Text.RegularExpressions.Regex.IsMatch(Ord_Dettaglio, "^[A-Za-z0-9_]+$") Then
                StringOrder &= " ORDER BY DATAFATTURA DESC"
            Else
                StringOrder &= " ORDER BY " + Ord_Dettaglio
                If Not Ord_Verso Is Nothing AndAlso Ord_Verso = "decrescente" Then StringOrder &= " DESC "
            End If

            Return StringOrder

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Queries one page of proforma lines and builds a 15-cell row for each, with lock icon, links,
    ''' lookups and action menu. It also counts every match with the same WHERE and sets TotalPage,
    ''' which the caller's footer relies on.
    ''' </summary>
    Private Function StampaTabella_Body(ByRef DBData As Odbc.OdbcConnection) As Table

        Try

            'Leggo gli agenti autorizzati
            Dim ESISTECTAUTORIZZAZIONECHIAVETER As Boolean = False
            Dim AgentiAutorizzati As String = ""
            ' AUTORIZZATUTTIAGENTI true, or no AGENTIAUTORIZZATI entry, leaves the list empty, and
            ' an empty list means every agent passes the per-row check used for edit links and
            ' menu entries.
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
            Else
                If (ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "") Then
                    AgentiAutorizzati = ListaFunzioni("AGENTIAUTORIZZATI")
                End If
            End If

            Dim Percorso As String = ""
            Dim Row As TableRow = Nothing
            Dim Cella As TableCell = Nothing
            Dim FunzioniElementi As FunzioniElementi = New FunzioniElementi(Login)
            Dim Table As Table = New Table
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "CoolGridSmall"

            Dim SQL As String = ""
            Dim SQLWhere As String = ""

            '-Composizione Select-
            SQL &= "select * FROM vl_fatpro "

            '-Composizione Where-
            SQLWhere &= "WHERE DITTA = '" + Login.Azienda + "' "

            '-Composizione Filtri-
            'cercanumerofattura
            If Not Request("cercanumerofattura") Is Nothing AndAlso Not Request("cercanumerofattura").trim = "" Then SQLWhere &= " AND NUMEROFATTURA LIKE '%" + Utility.ValidateString(Request("cercanumerofattura").trim, TelnoVan.TelnoVan.MatchType.LIKE_) + "%'"

            'cercacausale
            If Not Request("cercacausale") Is Nothing AndAlso Not Request("cercacausale").trim = "" Then SQLWhere &= " AND CAUSALE LIKE '%" + Utility.ValidateString(Request("cercacausale").trim, TelnoVan.TelnoVan.MatchType.LIKE_) + "%'"

            'findcliefatt
            If Not Request("findcliefatt") Is Nothing AndAlso Not Request("findcliefatt").trim = "" Then SQLWhere &= " AND CLIENTEFATTURAZIONE='" + Request("findcliefatt").trim.Replace("'", "''") + "'"

            'findintestatario
            If Not Request("findintestatario") Is Nothing AndAlso Not Request("findintestatario").trim = "" Then SQLWhere &= " AND INTESTATARIO='" + Request("findintestatario").trim.Replace("'", "''") + "'"

            'cercaprodotto
            If Not Request("cercaprodotto") Is Nothing AndAlso Not Request("cercaprodotto").trim = "" Then SQLWhere &= " AND (CODICEARTICOLO LIKE '%" + Utility.ValidateString(Request("cercaprodotto").trim, TelnoVan.TelnoVan.MatchType.LIKE_) + "%' OR DESCRIZIONEARTICOLO LIKE '%" + Utility.ValidateString(Request("cercaprodotto").trim, TelnoVan.TelnoVan.MatchType.LIKE_) + "%') "

            'cercadatafatturada
            If Utility.IsDate((Request("cercadatafatturada") & "").Trim) Then
                SQLWhere &= " AND DATAFATTURA >= " + (Request("cercadatafatturada") & "").Trim
            End If

            'cercadatafatturaa
            If Utility.IsDate((Request("cercadatafatturaa") & "").Trim) Then
                SQLWhere &= " AND DATAFATTURA <= " + (Request("cercadatafatturaa") & "").Trim
            End If


            'Se ha la cautorizzazzione a leggere solo agenti Autorizzati
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                If Login.ElementoCollegato <> "" Then
                    Dim ElementiAutorizzati As String = FunzioniElementi.RecuperaElementiAutorizzati(DBData, Login.ElementoCollegato)
                    SQLWhere &= " AND ELEMENTO IN ('" + ElementiAutorizzati.Replace(",", "','") + "') "

                Else
                    SQLWhere &= " AND ELEMENTO =''"
                End If
            End If

            SQL &= SQLWhere

            'Richiedo Ordinamento
            SQL &= CreaStringOrder()

            ' Sort must come before the paging clause, since SQL_Paginate receives the 1-based
            ' page and the page size and its text is appended last.
            SQL &= Utility.SQL_Paginate(ActualPage, NumeroRighePerPagina)

            'Mi conto quanto è il totale delle pagine
            Dim CMD As Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand("SELECT COUNT(*) FROM vl_fatpro " + SQLWhere, DBData)
            Dim NumeroTotaleRighe As Integer = Long.Parse(CMD.ExecuteScalar())

            'Verifico in numero totale di pagine
            TotalPage = Math.Ceiling(CDbl(NumeroTotaleRighe) / CDbl(NumeroRighePerPagina))

            Dim DA As New Odbc.OdbcDataAdapter(SQL, DBData)
            Dim RD As DataTable = New Data.DataTable
            DA.Fill(RD)

            ' The enumerator itself is passed to the cascade-menu builder, which reads the same
            ' Current row.
            Dim RigheDati As System.Collections.IEnumerator = RD.Rows.GetEnumerator()
            While RigheDati.MoveNext()

                ' Reset for each row; it records whether a configured double-click mode has
                ' already set the invoice cell's ondblclick.
                ESISTECTAUTORIZZAZIONECHIAVETER = False

                'imposto percorso di visualizzazione
                Percorso = "app=" + CodificaJs(Request("app"))
                Percorso &= "&page=9"
                Percorso &= "&chiavefattura=" & RigheDati.Current("CHIAVEFATTURA")
                Percorso &= "&provenienza=ricercaxrighe"
                GeneraUrl(Percorso, True, True, True, True)

                Row = New TableRow
                'bottone info elemento in uso
                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.VerticalAlign = VerticalAlign.Top
                Dim Stringa As String
                ' The lock icon appears only for a row in use by a different session; the other
                ' user's code is encrypted with this session's ID and URL-encoded before it goes
                ' into the info request for page 10, shown in container3.
                If RigheDati.Current("INUSE") AndAlso RigheDati.Current("USERINUSE") & "" <> Login.SessionID Then
                    Dim ButtonLock As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
                    ButtonLock.Attributes.Add("class", "ButtonLockAnimato")
                    Dim Url As String = "app=" & CodificaJs(Request("app"))
                    Url &= "&page=10"
                    Url &= "&azione=informazionirecordlock"
                    Url &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RigheDati.Current("USERINUSE") & ""))
                    ButtonLock.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & CodificaJs(Request("container3")) & "','POST');")
                    If Language.ContainsKey("elementoinusodaaltroutente") Then ButtonLock.Attributes.Add("title", Language("elementoinusodaaltroutente")) Else ButtonLock.Attributes.Add("title", "elementoinusodaaltroutente")
                    Cella.Controls.Add(ButtonLock)
                Else
                    Cella.Text = ""
                End If
                Row.Cells.Add(Cella)

                'nfattura
                Cella = New TableCell
                Cella = New TableCell
                Cella.Width = Unit.Percentage(6)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.CssClass = "textTruncate LinkCell"
                Cella.Text = RigheDati.Current("NUMEROFATTURA")

                ' Double-click precedence on the invoice number: a view mode is set first; an edit
                ' mode applies only when the agent passes the check and the row is free or held by
                ' this session; if neither applied, plain view is the fallback. Example: mode
                ' MODIFICA on a row locked by another session matches no branch, so the fallback
                ' opens it in view.
                If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "VISUALIZZA" Then
                    Cella.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & Percorso + "&modalitascheda=visualizza';")
                    ESISTECTAUTORIZZAZIONECHIAVETER = True
                ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "VISUALIZZAINNUOVASCHEDA" Then
                    Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & Percorso + "&modalitascheda=visualizza", ""))
                    ESISTECTAUTORIZZAZIONECHIAVETER = True
                End If

                'Se esporta solo i record in cui l'agente è autorizzato a visuallizzare
                If AgentiAutorizzati = "" OrElse ("," & AgentiAutorizzati & ",").Contains("," & RigheDati.Current("AGENTE") & ",") Then


                    If (Not RigheDati.Current("INUSE")) OrElse
                            (RigheDati.Current("INUSE") AndAlso RigheDati.Current("USERINUSE") & "" = Login.SessionID) Then

                        If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "MODIFICA" Then
                            Cella.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & Percorso + "&modalitascheda=modifica';")
                            ESISTECTAUTORIZZAZIONECHIAVETER = True
                        ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "MODIFICAINNUOVASCHEDA" Then
                            Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & Percorso + "&modalitascheda=modifica", ""))
                            ESISTECTAUTORIZZAZIONECHIAVETER = True
                        End If

                    End If
                End If

                'AGGIUNTO SECONDA PRIORITA
                If Not ESISTECTAUTORIZZAZIONECHIAVETER Then
                    Cella.Attributes.Add("ondblclick", "window.location.href='default.aspx?" & Percorso + "&modalitascheda=visualizza';")
                End If
                Row.Cells.Add(Cella)

                'datafattura
                Cella = New TableCell
                Cella.Width = Unit.Percentage(8)
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' DATAFATTURA is stored as yyyyMMdd and shown as dd/MM/yyyy; a value that fails
                ' Utility.IsDate leaves the cell empty.
                If Utility.IsDate(CStr(RigheDati.Current("DATAFATTURA"))) Then
                    Cella.Text = Date.ParseExact(CStr(RigheDati.Current("DATAFATTURA")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                End If
                Row.Cells.Add(Cella)

                'causale
                Cella = New TableCell
                Cella.Width = Unit.Percentage(8)
                Cella.CssClass = "textTruncate"

                ' Code plus description looked up in an_causaliven on the open connection; the
                ' tooltip repeats the text because the cell truncates it.
                Stringa = RigheDati.Current("CAUSALE") & " - " & Utility.GetCodeValue(DBData, "an_causaliven", RigheDati.Current("CAUSALE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                Cella.Text = Stringa
                Cella.ToolTip = Stringa
                Row.Cells.Add(Cella)

                'intestatario
                Cella = New TableCell
                Cella.Width = Unit.Percentage(14)
                Cella.CssClass = "textTruncate LinkCell"
                Stringa = RigheDati.Current("ELEMENTO") & " - " & Utility.GetCodeValue(DBData, "an_enti", RigheDati.Current("ELEMENTO"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                Cella.Text = Stringa
                Cella.ToolTip = Stringa
                ' Double-click opens the party's card (GestioneElementi page 18) in a new tab; the
                ' billing-client cell below does the same for CLIENTEFATTURAZIONE.
                Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & RigheDati.Current("ELEMENTO") & "&modalitascheda=visualizza", ""))
                Row.Cells.Add(Cella)

                'clientefatt
                Cella = New TableCell
                Cella.Width = Unit.Percentage(14)
                Cella.CssClass = "textTruncate LinkCell"
                Stringa = RigheDati.Current("CLIENTEFATTURAZIONE") & " - " & Utility.GetCodeValue(DBData, "an_enti", RigheDati.Current("CLIENTEFATTURAZIONE"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                Cella.Text = Stringa
                Cella.ToolTip = Stringa
                Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" & RigheDati.Current("CLIENTEFATTURAZIONE") & "&modalitascheda=visualizza", ""))
                Row.Cells.Add(Cella)

                'prodotto
                Cella = New TableCell
                Cella.Width = Unit.Percentage(12)
                Cella.CssClass = "textTruncate"
                ' Article rows (ARTICOLO or ARTNOPRO) show code and description; every other row
                ' type shows only the description.
                If (RigheDati.Current("TIPORIGA") & "").Trim = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ARTICOLO OrElse (RigheDati.Current("TIPORIGA") & "").Trim = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ARTNOPRO Then
                    Stringa = RigheDati.Current("CODICEARTICOLO") & " - " & RigheDati.Current("DESCRIZIONEARTICOLO")
                Else
                    Stringa = RigheDati.Current("DESCRIZIONEARTICOLO") & ""
                End If
                Cella.Text = Stringa
                Cella.ToolTip = Stringa
                Row.Cells.Add(Cella)

                'riord
                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' The product button is added only when TIPORIGA is "1" and opens the product card
                ' (GestioneProdotti page 3) in a new tab; otherwise the 2% cell stays empty.
                If (RigheDati.Current("TIPORIGA") & "").Trim = "1" Then
                    Dim ButtonVisualizzaProdotto As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
                    ButtonVisualizzaProdotto.Attributes.Add("class", "ButtonInfo")
                    If Language.ContainsKey("apriprodotto") Then ButtonVisualizzaProdotto.Attributes.Add("title", Language("apriprodotto")) Else ButtonVisualizzaProdotto.Attributes.Add("title", "apriordine")
                    ButtonVisualizzaProdotto.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & RigheDati.Current("CODICEARTICOLO") & "&modalitascheda=visualizza", ""))
                    Cella.Controls.Add(ButtonVisualizzaProdotto)
                End If
                Row.Cells.Add(Cella)
                ' Lines linked to an order show its number and date plus a button that opens the
                ' order in a new tab. A key that does not resolve throws, and the catch then
                ' returns Nothing for the whole body, not just this row.
                If RigheDati.Current("CHIAVERIGAORDINE") > 0 Then
                    Cella = New TableCell
                    Cella.CssClass = "textTruncate"
                    Cella.Width = Unit.Percentage(10)
                    Dim RigaOrdine As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, CInt(RigheDati.Current("CHIAVERIGAORDINE")), False, Nothing)
                    If RigaOrdine.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineVendita_" & RigheDati.Current("CHIAVERIGAORDINE"))
                    End If
                    Cella.Text = "N° " & CStr(RigaOrdine.NumeroOrdine)
                    If Utility.IsDate(CStr(RigaOrdine.DataOrdine)) Then
                        Cella.Text &= " del  " & Date.ParseExact(CStr(RigaOrdine.DataOrdine), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                    Row.Cells.Add(Cella)
                    Cella = New TableCell
                    Cella.Width = Unit.Percentage(2)
                    Dim ButtonVisualizzaOrdine As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
                    ButtonVisualizzaOrdine.Attributes.Add("class", "ButtonInfo")
                    If Language.ContainsKey("apriordine") Then ButtonVisualizzaOrdine.Attributes.Add("title", Language("apriordine")) Else ButtonVisualizzaOrdine.Attributes.Add("title", "apriordine")
                    ButtonVisualizzaOrdine.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordineacquisto=" & CStr(RigaOrdine.ChiaveOrdine) & "&modalitascheda=visualizza", ""))
                    Cella.Controls.Add(ButtonVisualizzaOrdine)
                    Row.Cells.Add(Cella)
                Else
                    ' Two empty cells (10% and 2%) keep each row at 15 cells when there is no
                    ' linked order.
                    Cella = New TableCell
                    Cella.Width = Unit.Percentage(10)
                    Row.Cells.Add(Cella)
                    Cella = New TableCell
                    Cella.Width = Unit.Percentage(2)
                    Row.Cells.Add(Cella)
                End If

                'quantita
                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Text = RigheDati.Current("UM")
                Row.Cells.Add(Cella)
                Cella = New TableCell
                Cella.Width = Unit.Percentage(8)
                Cella.HorizontalAlign = HorizontalAlign.Right
                ' Quantity uses the "N" format with NumeroDecimaliQuantita digits and the current
                ' culture's separators; with 2, a value of 1234.5 shows as 1234.50 with a group
                ' separator.
                Cella.Text = Decimal.Parse(CStr(RigheDati.Current("QUANTITA"))).ToString("N" & NumeroDecimaliQuantita)
                Row.Cells.Add(Cella)

                '/*VALUTA*/
                Cella = New TableCell
                Cella.Width = Unit.Percentage(3)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Text = RigheDati.Current("VALUTA")
                Row.Cells.Add(Cella)

                'totale
                Cella = New TableCell
                Cella.Width = Unit.Percentage(7)
                Cella.HorizontalAlign = HorizontalAlign.Right
                ' Line total formatted with the fixed two decimals of NumeroDecimaliTotali, next
                ' to the currency code in the preceding cell.
                Cella.Text = Decimal.Parse(CStr(RigheDati.Current("VATOT"))).ToString("N" & NumeroDecimaliTotali)
                Row.Cells.Add(Cella)

                'Cascade Menu
                StampaTabella_Body_CascadeMenu(Row, RigheDati, AgentiAutorizzati)

                'Aggiungo riga
                Table.Rows.Add(Row)

            End While

            Return Table


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the action button cell and its popup menu for one row, and also sets a double-click on
    ''' the whole row following the same mode rules as the invoice cell. Control IDs include the
    ''' row's CHIAVE so each row's button and menu are distinct.
    ''' </summary>
    Private Sub StampaTabella_Body_CascadeMenu(ByRef Row As TableRow, ByVal RigheDati As System.Collections.IEnumerator, ByVal AgentiAutorizzati As String)

        Try

            'Cella
            Dim Cella As TableCell = New TableCell
            Cella.Width = Unit.Percentage(2)
            Cella.HorizontalAlign = HorizontalAlign.Center

            'Creo Bottone per scatenare menu
            Dim ButtonMenu As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            ButtonMenu.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
            ButtonMenu.Attributes.Add("class", "ButtonDownload")

            Dim Label As String = ""
            If Language.ContainsKey("azioni") Then Label = Language("azioni") Else Label = "azioni"

            Dim CascadeMenu As ControlliGrafici.CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, Label)

            'Trucchetto che mi serve per rimanere in pagina se ho il più del doppio click a moad
            Dim ESISTECTAUTORIZZAZIONECHIAVETER As Boolean = False

            'Link Alla scheda
            Dim Percorso As String = "app=" & CodificaJs(Request("app"))
            Percorso &= "&page=9"
            Percorso &= "&chiavefattura=" & RigheDati.Current("CHIAVEFATTURA")
            Percorso &= "&provenienza=ricercaxrighe"
            GeneraUrl(Percorso, True, True, True, True)

            'ButtonVisualizza
            If Language.ContainsKey("visualizzafattura") Then Label = Language("visualizzafattura") Else Label = "visualizzafattura"
            ' View and view-in-new-tab are added for every row, whatever its lock or agent.
            CascadeMenu.AddButton("window.location.href = 'default.aspx?" + Percorso + "&modalitascheda=visualizza';", "ButtonAccept", Label)
            If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "VISUALIZZA" Then
                Row.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" + Percorso + "&modalitascheda=visualizza';")
                ESISTECTAUTORIZZAZIONECHIAVETER = True
            End If

            If Language.ContainsKey("visualizzafatturainnuovascheda") Then Label = Language("visualizzafatturainnuovascheda") Else Label = "visualizzafatturainnuovascheda"
            CascadeMenu.AddButton(Utility.CreaScriptCambioTab("default.aspx?" + Percorso + "&modalitascheda=visualizza", ""), "ButtonAccept", Label)
            If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "VISUALIZZAINNUOVASCHEDA" Then
                'Attivo chiave da tastiera e passaggio a scheda
                Row.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" + Percorso + "&modalitascheda=visualizza", ""))
                ESISTECTAUTORIZZAZIONECHIAVETER = True
            End If

            'Se esporta solo i record in cui l'agente è autorizzato a visualizzare
            If AgentiAutorizzati = "" OrElse ("," & AgentiAutorizzati & ",").Contains("," & RigheDati.Current("AGENTE") & ",") Then

                'ButtonModifica Cambiato per velocizzare 
                If (Not RigheDati.Current("INUSE")) OrElse (RigheDati.Current("INUSE") AndAlso RigheDati.Current("USERINUSE") & "" = Login.SessionID) Then
                    If Language.ContainsKey("modificafattura") Then Label = Language("modificafattura") Else Label = "modificafattura"
                    CascadeMenu.AddButton("window.location.href = 'default.aspx?" + Percorso + "&modalitascheda=modifica';", "ButtonModify", Label)
                    If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "MODIFICA" Then
                        Row.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" + Percorso + "&modalitascheda=modifica';")
                        ESISTECTAUTORIZZAZIONECHIAVETER = True
                    End If

                    If Language.ContainsKey("modificafatturainnuovascheda") Then Label = Language("modificafatturainnuovascheda") Else Label = "modificafatturainnuovascheda"
                    CascadeMenu.AddButton(Utility.CreaScriptCambioTab("default.aspx?" + Percorso + "&modalitascheda=modifica", ""), "ButtonModify", Label)
                    If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "") = "MODIFICAINNUOVASCHEDA" Then
                        'Attivo chiave da tastiera e passaggio a scheda
                        Row.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" + Percorso + "&modalitascheda=modifica", ""))
                        ESISTECTAUTORIZZAZIONECHIAVETER = True
                    End If
                End If
            End If

            ' The menu goes into the control's own collection rather than the cell; LinkToControl
            ' ties it to the row's button so a left click opens it to the right.
            Me.Controls.Add(CascadeMenu)

            'Collego
            CascadeMenu.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra)
            Cella.Controls.Add(ButtonMenu)

            'Aggiungo Cella
            Row.Cells.Add(Cella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the pager. Every button URL carries full state through GeneraUrl, including the
    ''' ActualPage shown and the TotalPage just counted by the body, and the button IDs match the
    ''' keyboard bindings made in StampaTabella.
    ''' </summary>
    Private Function StampaTabella_Paginazione() As Table

        Try

            'Footer
            Dim Tabella As Table = New Table
            Tabella.CssClass = "FooterTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0

            Dim Riga As TableRow = New TableRow
            Riga.CssClass = "Pager"

            'Cella Paginazione
            Dim Cella As TableCell = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center

            'Pulsante freccia indietro (<<)
            Dim ButtonLastStart As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            ButtonLastStart.ID = "PageStart"
            ButtonLastStart.Attributes.Add("Class", "LeftArrowAll")

            If Language.ContainsKey("start") Then ButtonLastStart.Attributes.Add("Title", Language("start")) Else ButtonLastStart.Attributes.Add("Title", "start")
            Dim Url As String = "app=" + CodificaJs(Request("app"))
            Url &= "&page=" + CodificaJs(Request("page"))
            Url &= "&azione=pagestart"
            ' pagestart resets to page 1 on the server, so the posted actualpage only serves as
            ' context.
            GeneraUrl(Url, True, True, True, True)
            ButtonLastStart.Attributes.Add("onclick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "','POST');")
            Cella.Controls.Add(ButtonLastStart)

            'Pulsante freccia indietro (<)
            Dim ButtonBack As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            ButtonBack.ID = "PageBackward"
            ButtonBack.Attributes.Add("Class", "LeftArrow")

            If Language.ContainsKey("backward") Then ButtonBack.Attributes.Add("Title", Language("backward")) Else ButtonBack.Attributes.Add("Title", "backward")
            Url = "app=" + CodificaJs(Request("app"))
            Url &= "&page=" + CodificaJs(Request("page"))
            Url &= "&azione=pagebackward"
            GeneraUrl(Url, True, True, True, True)
            ButtonBack.Attributes.Add("onclick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "','POST');")

            Cella.Controls.Add(ButtonBack)

            Dim Label As Label = New Label
            Label.CssClass = "Label"
            If Language.ContainsKey("page") Then Label.Text = Language("page") Else Label.Text = "page"
            Cella.Controls.Add(Label)

            Dim InputText As TextBox = New TextBox
            InputText.CssClass = "InputPage"
            InputText.ID = "InputPage"
            InputText.MaxLength = 5
            InputText.Attributes.Add("Size", "5")
            ' Shows the page after the Page* methods and the request have been applied, so a
            ' clamped value is what the user sees.
            InputText.Text = ActualPage.ToString
            Cella.Controls.Add(InputText)

            Label = New Label
            Label.CssClass = "Label"
            If Language.ContainsKey("of") Then Label.Text = Language("of") Else Label.Text = "of"
            ' Shows the total from the current count, e.g. "of 3" for 45 rows at 20 per page.
            Label.Text &= " " + TotalPage.ToString
            Cella.Controls.Add(Label)

            'Pulsante Vai
            Dim ButtonGo As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            ButtonGo.Attributes.Add("Class", "ButtonGo")
            Url = "app=" + CodificaJs(Request("app"))
            Url &= "&page=" + CodificaJs(Request("page"))
            Url &= "&azione=pagego"
            GeneraUrl(Url, True, True, True, True)
            ' The quotes splice a browser-side expression into the single-quoted URL, so the
            ' number typed in InputPage is read and encoded at click time, not when the page is
            ' built.
            Url &= "&inputpage='+ encodeURIComponent(" + Me.ClientID + "_InputPage.value) + '"

            ButtonGo.Attributes.Add("onclick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "','POST');")
            If Language.ContainsKey("go") Then ButtonGo.Value = Language("go") Else ButtonGo.Value = "go"
            Cella.Controls.Add(ButtonGo)

            'Pulsante freccia avanti (>)
            Dim ButtonForward As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            ButtonForward.ID = "PageForward"
            ButtonForward.Attributes.Add("Class", "RightArrow")

            If Language.ContainsKey("forward") Then ButtonForward.Attributes.Add("Title", Language("forward")) Else ButtonForward.Attributes.Add("Title", "forward")
            Url = "app=" + CodificaJs(Request("app"))
            Url &= "&page=" + CodificaJs(Request("page"))
            Url &= "&azione=pageforward"
            GeneraUrl(Url, True, True, True, True)
            ButtonForward.Attributes.Add("onclick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "')")
            Cella.Controls.Add(ButtonForward)

            'Pulsante freccia avanti (>>)
            Dim ButtonLastEnd As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton
            ButtonLastEnd.ID = "PageEnd"
            ButtonLastEnd.Attributes.Add("Class", "RightArrow")

            If Language.ContainsKey("end") Then ButtonLastEnd.Attributes.Add("Title", Language("end")) Else ButtonLastEnd.Attributes.Add("Title", "end")
            Url = "app=" + CodificaJs(Request("app"))
            Url &= "&page=" + CodificaJs(Request("page"))
            Url &= "&azione=pageend"
            GeneraUrl(Url, True, True, True, True)
            ButtonLastEnd.Attributes.Add("onclick", "AjaxExecute('" + Url + "','" + CodificaJs(Request("container1")) + "')")
            Cella.Controls.Add(ButtonLastEnd)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Funzioni Pagine Pagination"
    ''' <summary>
    ''' Steps back one page with a floor of 1: page 3 goes to 2, page 1 stays 1.
    ''' </summary>
    Private Sub PageBackward()
        If ActualPage > 1 Then
            ActualPage -= 1
        Else
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Steps forward until TotalPage: with 3 pages, page 2 goes to 3 and page 3 stays 3. A page
    ''' below 1 jumps straight to TotalPage.
    ''' </summary>
    Private Sub PageForward()
        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage += 1
        Else
            ActualPage = TotalPage
        End If
    End Sub

    Private Sub PageStart()
        ActualPage = 1
    End Sub

    ''' <summary>
    ''' Uses the posted TotalPage, which the body then recounts; the page number still refers to the
    ''' previous count.
    ''' </summary>
    Private Sub PageEnd()
        ActualPage = TotalPage
    End Sub

    ''' <summary>
    ''' A number typed in the pager: input that ValidateString with NUMERIC_ turns blank counts as
    ''' 0, then the value is clamped to 1 to TotalPage. With 3 pages, "7" becomes 3 and "0" becomes
    ''' 1.
    ''' </summary>
    Private Sub PageGo()
        If Utility.ValidateString(Request("inputpage"), TelnoVan.TelnoVan.MatchType.NUMERIC_).Trim = "" Then
            ActualPage = 0
        Else
            ActualPage = Long.Parse(Utility.ValidateString(Request("inputpage"), TelnoVan.TelnoVan.MatchType.NUMERIC_))
        End If

        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub

#End Region

#Region "Funzioni Utilità"
    ''' <summary>
    ''' Appends the shared state to an action URL that is meant to sit inside a single-quoted
    ''' JavaScript string. Filter values are browser expressions spliced in with '+ ... +', read
    ''' from the inputs when clicked, so a search works with unsaved edits. Container adds the three
    ''' container ids; Paginazione and Ordinamento add the field values at the moment of the call.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String,
                          ByVal Container As Boolean,
                          ByVal Cerca As Boolean,
                          ByVal Paginazione As Boolean,
                          ByVal Ordinamento As Boolean)
        Try

            If Container Then
                Url &= "&container1=" + CodificaJs(Request("container1"))
                Url &= "&container2=" + CodificaJs(Request("container2"))
                Url &= "&container3=" + CodificaJs(Request("container3"))
            End If

            ' These client ids must match the IDs given in StampaTabella_Header_Filtri; the popups
            ' are read through their _Hidden elements.
            Url += "&cercanumerofattura='+ $('" + Me.ClientID + "_TextCercaNumeroFattura').value +'"
            Url += "&cercacausale='+ $('" + Me.ClientID + "_RicercaCercaCausale_Hidden').value +'"
            Url += "&findcliefatt='+ $('" + Me.ClientID + "_RicercaCercaClieFatt_Hidden').value +'"
            Url += "&findintestatario='+ $('" + Me.ClientID + "_RicercaCercaIntestatario_Hidden').value +'"
            Url += "&cercaprodotto='+ $('" + Me.ClientID + "_RicercaCercaProdotto').value +'"
            ' Year, month and day selectors are padded to 4, 2 and 2 digits and joined, so month 3
            ' becomes "03" in an 8-digit yyyyMMdd value that the body puts straight into SQL.
            Url += "&cercadatafatturada='+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaDa_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaDa_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaDa_Giorno').value,2) +'"
            Url += "&cercadatafatturaa='+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaA_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaA_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaA_Giorno').value,2) +'"

            ' The values of ActualPage and TotalPage at call time: the header gets the posted ones
            ' and the pager gets the recounted ones, because the body runs between the two.
            If Paginazione Then
                Url &= "&actualpage=" & ActualPage
                Url &= "&totalpage=" & TotalPage
            End If

            If Ordinamento Then
                Url &= "&orddettaglio=" & CodificaJs(Ord_Dettaglio)
                Url &= "&ordverso=" & CodificaJs(Ord_Verso)
            End If

            ' sezione is passed through on every URL, whatever the flags.
            Url &= "&sezione=" + CodificaJs(Request("sezione"))

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Escapes a value for a single-quoted JavaScript string; concatenating "" first turns Nothing
    ''' into an empty string, so absent request parameters encode as empty.
    ''' </summary>
    Private Function CodificaJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function
#End Region

End Class
