' Lists sales invoice lines, or pre-invoice lines when sezione is prefatture, with filters, column
' sorting, paging, lock markers and a per-row actions menu. Rendering takes two requests. A plain
' request emits three empty DIV containers and a script that posts back with azione=caricatabella.
' That AJAX request, or a later paging or sorting one, renders the toolbar, heading, filter row,
' data body and pager into the first container. No server state survives between requests:
' filters, page numbers and sort travel in query strings that GeneraUrl builds, partly from values
' read out of the page when the user clicks. InizializzaValori must run before any rendering,
' because every other method reads the fields it fills.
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
''' Each request builds a new instance. Every field below is filled again from the session, the
''' settings dictionaries and the query string. Only what the URLs built by GeneraUrl carry links
''' the initial render to the later AJAX calls.
''' </summary>
Public Class RicercaRigheFattura
    Inherits UserControl

    'UTILITY
    Private Utility As TelnoVan.TelnoVan

    'VARIABILI DI SESSIONE
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Function settings of the application named in the app request value, read once per request.
    ''' The keys used include RIGHEPERPAGINA, GESTISCIFATTURE, GESTISCIPREFATTURE,
    ''' VISUALIZZASOLOAUTORIZZATI, AGENTIAUTORIZZATI, AUTORIZZATUTTIAGENTI, PASSAASCHEDAINMODALITA
    ''' and the two default sort keys.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Settings stored under ImpostazioniPegaso. Here only GRUPMAGAABILITATI_CICLOATTIVO is used: a
    ''' comma-separated list of warehouse groups that narrows both the warehouse picker and the rows
    ''' the query returns.
    ''' </summary>
    Private ListaFunzioniImpostazioniPegaso As Dictionary(Of String, String)
    ''' <summary>
    ''' Application parameters. The FILTAGGR_* keys switch the optional filters on, and
    ''' VISUALIZZACLIEFAT adds the billing-client column. Most are read with Boolean.Parse, so a key
    ''' that exists with a value other than True or False throws inside the method reading it, and
    ''' that method's Catch only logs it.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Login structure taken from the session key PWLOGIN. It provides the company, language,
    ''' session id, linked element, company nation and the company database connection string used
    ''' by every query and popup here.
    ''' </summary>
    Private Login As StrutturaLogin

    'FUNZIONI DI OGGETTO
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    ''' <summary>
    ''' Kernel helpers built per request around Login. The invoice helper releases record locks and
    ''' computes line net prices.
    ''' </summary>
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    ''' <summary>
    ''' Returns the comma list of element codes the linked element may see. It feeds both the client
    ''' pickers and the ELEMENTO IN filter of the query.
    ''' </summary>
    Private FunzioniElementi As PWKernel.FunzioniElementi

    'VARIABILI
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' Page count sent back by the previous render in totalpage. PageForward, PageEnd and PageGo
    ''' clamp against this old value. StampaTabella_Body then overwrites it with the ceiling of the
    ''' current filter's row count divided by NumeroRighePerPagina, which comes from the
    ''' RIGHEPERPAGINA function setting.
    ''' </summary>
    Private TotalPage As Integer
    ''' <summary>
    ''' One-based page being shown. It feeds Utility.SQL_Paginate and is echoed into every paging
    ''' URL and into the pager's page box.
    ''' </summary>
    Private ActualPage As Integer
    ''' <summary>
    ''' Sort column. It is placed straight into ORDER BY once CreaStringOrder has checked it against
    ''' a letters-digits-underscore pattern. It must equal the column string passed to a sort button
    ''' for that button to show as active.
    ''' </summary>
    Private Ord_Dettaglio As String
    ''' <summary>
    ''' Sort direction word, crescente or decrescente. Comparisons lower-case it first. Any other
    ''' word gives ascending order in CreaStringOrder, and the active column's sort button then gets
    ''' no click handler.
    ''' </summary>
    Private Ord_Verso As String
    ''' <summary>
    ''' Digits after the decimal point for number formats. Quantities use NumeroDecimaliQuantita;
    ''' the net price and row total use NumeroDecimaliTotali, which is always 2.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Maximum number of suggestions shown by the autocomplete popups for causale, clients and
    ''' warehouses.
    ''' </summary>
    Private NumeroRigheAutocompletamento As Integer

    ''' <summary>
    ''' When the company parameter TRUNCATEDESC parses as True, the product cell also gets the
    ''' textTruncate class.
    ''' </summary>
    Private truncateDesc As Boolean = False
    ''' <summary>
    ''' Adds a net price column to the header, the filter row and the body, and shrinks the quantity
    ''' and total columns so the widths still add up to 100 percent.
    ''' </summary>
    Private VISUALIZZA_PREZZO_NETTO As Boolean

    ''' <summary>
    ''' Fixes the control ID so that ClientID is the same on the initial page and on every AJAX
    ''' request. The DOM ids that GeneraUrl reads and the ids in the keyboard mapping are all built
    ''' from ClientID and would not match otherwise.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ID = "RicercaRigheFattura"
    End Sub

    ''' <summary>
    ''' Dispatches on the azione request value. No value builds the containers and the start-up
    ''' script; caricatabella and the paging actions render the table. The dictionary and
    ''' InizializzaValori run first because every rendering method depends on them.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Read from the session before the Try, because the Utility instance on the next line is
        ' constructed from it.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            'IMPOSTA LA LINGUA
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")
            'INIZIALIZZA LE VARIABILI
            InizializzaValori()
            Select Case Request("azione")
                ' Load or reload request, sent by the start-up script, the search button and the
                ' sort buttons. This session's locks on invoice records are released before
                ' rendering, so any row still marked in use afterwards belongs to another session
                ' and gets the lock icon.
                Case "caricatabella"
                    'SBLOCCO LE TRIGHE FATTURE VENDITA EVENTUALMENTE BLOCCATE
                    FunzioniFattureVendita.SbloccaRecordFattureInTransito(False, "SessionID")
                    FunzioniFattureVendita.SbloccaRecordFattureVendita(False, Login.SessionID)
                    'STAMPA LA TABELLA
                    StampaTabella()
                ' Each paging action adjusts ActualPage from the posted values and then renders.
                ' The helper must run first because StampaTabella_Body paginates with ActualPage
                ' and the pager displays it.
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
                ' Plain page request. Only the empty containers and a script that posts
                ' azione=caricatabella with the incoming filters are emitted.
                Case Else
                    'CREA I CONTENITORI
                    CreaContainer()
            End Select
        Catch ex As Exception
            ' Errors in the dispatcher are logged under the fixed label PWNET instead of
            ' Login.Utente.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Fills every per-request field from the settings and the query string. An exception stops it
    ''' part-way and is only logged, so the fields after the failing step keep their defaults. For
    ''' example, a non-numeric actualpage leaves Ord_Dettaglio as Nothing, so CreaStringOrder falls
    ''' back to date order, and leaves NumeroRighePerPagina at 0.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            'INIZIALIZZA LE FUNZIONI
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaFunzioniImpostazioniPegaso = Utility.GetFunctions("ImpostazioniPegaso", "", True, False)
            'INIZIALIZZA I PARAMETRI
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            'ISTANZA DI OGGET
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            'PAGINAZIONE
            If Request("actualpage") <> "" Then
                ' An empty actualpage or totalpage means page 1 of 1. A non-numeric value makes
                ' Integer.Parse throw, which ends initialization at this point.
                ActualPage = Integer.Parse(Request("actualpage"))
            Else
                ActualPage = 1
            End If
            If Request("totalpage") <> "" Then
                TotalPage = Integer.Parse(Request("totalpage"))
            Else
                TotalPage = 1
            End If
            'ORDINAMENTO
            If (Request("orddettaglio") & "").Trim <> "" Then
                ' Sort column priority: the request value, then ORDINAMENTODEFAULTRICERCAFATTURA
                ' when it is not blank, then NUMEROFATTURA.
                Ord_Dettaglio = Request("orddettaglio")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTRICERCAFATTURA") AndAlso (ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA") & "").Trim <> "" Then
                    Ord_Dettaglio = ListaFunzioni("ORDINAMENTODEFAULTRICERCAFATTURA")
                Else
                    Ord_Dettaglio = "NUMEROFATTURA"
                End If
            End If
            ' Same priority for the direction. The configured default is lower-cased here; the
            ' request value is kept as sent and lower-cased where it is compared, so Decrescente
            ' and decrescente behave alike.
            If (Request("ordverso") & "").Trim <> "" Then
                Ord_Verso = Request("ordverso")
            Else
                If ListaFunzioni.ContainsKey("ORDINAMENTODEFAULTVERSORICERCAFATTURA") AndAlso (ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAFATTURA") & "").Trim <> "" Then
                    Ord_Verso = ListaFunzioni("ORDINAMENTODEFAULTVERSORICERCAFATTURA").ToLower
                Else
                    Ord_Verso = "decrescente"
                End If
            End If
            'NUMERO DECIMALI
            NumeroDecimaliValori = ListaParametri.GetInt("NUMERODECIMALIVALORI", 2, Integer.MinValue, Integer.MaxValue)
            ' The quantity digit count becomes the format string N plus the count. With 3, the
            ' value 1234.5 shows as 1,234.500 under an English culture.
            NumeroDecimaliQuantita = ListaParametri.GetInt("NUMERODECIMALIQUANTITA", 2, Integer.MinValue, Integer.MaxValue)
            NumeroDecimaliSconti = ListaParametri.GetInt("NUMERODECIMALISCONTI", 2, Integer.MinValue, Integer.MaxValue)
            ' Totals always use two decimals, whatever the parameters say.
            NumeroDecimaliTotali = 2
            'NUMERO MASSIMO DI RIGHE DA VISUALIZZARE PER L'AUTOCOMPLETAMENTO
            NumeroRigheAutocompletamento = ListaParametri.GetInt("RIGHEXAUTOCOMPLETAMENTO", 4, Integer.MinValue, Integer.MaxValue)
            ' Company-level flag. When present and not blank it must parse as a Boolean; otherwise
            ' the exception ends initialization, and the page size and net price flag below are
            ' not read.
            If Login.ParametriAziendali.ContainsKey("TRUNCATEDESC") Then
                If (Login.ParametriAziendali("TRUNCATEDESC") & "").Trim <> "" Then
                    truncateDesc = Boolean.Parse((Login.ParametriAziendali("TRUNCATEDESC") & "").Trim)
                End If
            End If
            'RIGHE PER PAGINA
            NumeroRighePerPagina = ListaFunzioni.GetInt("RIGHEPERPAGINA", 20, Integer.MinValue, Integer.MaxValue)

            ' Switches on the net price column. It is read with GetFlag, as
            ' FILTAGGR_FORNITORESUGGERITO is, rather than with Boolean.Parse.
            VISUALIZZA_PREZZO_NETTO = ListaParametri.GetFlag("VISUALIZZAPREZZONETTO", False)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Emits three empty DIVs and a script that posts the first load. The containers let later AJAX
    ''' responses target separate regions. The table goes into the first. Exports, popups and the
    ''' detailed search use the second. Date pickers and lock information use the third.
    ''' </summary>
    Private Sub CreaContainer()
        Try
            'PRIMO CONTAINER
            Dim Container1 As New HtmlGenericControl("DIV")
            Container1.ID = "Container1"
            Me.Controls.Add(Container1)
            'SECONDO CONTAINER
            Dim Container2 As New HtmlGenericControl("DIV")
            Container2.ID = "Container2"
            Me.Controls.Add(Container2)
            'TERZO CONTAINER
            Dim Container3 As New HtmlGenericControl("DIV")
            Container3.ID = "Container3"
            Me.Controls.Add(Container3)

            'SCRIPT DI CREAZIONE
            Dim Script As New HtmlGenericControl("SCRIPT")
            Dim Param As String
            Param = "app=" & Request("app")
            Param &= "&page=" & Request("page")
            Param &= "&azione=caricatabella"
            ' Each container id is sent as ClientID, an underscore and the DIV ID, which is the
            ' client id these children receive. Later responses can therefore address the same
            ' DIVs by these strings.
            Param &= "&container1=" & Me.ClientID & "_" & Container1.ID
            Param &= "&container2=" & Me.ClientID & "_" & Container2.ID
            Param &= "&container3=" & Me.ClientID & "_" & Container3.ID
            'PAGINAZIONE
            Param &= "&actualpage=" & Request("actualpage")
            ' Paging and sort values are forwarded exactly as received. Blank ones fall back to
            ' the defaults in InizializzaValori when the AJAX request arrives.
            Param &= "&totalpage=" & Request("totalpage")
            'ORDINAMENTO
            Param &= "&orddettaglio=" & Request("orddettaglio")
            Param &= "&ordverso=" & Request("ordverso")
            'PARAMETRI PER LA RICERCA
            Param &= "&cercanumeroddt=" & Request("cercanumeroddt")
            ' Search values present in the incoming URL are forwarded, so a page opened with
            ' filters in its query string loads already filtered.
            Param &= "&cercacausale=" & Request("cercacausale")
            Param &= "&cercaintestatario=" & Request("cercaintestatario")
            Param &= "&cercaprodotto=" & Request("cercaprodotto")
            Param &= "&sezione=" & Request("sezione")

            'VARIABILI DI FILTRO
            Param &= "&cercanumerofattura=" & Request("cercanumerofattura")
            Param &= "&findclieint=" & Request("findclieint")
            ' Optional filters are forwarded only when their parameter is enabled, under the same
            ' conditions GeneraUrl and StampaTabella_Body use for the same filters.
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then
                Param += "&findcliefatt=" & Request("findcliefatt")
            End If
            Param &= "&findcliesped=" & Request("findcliesped")
            Param &= "&cercarifddt=" & Request("cercarifddt")
            Param &= "&cercadatafatturada=" & Request("cercadatafatturada")
            Param &= "&cercadatafatturaa=" & Request("cercadatafatturaa")
            'AGGIUNTIVI
            If ListaParametri.ContainsKey("FILTAGGR_ASSOCIAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_ASSOCIAZIONE")) Then
                Param &= "&findassociazione=" & Request("findassociazione")
            End If
            If ListaParametri.ContainsKey("FILTAGGR_MODPAGAMENTO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MODPAGAMENTO")) Then
                Param &= "&findmodpag=" & Request("findmodpag")
            End If
            If ListaParametri.ContainsKey("FILTAGGR_CONSORZIO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CONSORZIO")) Then
                Param &= "&findconsorzio=" & Request("findconsorzio")
            End If
            If ListaParametri.ContainsKey("FILTAGGR_MAGAZZINO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MAGAZZINO")) Then
                Param += "&findmagazzino=" & Request("findmagazzino")
            End If
            If ListaParametri.ContainsKey("FILTAGGR_DATACREAZIONERIGA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_DATACREAZIONERIGA")) Then
                Param += "&finddatacreazione=" & Request("finddatacreazione")
            End If
            If ListaParametri.ContainsKey("FILTAGGR_AGENTE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_AGENTE")) Then
                Param += "&findagente=" & Request("findagente")
            End If
            If ListaParametri.ContainsKey("FILTAGGR_CAPOZONA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CAPOZONA")) Then
                Param += "&findcapozona=" & Request("findcapozona")
            End If
            If ListaParametri.ContainsKey("FILTAGGR_CODIVA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CODIVA")) Then
                Param += "&findassogiva=" & Request("findassogiva")
            End If
            If ListaParametri.GetFlag("FILTAGGR_FORNITORESUGGERITO", False) Then
                Param += $"&findfornitoresuggerito={Request("findfornitoresuggerito")}"
            End If

            ' The geographic area value is always forwarded, because the area dropdown is always
            ' rendered.
            Param += $"&itaest={Request("itaest")}"

            ' JavaScriptStringEncode escapes quotes and backslashes in the forwarded values, so
            ' the parameter string stays a single single-quoted JavaScript literal. The script is
            ' added after the three containers, so they come before it in the markup.
            Script.InnerHtml &= "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Param) & "','" & Me.ClientID & "_" & Container1.ID & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the whole table for the AJAX response. It emits the tab script, the toolbar and the
    ''' heading with the optional filters, then a ScrollTable whose header, body and optional pager
    ''' footer are built by the methods below. One ODBC connection is opened here and passed to the
    ''' body, which uses it for the count, the page query and the description lookups.
    ''' </summary>
    Private Sub StampaTabella()
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'SCRIPT DI AGGIORANMENTO DELLE TAB
            Dim ScriptAggiornaTab As New HtmlGenericControl("SCRIPT")
            ' Script from Utility that updates the tab titles with these fixed labels.
            ScriptAggiornaTab.InnerHtml = Utility.CreaScriptAggirnaTab("Fatt Vendita", "Ricerca Righe Fatture Vendita", "")
            Me.Controls.Add(ScriptAggiornaTab)
            'TOOLBAR
            StampaTabella_ToolBar()
            'TABELLA DI INTESTAZIONE
            StampaTabella_Intestazione()
            'TABELLA 
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollricercarighefattura", 96, False, 0, True, True)
            Me.Controls.Add(ScrollTable)
            'HEADER
            ScrollTable.Header = StampaTabella_Header()
            'BODY
            ScrollTable.Body = StampaTabella_Body(DBData)
            'FOOTER
            Dim KBMapping As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the search button created in the filter row, whose client id is
            ' ClientID followed by _ButtonCerca.
            KBMapping.EnterKey = Me.ClientID & "_ButtonCerca"
            ' StampaTabella_Body has already recomputed TotalPage, so the pager and its key
            ' bindings appear only when the current filter yields more than one page. For example,
            ' 45 rows at 20 per page give 3 pages, so both are added.
            If TotalPage > 1 Then
                ScrollTable.Footer = StampaTabella_Paginazione()
                KBMapping.PageDownKey = Me.ClientID & "_PageForward"
                KBMapping.PageUpKey = Me.ClientID & "_PageBackward"
                KBMapping.StartKey = Me.ClientID & "_PageStart"
                KBMapping.EndKey = Me.ClientID & "_PageEnd"
            End If
            'GESTIONE DELLA MAPPATURA DELLA TASTIERA
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, KBMapping, "ricercarighefattura")
            Me.Controls.Add(KeyboardManager)
            'CHIUSURA DATABASE DATI
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when an exception skipped the Close above.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the toolbar: a new-document button when permitted, an Excel export and a return to
    ''' the desktop, each bound to a function key. The toolbar is added to the page only at the end,
    ''' so an exception in any step leaves the whole toolbar out.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()
        Try
            'CREA I BOTTONI PER LA GESTIONE DEL FORM
            Dim Toolbar As New ControlliGrafici.ToolBar(Login, "toolricercarighefattura", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Dim ToolTipText As String = ""
            ' In the prefatture section the new button depends only on GESTISCIPREFATTURE, which
            ' is checked for an empty value before it is parsed.
            If (Request("sezione") & "").Trim = "prefatture" Then
                If ListaFunzioni.ContainsKey("GESTISCIPREFATTURE") AndAlso
                 ListaFunzioni("GESTISCIPREFATTURE") <> "" AndAlso
                  Boolean.Parse(ListaFunzioni("GESTISCIPREFATTURE") & "") Then
                    'TASTO PER GESTIRE LA NUOVA FATTURA
                    If Language.ContainsKey("nuovaprefattura") Then
                        ToolTipText = Language("nuovaprefattura")
                    Else
                        ToolTipText = "nuovaprefattura"
                    End If
                    Toolbar.AddButton("window.location.href='default.aspx?app=" & Request("app") & "&page=" & "2&sezione=prefatture'",
                              "ButtonAdd",
                              ToolTipText,
                              ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key,
                              Nothing)
                End If
            Else

                ' For invoices, both the GESTISCIFATTURE parameter and the GESTISCIFATTURE
                ' function setting must be True. An empty or non-Boolean parameter value makes
                ' Boolean.Parse throw, and the Catch leaves the toolbar out.
                If (ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso
                    Boolean.Parse(ListaParametri("GESTISCIFATTURE") & "") AndAlso
                    ListaFunzioni.ContainsKey("GESTISCIFATTURE")) AndAlso
                    Boolean.Parse(ListaFunzioni("GESTISCIFATTURE") & "") Then

                    'TASTO PER GESTIRE LA NUOVA FATTURA
                    If Language.ContainsKey("nuovafattura") Then
                        ToolTipText = Language("nuovafattura")
                    Else
                        ToolTipText = "nuovafattura"
                    End If
                    Toolbar.AddButton("window.location.href='default.aspx?app=" & Request("app") & "&page=" & "2'",
                                      "ButtonAdd",
                                      ToolTipText,
                                      ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key,
                                      Nothing)
                End If
            End If


            'APERTURA DELLA PAGINA
            Dim OpenParam As String
            ' The export request goes to page 3 with azione generastamparighefatture and the
            ' ricercarighe report.
            OpenParam = "app=" & Request("app")
            OpenParam &= "&page=" & 3
            OpenParam &= "&azione=generastamparighefatture"

            OpenParam &= "&report=ricercarighe"

            ' Adds the containers, the filter values read from the page at click time and the
            ' current sort. It does not add actualpage or totalpage.
            GeneraUrl(OpenParam, True, True, False, True)
            If (Request("sezione") & "").Trim = "prefatture" Then
                'TASTO PER STAMPARE IN EXCEL
                If Language.ContainsKey("generaxlsrigheprefatture") Then
                    ToolTipText = Language("generaxlsrigheprefatture")
                Else
                    ToolTipText = "generaxlsrigheprefatture"
                End If
                ' The URL holds JavaScript concatenation fragments from GeneraUrl, so it works
                ' only inside this single-quoted AjaxExecute argument. The response goes to the
                ' second container.
                Toolbar.AddButton("AjaxExecute('" & OpenParam & "','" & Request("container2") & "','POST');",
                              "ButtonFileXls",
                              ToolTipText,
                              ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F9Key,
                              Nothing)
            Else
                'TASTO PER STAMPARE IN EXCEL
                If Language.ContainsKey("generaxlsrighefatture") Then
                    ToolTipText = Language("generaxlsrighefatture")
                Else
                    ToolTipText = "generaxlsrighefatture"
                End If
                Toolbar.AddButton("AjaxExecute('" & OpenParam & "','" & Request("container2") & "','POST');",
                              "ButtonFileXls",
                              ToolTipText,
                              ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F9Key,
                              Nothing)
            End If

            'TASTO PER TORNARE AL DESKTOP
            If Language.ContainsKey("tornaadesktop") Then
                ToolTipText = Language("tornaadesktop")
            Else
                ToolTipText = "tornaadesktop"
            End If
            ' Returns to page 1 of the same application, bound to F12.
            Toolbar.AddButton("window.location.href = 'default.aspx?app=" & Request("app") & "&page=1';",
                              "ButtonDesktop",
                              ToolTipText,
                              ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F12Key,
                              Nothing)

            'AGGIUNTA DEL TOOLBAR
            Me.Controls.Add(Toolbar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Heading table with one row: the user's icon, the section title and the optional filter
    ''' block, at 6, 10 and 80 percent width.
    ''' </summary>
    Private Sub StampaTabella_Intestazione()
        Try
            'CREA LA TABELLA
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 1
            'AGGIUNTA DELLE COLONNE
            Dim Row As New TableRow
            Dim Cell As TableCell
            'CELLA 1
            Cell = New TableCell
            Cell.Width = Unit.Percentage(6)
            Cell.RowSpan = 2
            Dim Icon As New HtmlGenericControl("DIV")
            Icon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.VerticalAlign = VerticalAlign.Top
            Cell.Controls.Add(Icon)
            Row.Cells.Add(Cell)
            'CELLA 2
            Cell = New TableCell
            Cell.Width = Unit.Percentage(10)
            ' The title switches on sezione, as every section-dependent label in this control
            ' does.
            If (Request("sezione") & "").Trim = "prefatture" Then
                If Language.ContainsKey("elencoprefatturevendita") Then
                    Cell.Text = Language("elencoprefatturevendita")
                Else
                    Cell.Text = "elencoprefatturevendita"
                End If
            Else
                If Language.ContainsKey("elencofatturevendita") Then
                    Cell.Text = Language("elencofatturevendita")
                Else
                    Cell.Text = "elencofatturevendita"
                End If
            End If
            Row.Cells.Add(Cell)
            'CELLA 3
            Cell = New TableCell
            Cell.Width = Unit.Percentage(80)
            ' If the filter method returns Nothing, adding it to the cell throws, and the Catch
            ' below leaves the whole heading out.
            Cell.Controls.Add(StampaTabella_Intestazione_FiltriAgg())
            Row.Cells.Add(Cell)
            'AGGIUNTA DELLA RIGA AL BODY
            Table.Rows.Add(Row)
            'AGGIUNTA DELLA TABELLA AL FORM
            Me.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the optional filter block: one labelled field for each enabled FILTAGGR_* parameter,
    ''' plus the area dropdown, which is always present. The control IDs set here must match the ids
    ''' GeneraUrl reads; for example, SearchMagazzino pairs with ClientID_SearchMagazzino_Hidden.
    ''' The request names restored here must match the names GeneraUrl sends.
    ''' </summary>
    Private Function StampaTabella_Intestazione_FiltriAgg() As HtmlGenericControl
        Try

            ' Set to True and never changed, so the display:none style is not applied.
            Dim Visible As Boolean = True

            'CREA IL DIV CONTENITORE DEI FILTRI
            Dim FiltriDiv As New HtmlGenericControl("DIV")
            FiltriDiv.ID = "IntFiltriAgg"
            If Not Visible Then
                FiltriDiv.Attributes.Add("style", "display:none")
            End If

            Dim DivField As HtmlGenericControl
            Dim Label As Label
            Dim TextBox As TextBox
            Dim Popup As PopUpRicerca.PopupRicerca
            Dim SelezionaData As SelezionaData.SelezionaData
            Dim Listitem As ListItem
            Dim Droplist As DropDownList

            ' Each field block is LabelWidth pixels wide, and FieldWidth sizes the popups inside.
            Dim LabelWidth As Integer = 300
            Dim FieldWidth As Integer = 150

            'RENDER DELLE COLONNE AGGIUTIVE DINAMICHE
            If ListaParametri.ContainsKey("FILTAGGR_DATACREAZIONERIGA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_DATACREAZIONERIGA")) Then

                ' Creation-date filter. The picker ID SEARCHDATACREAZIONE produces the _Anno,
                ' _Mese and _Giorno parts that GeneraUrl joins into yyyyMMdd.
                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
                'LABEL
                Label = New Label
                Label.Attributes.Add("class", "label")
                If Language.ContainsKey("datacreazione") Then
                    Label.Text = Language("datacreazione")
                    Label.ToolTip = Language("datacreazione")
                Else
                    Label.Text = "datacreazione"
                    Label.ToolTip = "datacreazione"
                End If
                Label.Text &= " "
                DivField.Controls.Add(Label)
                SelezionaData = New SelezionaData.SelezionaData(Login, "SEARCHDATACREAZIONE", Request("container3") & "", False)
                SelezionaData.Width = Unit.Percentage(85)
                'VALORE SELEZIONATO
                If Utility.IsDate(Request("finddatacreazione") & "") Then
                    ' The previous choice is restored only when the request value passes
                    ' Utility.IsDate, so a blank or partial value leaves the picker empty.
                    SelezionaData.Parse(Request("finddatacreazione") & "")
                End If
                DivField.Controls.Add(SelezionaData)
                FiltriDiv.Controls.Add(DivField)
            End If

            If ListaParametri.ContainsKey("FILTAGGR_MAGAZZINO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MAGAZZINO")) Then

                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
                'LABEL
                Label = New Label
                Label.Attributes.Add("class", "label")
                If Language.ContainsKey("magazzino") Then
                    Label.Text = Language("magazzino")
                    Label.ToolTip = Language("magazzino")
                Else
                    Label.Text = "magazzino"
                    Label.ToolTip = "magazzino"
                End If
                Label.Text &= " "
                DivField.Controls.Add(Label)
                ' The warehouse picker accepts several codes. They reach the server as a comma
                ' list and become an IN clause in StampaTabella_Body. Suggestions are ordered by
                ' description and start after one typed character.
                Popup = New PopUpRicerca.PopupRicerca(Login, "SearchMagazzino", "an_magazzini", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                'PROPRIETA'
                Popup.CodeField = "CODICE"
                Popup.DescriptionField = "DESCRIZIONE"
                Popup.Width = Unit.Pixel(FieldWidth)
                Popup.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                Popup.NumeroMinimoCaratteriXAutocompletamentoValue = 1
                Popup.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
                Popup.orderBy = "DESCRIZIONE"
                'SE ABILITATO IL GRUPPO DI MAGAZZINO
                If ListaFunzioniImpostazioniPegaso.ContainsKey("GRUPMAGAABILITATI_CICLOATTIVO") AndAlso (ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim <> "" Then
                    ' When warehouse groups are configured, the picker lists only warehouses in
                    ' those groups. A setting of G1,G2 has its commas replaced and is wrapped,
                    ' giving CODICEGRUPPO IN ('G1','G2').
                    Popup.Filter = "CODICEGRUPPO IN ('" + Utility.ValidateString((ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim.Replace(",", "','"), MatchType.Generic) + "')"
                End If
                'VALORE SELEZIONATO
                If (Request("findmagazzino") & "").Trim <> "" Then
                    Popup.Value = Request("findmagazzino") & ""
                End If
                'AGGIUNTA DEL CONTROLLO AL FILTRO
                DivField.Controls.Add(Popup)
                FiltriDiv.Controls.Add(DivField)
            End If

            ' The consortium, association, agent and zone-head pickers all read an_enti and differ
            ' only in their TIPO condition. Each shows CODICE as the code and RAGIONE as the
            ' description.
            If ListaParametri.ContainsKey("FILTAGGR_CONSORZIO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CONSORZIO")) Then

                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
                'LABEL
                Label = New Label
                Label.Attributes.Add("class", "label")
                If Language.ContainsKey("consorzio") Then
                    Label.Text = Language("consorzio")
                    Label.ToolTip = Language("consorzio")
                Else
                    Label.Text = "consorzio"
                    Label.ToolTip = "consorzio"
                End If
                Label.Text &= " "
                DivField.Controls.Add(Label)
                Popup = New PopUpRicerca.PopupRicerca(Login, "SearchConsorzio", "an_enti", Request("container2") & "", Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                Popup.Width = Unit.Pixel(FieldWidth)
                'PROPRIETA'
                Popup.CodeField = "CODICE"
                Popup.DescriptionField = "RAGIONE"
                Popup.Filter = "TIPO='CONSORZIO'"
                'VALORE SELEZIONATO
                If (Request("findconsorzio") & "").Trim <> "" Then
                    Popup.Value = Request("findconsorzio") & ""
                End If
                'AGGIUNTA DEL CONTROLLO AL FILTRO
                DivField.Controls.Add(Popup)
                FiltriDiv.Controls.Add(DivField)
            End If

            If ListaParametri.ContainsKey("FILTAGGR_ASSOCIAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_ASSOCIAZIONE")) Then

                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
                'LABEL
                Label = New Label
                Label.Attributes.Add("class", "label")
                If Language.ContainsKey("associazione") Then
                    Label.Text = Language("associazione")
                    Label.ToolTip = Language("associazione")
                Else
                    Label.Text = "associazione"
                    Label.ToolTip = "associazione"
                End If
                Label.Text &= " "
                DivField.Controls.Add(Label)
                Popup = New PopUpRicerca.PopupRicerca(Login, "SearchAssociazione", "an_enti", Request("container2") & "", Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                Popup.Width = Unit.Pixel(FieldWidth)
                'PROPRIETA'
                Popup.CodeField = "CODICE"
                Popup.DescriptionField = "RAGIONE"
                Popup.Filter = "TIPO='ASSOCIAZIONE'"
                'VALORE SELEZIONATO
                If (Request("findassociazione") & "").Trim <> "" Then
                    Popup.Value = Request("findassociazione") & ""
                End If
                'AGGIUNTA DEL CONTROLLO AL FILTRO
                DivField.Controls.Add(Popup)
                FiltriDiv.Controls.Add(DivField)
            End If

            ' The payment-mode label takes its text from the short key modpag and its tooltip from
            ' modopagamento.
            If ListaParametri.ContainsKey("FILTAGGR_MODPAGAMENTO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MODPAGAMENTO")) Then

                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
                'LABEL
                Label = New Label
                Label.Attributes.Add("class", "label")
                If Language.ContainsKey("modpag") Then
                    Label.Text = Language("modpag")
                Else
                    Label.Text = "modpag"
                End If
                If Language.ContainsKey("modopagamento") Then
                    Label.ToolTip = Language("modopagamento")
                Else
                    Label.ToolTip = "modopagamento"
                End If
                Label.Text &= " "
                DivField.Controls.Add(Label)
                Popup = New PopUpRicerca.PopupRicerca(Login, "SearchModPag", "an_modpag", Request("container2") & "", Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                Popup.Width = Unit.Pixel(FieldWidth)
                'PROPRIETA'
                Popup.CodeField = "CODICE"
                Popup.DescriptionField = "DESCRIZIONE"
                'VALORE SELEZIONATO
                If (Request("findmodpag") & "").Trim <> "" Then
                    Popup.Value = Request("findmodpag") & ""
                End If
                'AGGIUNTA DEL CONTROLLO AL FILTRO
                DivField.Controls.Add(Popup)
                FiltriDiv.Controls.Add(DivField)
            End If

            If ListaParametri.ContainsKey("FILTAGGR_AGENTE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_AGENTE")) Then

                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
                'LABEL
                Label = New Label
                Label.Attributes.Add("class", "label")
                If Language.ContainsKey("agente") Then
                    Label.Text = Language("agente")
                    Label.ToolTip = Language("agente")
                Else
                    Label.Text = "agente"
                    Label.ToolTip = "agente"
                End If
                Label.Text &= " "
                DivField.Controls.Add(Label)
                Popup = New PopUpRicerca.PopupRicerca(Login, "searchAgente", "an_enti", Request("container2") & "", Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                Popup.Width = Unit.Pixel(FieldWidth)
                'PROPRIETA'
                Popup.CodeField = "CODICE"
                Popup.DescriptionField = "RAGIONE"
                Popup.Filter = "TIPO='AGENTE'"
                'VALORE SELEZIONATO
                If (Request("findagente") & "").Trim <> "" Then
                    Popup.Value = Request("findagente") & ""
                End If
                'AGGIUNTA DEL CONTROLLO AL FILTRO
                DivField.Controls.Add(Popup)
                FiltriDiv.Controls.Add(DivField)
            End If


            ' The zone-head picker lists agents whose CAPOZONA equals their own CODICE.
            If ListaParametri.ContainsKey("FILTAGGR_CAPOZONA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CAPOZONA")) Then
                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
                'LABEL
                Label = New Label
                Label.Attributes.Add("class", "label")
                If Language.ContainsKey("capozona") Then
                    Label.Text = Language("capozona")
                    Label.ToolTip = Language("capozona")
                Else
                    Label.Text = "capozona"
                    Label.ToolTip = "capozona"
                End If
                Label.Text &= " "
                DivField.Controls.Add(Label)
                Popup = New PopUpRicerca.PopupRicerca(Login, "searchCapoZona", "an_enti", Request("container2") & "", Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                Popup.Width = Unit.Pixel(FieldWidth)
                'PROPRIETA'
                Popup.CodeField = "CODICE"
                Popup.DescriptionField = "RAGIONE"
                Popup.Filter = "TIPO='AGENTE' AND CAPOZONA=CODICE"
                'VALORE SELEZIONATO
                If (Request("findcapozona") & "").Trim <> "" Then
                    Popup.Value = Request("findcapozona") & ""
                End If
                'AGGIUNTA DEL CONTROLLO AL FILTRO
                DivField.Controls.Add(Popup)
                FiltriDiv.Controls.Add(DivField)
            End If

            ' The VAT-code picker reads an_assogiva. Its value travels as findassogiva and filters
            ' CODICEIVA in the query.
            If ListaParametri.ContainsKey("FILTAGGR_CODIVA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CODIVA")) Then
                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
                'LABEL
                Label = New Label
                Label.Attributes.Add("class", "label")
                If Language.ContainsKey("iva") Then
                    Label.Text = Language("iva")
                    Label.ToolTip = Language("iva")
                Else
                    Label.Text = "iva"
                    Label.ToolTip = "iva"
                End If
                Label.Text &= " "
                DivField.Controls.Add(Label)
                Popup = New PopUpRicerca.PopupRicerca(Login, "SearchCodIva", "an_assogiva", Request("container2") & "", Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                Popup.Width = Unit.Pixel(FieldWidth)
                'PROPRIETA'
                Popup.CodeField = "CODICE"
                Popup.DescriptionField = "DESCRIZIONE"
                'VALORE SELEZIONATO
                If (Request("findassogiva") & "").Trim <> "" Then
                    Popup.Value = Request("findassogiva") & ""
                End If
                'AGGIUNTA DEL CONTROLLO AL FILTRO
                DivField.Controls.Add(Popup)
                FiltriDiv.Controls.Add(DivField)
            End If

            'CREA DROPDOWNLIST DI SELEZIONE DOMESTICO EXTRA UE UE
            DivField = New HtmlGenericControl("DIV")
            DivField.Attributes.Add("class", "blockFA")
            DivField.Attributes.Add("style", "width: " & LabelWidth & "px")
            'LABEL
            Label = New Label
            Label.Attributes.Add("class", "label")
            If Language.ContainsKey("areageografica") Then
                Label.Text = Language("areageografica")
                Label.ToolTip = Language("areageografica")
            Else
                Label.Text = "areageografica"
                Label.ToolTip = "areageografica"
            End If
            Label.Text &= " "
            DivField.Controls.Add(Label)

            Droplist = New DropDownList()
            Droplist.Width = Unit.Pixel(200)
            Droplist.ID = "DropItaEst"
            Droplist.CssClass = "InputWhite"

            ' Blank first entry with value 0.
            Listitem = New ListItem("", 0)
            Droplist.Items.Add(Listitem)
            Listitem = New ListItem()
            Listitem.Value = 1
            If Language.ContainsKey("locale") Then
                Listitem.Text = Language("locale")
            Else
                Listitem.Text = "locale"
            End If
            Droplist.Items.Add(Listitem)
            Listitem = New ListItem()
            Listitem.Value = 2
            If Language.ContainsKey("estero") Then
                Listitem.Text = Language("estero")
            Else
                Listitem.Text = "estero"
            End If
            Droplist.Items.Add(Listitem)
            Listitem = New ListItem()
            Listitem.Value = 3
            If Language.ContainsKey("cee") Then
                Listitem.Text = Language("cee")
            Else
                Listitem.Text = "cee"
            End If
            Droplist.Items.Add(Listitem)
            Listitem = New ListItem()
            Listitem.Value = 4
            If Language.ContainsKey("extracee") Then
                Listitem.Text = Language("extracee")
            Else
                Listitem.Text = "extracee"
            End If
            Droplist.Items.Add(Listitem)
            'SELEZIONA VALORE
            If (Request("itaest") & "").Trim <> "" Then
                ' SelectedValue must be one of 0 to 4. Any other itaest value throws, and the
                ' Catch returns Nothing for the whole block.
                Droplist.SelectedValue = Request("itaest")
            End If
            'AGGIUNTA DEL CONTROLLO AL FILTRO
            DivField.Controls.Add(Droplist)
            FiltriDiv.Controls.Add(DivField)

            ' The suggested-supplier picker takes its texts from Language.Translate and lists
            ' an_enti rows with TIPO='FORNITORE'. GeneraUrl sends its value through the popup's
            ' own GetRequest helper.
            If ListaParametri.GetFlag("FILTAGGR_FORNITORESUGGERITO", False) Then

                DivField = New HtmlGenericControl("DIV")
                DivField.Attributes.Add("class", "blockFA")
                DivField.Attributes.Add("style", "width: " & LabelWidth & "px")

                'LABEL
                Label = New Label With {
                    .CssClass = "label",
                    .Text = Language.Translate("fornitoresuggeritocorto", ""),
                    .ToolTip = Language.Translate("fornitoresuggerito", "")
                }

                DivField.Controls.Add(Label)

                Popup = New PopUpRicerca.PopupRicerca(Login, "SearchFornitoreSuggerito", "an_enti", Request("container2") & "", Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                Popup.Width = Unit.Pixel(FieldWidth)
                Popup.DescriptionField = "RAGIONE"
                Popup.Filter = "TIPO='FORNITORE'"

                ' The assignment happens only when IsNotEmpty holds, so an absent value leaves the
                ' picker empty.
                If Request("findfornitoresuggerito").IsNotEmpty Then
                    Popup.Value = Request("findfornitoresuggerito")
                End If

                DivField.Controls.Add(Popup)
                FiltriDiv.Controls.Add(DivField)

            End If

            'AGGIUNGE IL DIV ALLA PAGINA
            Me.Controls.Add(FiltriDiv)
            ' The div is first added to this control and then returned. StampaTabella_Intestazione
            ' adds it to its cell, and ASP.NET removes a control from its previous parent when it
            ' is added elsewhere, so the div renders inside the heading cell.
            Return FiltriDiv
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure Nothing is returned, which makes the caller's Add throw and its Catch
            ' skip the heading table.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the column header row, then appends the filter row. The widths add up to 100 percent
    ''' in every configuration: 2+6+8+8+14+14+15+10+10+11+2 by default. With the billing client, the
    ''' three client cells become 10, 9 and 9. With the net price, quantity, price and total become
    ''' 8, 5 and 8 instead of 10 and 11.
    ''' </summary>
    Private Function StampaTabella_Header() As Table
        Try
            Dim NumeroColonne As Integer = 0
            Dim Table As New Table
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "TableGenerica"
            'COLONNE DELLA TABELLA HEADER
            Dim Row As New TableRow
            Row.CssClass = "HeaderRow"
            Dim Cell As TableHeaderCell
            'CELLA 1
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(2)
            Row.Cells.Add(Cell)
            'CELLA 2
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(6)
            Cell.VerticalAlign = VerticalAlign.Middle
            Dim Label As New Label
            Label.CssClass = "LabelBlueBold textTruncate"
            If (Request("sezione") & "").Trim = "prefatture" Then
                If Language.ContainsKey("nprefattura") Then
                    Label.Text = Language("nprefattura")
                Else
                    Label.Text = "nprefattura"
                End If
            Else
                If Language.ContainsKey("nfattura") Then
                    Label.Text = Language("nfattura")
                Else
                    Label.Text = "nfattura"
                End If
            End If

            Label.Text &= "&nbsp;"
            ' The string passed to the sort button is the SQL column used in ORDER BY. It is also
            ' compared with Ord_Dettaglio to decide which arrow is active.
            Cell.Controls.Add(Label)
            'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
            Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("NUMEROFATTURA"))
            Row.Cells.Add(Cell)
            'CELLA 3
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(8)
            Cell.VerticalAlign = VerticalAlign.Middle
            Label = New Label
            Label.CssClass = "LabelBlueBold textTruncate"
            If (Request("sezione") & "").Trim = "prefatture" Then
                If Language.ContainsKey("dataprefattura") Then
                    Label.Text = Language("dataprefattura")
                Else
                    Label.Text = "dataprefattura"
                End If
            Else
                If Language.ContainsKey("datafattura") Then
                    Label.Text = Language("datafattura")
                Else
                    Label.Text = "datafattura"
                End If
            End If

            Label.Text &= "&nbsp;"
            Cell.Controls.Add(Label)
            'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
            Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("DATAFATTURA"))
            Row.Cells.Add(Cell)
            'CELLA 4
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(8)
            Cell.VerticalAlign = VerticalAlign.Middle
            Label = New Label
            Label.CssClass = "LabelBlueBold textTruncate"
            If Language.ContainsKey("causale") Then
                Label.Text = Language("causale")
            Else
                Label.Text = "causale"
            End If
            Label.Text &= "&nbsp;"
            Cell.Controls.Add(Label)
            'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
            Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CAUSALE"))
            Row.Cells.Add(Cell)
            'CELLA 5
            Cell = New TableHeaderCell
            ' The intestatario width depends on whether the billing-client column is shown, which
            ' keeps the row at 100 percent.
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then
                Cell.Width = Unit.Percentage(10)
            Else
                Cell.Width = Unit.Percentage(14)
            End If

            Cell.VerticalAlign = VerticalAlign.Middle
            Label = New Label
            Label.CssClass = "LabelBlueBold textTruncate"
            If Language.ContainsKey("clieint") Then
                Label.Text = Language("clieint")
            Else
                Label.Text = "clieint"
            End If
            Label.Text &= "&nbsp;"
            Cell.Controls.Add(Label)
            'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
            Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("INTESTATARIO"))
            Row.Cells.Add(Cell)
            'CELLA 6
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then
                Cell = New TableHeaderCell
                Cell.Width = Unit.Percentage(9)
                Cell.VerticalAlign = VerticalAlign.Middle
                Label = New Label
                Label.CssClass = "LabelBlueBold textTruncate"
                If Language.ContainsKey("cliefatt") Then
                    Label.Text = Language("cliefatt")
                Else
                    Label.Text = "cliefatt"
                End If
                Label.Text &= "&nbsp;"
                Cell.Controls.Add(Label)
                'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
                Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CLIENTEFATTURAZIONE"))
                Row.Cells.Add(Cell)
            End If
            'CELLA 7
            Cell = New TableHeaderCell
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then
                Cell.Width = Unit.Percentage(9)
            Else
                Cell.Width = Unit.Percentage(14)
            End If

            Cell.VerticalAlign = VerticalAlign.Middle
            Label = New Label
            Label.CssClass = "LabelBlueBold textTruncate"
            If Language.ContainsKey("cliesped") Then
                Label.Text = Language("cliesped")
            Else
                Label.Text = "cliesped"
            End If
            Label.Text &= "&nbsp;"
            Cell.Controls.Add(Label)
            'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
            Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CLIENTESPEDIZIONE"))
            Row.Cells.Add(Cell)
            'CELLA 8 -- MODELLO
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(15)
            Cell.VerticalAlign = VerticalAlign.Middle
            Label = New Label
            Label.CssClass = "LabelBlueBold textTruncate"
            If Language.ContainsKey("prodotto") Then
                Label.Text = Language("prodotto")
            Else
                Label.Text = "prodotto"
            End If
            Label.Text &= "&nbsp;"
            Cell.Controls.Add(Label)
            'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
            Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CODICEARTICOLO"))
            Row.Cells.Add(Cell)
            'CELLA 9
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(10)
            Cell.VerticalAlign = VerticalAlign.Middle
            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("rifddt") Then
                Label.Text = Language("rifddt")
            Else
                Label.Text = "rifddt"
            End If
            Label.Text &= "&nbsp;"
            Cell.Controls.Add(Label)
            'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
            Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("CHIAVEDDT"))
            Row.Cells.Add(Cell)

            'CELLA 10
            Cell = New TableHeaderCell

            ' Quantity width is 10, or 8 when the net price column takes 5 and the total gives up
            ' 3.
            Dim wColumn As Integer = 10

            If VISUALIZZA_PREZZO_NETTO Then wColumn -= 2

            Cell.Width = Unit.Percentage(wColumn)

            Cell.VerticalAlign = VerticalAlign.Middle
            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("quantita") Then
                Label.Text = Language("quantita")
            Else
                Label.Text = "quantita"
            End If
            Label.Text &= "&nbsp;"
            Cell.Controls.Add(Label)
            'AGGIUNGO IL BOTTONE DI ORDINAMENTO COLONNA
            Cell.Controls.Add(StampaTabella_Herder_ButtonOrdinamento("QUANTITA"))
            Row.Cells.Add(Cell)


            ' The net price header has no sort button. Its text and tooltip come from
            ' Language.Translate.
            If VISUALIZZA_PREZZO_NETTO Then
                'CELLA 11
                Cell = New TableHeaderCell
                Cell.Width = Unit.Percentage(5)
                Cell.VerticalAlign = VerticalAlign.Middle
                Label = New Label
                Label.CssClass = "LabelBlueBold"
                Label.Text = Language.Translate("prznetto", "")
                Label.ToolTip = Language.Translate("prezzonetto", "")

                Cell.Controls.Add(Label)

                Row.Cells.Add(Cell)
            End If

            'CELLA 12
            Cell = New TableHeaderCell

            ' Total width is 11, or 8 when the net price is shown.
            wColumn = 11

            If VISUALIZZA_PREZZO_NETTO Then wColumn -= 3

            Cell.Width = Unit.Percentage(wColumn)

            Cell.VerticalAlign = VerticalAlign.Middle
            Label = New Label
            Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("totale") Then
                Label.Text = Language("totale")
            Else
                Label.Text = "totale"
            End If
            Cell.Controls.Add(Label)
            Row.Cells.Add(Cell)
            'CELLA 11
            Cell = New TableHeaderCell
            ' Narrow trailing cell above the body's actions-menu column.
            Cell.Width = Unit.Percentage(2)
            Row.Cells.Add(Cell)
            'AGGIUNTA DELLA RIGA AL BODY
            Table.Rows.Add(Row)

            ' The filter row goes into the same header table as a second row, so its cells sit
            ' under these headings.
            StampaTabella_Header_Filtri(Table)

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the arrow button for one column. A click reloads from page one (azione=pagestart)
    ''' with the current filters and a new sort. The active column flips direction; any other column
    ''' starts descending.
    ''' </summary>
    Private Function StampaTabella_Herder_ButtonOrdinamento(ByVal Colonna As String) As HtmlInputButton
        Try
            Dim Button As New HtmlInputButton
            'COMPOSIZIONE URL
            Dim Param As String
            Param = "app=" & Request("app")
            Param &= "&page=" & Request("page")
            Param &= "&azione=pagestart"
            ' Appends the containers, live filters and paging but not the current sort, because
            ' this method adds its own orddettaglio and ordverso below.
            GeneraUrl(Param, True, True, True, False)
            ' Active column, ascending: an up arrow that switches to descending. Active column,
            ' descending: a down arrow that switches to ascending. An active column with any other
            ' direction word gets neither a class nor a handler.
            If Colonna = Ord_Dettaglio Then
                If Ord_Verso.ToLower = "crescente" Then
                    Param &= "&orddettaglio=" & Colonna
                    Param &= "&ordverso=decrescente"
                    Button.Attributes.Add("onclick", "AjaxExecute('" & Param & "','" & Request("container1") & "','POST');")
                    Button.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower = "decrescente" Then
                    Param &= "&orddettaglio=" & Colonna
                    Param &= "&ordverso=crescente"
                    Button.Attributes.Add("onclick", "AjaxExecute('" & Param & "','" & Request("container1") & "','POST');")
                    Button.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else
                ' Inactive column: a grey down arrow, and clicking sorts that column descending.
                Param &= "&orddettaglio=" & Colonna
                Param &= "&ordverso=decrescente"
                Button.Attributes.Add("onclick", "AjaxExecute('" & Param & "','" & Request("container1") & "','POST');")
                Button.Attributes.Add("class", "ButtonNotActiveDownArrow")
            End If
            Return Button
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the second header row. It has one input under each filterable heading, blank cells
    ''' under the value columns, and the search button in the last cell.
    ''' </summary>
    Private Sub StampaTabella_Header_Filtri(ByRef Table As Table)
        Try
            'PARAMETRI
            Dim Param As String
            Param = "app=" & Request("app")
            Param &= "&page=" & Request("page")
            Param &= "&azione=caricatabella"
            ' The search URL carries the containers, live filter values and current sort but no
            ' paging values. A search therefore always reloads at page 1 through the defaults in
            ' InizializzaValori.
            GeneraUrl(Param, True, True, False, True)
            'BUTTON PER SBLOCCARE L'ELEMENTI SELEZIONATO
            Dim Row As New TableRow
            Row.CssClass = "TrSearch"
            Dim Cell As TableCell
            'CELLA 1
            Cell = New TableCell
            Row.Cells.Add(Cell)
            'CELLA 2
            Cell = New TableCell
            Cell.VerticalAlign = VerticalAlign.Top
            Dim TextBox As New TextBox
            TextBox.Width = Unit.Percentage(96)
            TextBox.CssClass = "FieldSearch"
            ' GeneraUrl reads this box back as ClientID_TextCercaNumeroFattura.
            TextBox.ID = "TextCercaNumeroFattura"
            If (Request("cercanumerofattura") & "").Trim <> "" Then
                TextBox.Text = Request("cercanumerofattura")
            End If
            Cell.Controls.Add(TextBox)
            Row.Cells.Add(Cell)
            'CELLA 3
            Cell = New TableCell
            Cell.VerticalAlign = VerticalAlign.Top
            Dim Label As New Label
            Label.CssClass = "labelblue"
            Label.Width = Unit.Percentage(15)
            Label.Text = "<font size=-4>Da</font>"
            Cell.Controls.Add(Label)
            ' Date range pickers. Their ids produce the _Anno, _Mese and _Giorno parts that
            ' GeneraUrl pads to 4, 2 and 2 digits to form yyyyMMdd, the format StampaTabella_Body
            ' parses.
            Dim SelezionaData As New SelezionaData.SelezionaData(Login, "SelCercaDataFatturaDa", Request("container3") & "", False)
            SelezionaData.Width = Unit.Percentage(85)
            If Utility.IsDate(Request("cercadatafatturada") & "") Then
                SelezionaData.Parse(Request("cercadatafatturada") & "")
            End If
            Cell.Controls.Add(SelezionaData)
            Label = New Label
            Label.Width = Unit.Percentage(15)
            Label.CssClass = "labelblue"
            Label.Text = "<font size=-4>a&nbsp;</font>"
            Cell.Controls.Add(Label)
            SelezionaData = New SelezionaData.SelezionaData(Login, "SelCercaDataFatturaA", Request("container3") & "", False)
            SelezionaData.Width = Unit.Percentage(85)
            If Utility.IsDate(Request("cercadatafatturaa") & "") Then
                SelezionaData.Parse(Request("cercadatafatturaa") & "")
            End If
            Cell.Controls.Add(SelezionaData)
            Row.Cells.Add(Cell)
            'CELLA 4
            Cell = New TableCell
            Cell.VerticalAlign = VerticalAlign.Top
            ' Several causali can be chosen. Their codes travel comma-separated in cercacausale
            ' and become an IN list in the query.
            Dim Ricerca As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCausale", "an_causaliven", Request("container2") & "", Login.DBAziendaString, Application, Request("container3") & "", False, Nothing)
            Ricerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            Ricerca.DescriptionField = "DESCRIZIONE"
            Ricerca.Width = Unit.Percentage(98)
            Ricerca.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            Ricerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If (Request("cercacausale") & "").Trim <> "" Then
                Ricerca.Value = Request("cercacausale")
            End If
            Cell.Controls.Add(Ricerca)
            Row.Cells.Add(Cell)
            'CELLA 5
            Cell = New TableCell
            Cell.VerticalAlign = VerticalAlign.Top
            ' Single-choice client picker over vl_enti_indi. Its filter depends on
            ' VISUALIZZASOLOAUTORIZZATI and on whether the login has a linked element.
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaClieInt", "vl_enti_indi", Request("container2") & "", Login.DBAziendaString, Application, Request("container3") & "", False, Nothing)
            Ricerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            Ricerca.WidthWindow = 900
            Ricerca.Width = Unit.Percentage(98)
            Ricerca.DescriptionField = "RAGIONE"
            Ricerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            If (Request("findclieint") & "").Trim <> "" Then
                Ricerca.Value = Request("findclieint") & ""
            End If
            ' The authorized list is fetched only in this block and reused by the billing and
            ' delivery pickers below, so this block must stay before them.
            Dim ListaElementiAutorizzati As String = ""
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") Then
                If Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                    If Login.ElementoCollegato <> "" Then
                        ListaElementiAutorizzati = FunzioniElementi.RecuperaElementiAutorizzati(Login.ElementoCollegato)
                        ' With the restriction on and a linked element, codes are limited to the
                        ' authorized list: A,B becomes CODICE IN('A','B'). The picker offers only
                        ' rows with CODICE=CLIENTEFATTURAZIONE, STATO other than A, and the
                        ' login's company.
                        Ricerca.Filter = " (TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) AND  CODICE IN('" + ListaElementiAutorizzati.Replace(",", "','") + "') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "

                    Else
                        ' Restriction on but no linked element: the filter matches CODICE='' and
                        ' the picker is disabled.
                        Ricerca.Filter = " (TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) AND  CODICE='' AND STATO <> 'A' AND DITTA='" + Login.Azienda + "'"
                        Ricerca.Enable = False
                    End If

                Else
                    ' When VISUALIZZASOLOAUTORIZZATI is False or absent, every billing client of
                    ' the company with STATO other than A is offered.
                    Ricerca.Filter = " (TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
                End If
            Else
                Ricerca.Filter = " (TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
            End If
            Cell.Controls.Add(Ricerca)
            Row.Cells.Add(Cell)
            'NUOVA FUNZIONALITA' CLIENTEFATTURAZ

            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then

                Cell = New TableCell
                Cell.VerticalAlign = VerticalAlign.Top
                ' The billing-client picker exists only with VISUALIZZACLIEFAT, like its header
                ' column and its GeneraUrl entry. It reuses the intestatario conditions and list.
                Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaClieFatt", "vl_enti_indi", Request("container2") & "", Login.DBAziendaString, Application, Request("container3") & "", False, Nothing)
                Ricerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                Ricerca.WidthWindow = 900
                Ricerca.Width = Unit.Percentage(98)
                Ricerca.DescriptionField = "RAGIONE"
                Ricerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
                If (Request("findcliefatt") & "").Trim <> "" Then
                    Ricerca.Value = Request("findcliefatt") & ""
                End If
                If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") Then
                    If Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                        If Login.ElementoCollegato <> "" Then
                            Ricerca.Filter = " (TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) AND  CODICE IN('" + ListaElementiAutorizzati.Replace(",", "','") + "') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "

                        Else
                            Ricerca.Filter = " (TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) AND  CODICE='' AND STATO <> 'A' AND DITTA='" + Login.Azienda + "'"
                            Ricerca.Enable = False
                        End If

                    Else
                        Ricerca.Filter = " (TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
                    End If
                Else
                    Ricerca.Filter = " (TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
                End If

                Cell.Controls.Add(Ricerca)
                Row.Cells.Add(Cell)

            End If

            'CELLA 6
            Cell = New TableCell
            Cell.VerticalAlign = VerticalAlign.Top
            ' The delivery-client picker drops the CODICE=CLIENTEFATTURAZIONE condition, so any
            ' CLIENTE row meeting the other conditions is offered.
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaClieSped", "vl_enti_indi", Request("container2") & "", Login.DBAziendaString, Application, Request("container3") & "", False, Nothing)
            Ricerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            Ricerca.WidthWindow = 900
            Ricerca.Width = Unit.Percentage(98)
            Ricerca.DescriptionField = "RAGIONE"
            Ricerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            If (Request("findcliesped") & "").Trim <> "" Then
                Ricerca.Value = Request("findcliesped") & ""
            End If
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") Then
                If Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                    If Login.ElementoCollegato <> "" Then
                        Ricerca.Filter = " (TIPO='CLIENTE') AND  CODICE IN('" + ListaElementiAutorizzati.Replace(",", "','") + "') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "'"

                    Else
                        Ricerca.Filter = " (TIPO='CLIENTE') AND  CODICE='' AND STATO <> 'A' AND DITTA='" + Login.Azienda + "'"
                        Ricerca.Enable = False
                    End If

                Else
                    Ricerca.Filter = " (TIPO='CLIENTE') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
                End If
            Else
                Ricerca.Filter = " (TIPO='CLIENTE') AND STATO <> 'A' AND DITTA='" + Login.Azienda + "' "
            End If
            Cell.Controls.Add(Ricerca)
            Row.Cells.Add(Cell)
            'CELLA 7
            Cell = New TableCell
            Cell.VerticalAlign = VerticalAlign.Top
            TextBox = New TextBox
            TextBox.CssClass = "InputWhite"
            TextBox.Width = Unit.Percentage(85)
            ' GeneraUrl reads this product text box as ClientID_RicercaCercaProdotto.
            TextBox.ID = "RicercaCercaProdotto"
            If (Request("cercaprodotto") & "").Trim <> "" Then
                TextBox.Text = Request("cercaprodotto")
            End If
            Cell.Controls.Add(TextBox)
            ' The detailed search posts to page 3 with azione=detailedsearch and the text box's
            ' client id in id. Its response goes to the second container.
            Dim ButtonDetailedSearch As New HtmlInputButton
            ButtonDetailedSearch.Attributes.Add("class", "ButtonDetailedSearch")
            Dim DetailedSearchParamUrl As String = "app=" & Request("app")
            DetailedSearchParamUrl &= "&page=" & 3
            DetailedSearchParamUrl &= "&azione=detailedsearch"
            GeneraUrl(DetailedSearchParamUrl, True, False, False, False)
            DetailedSearchParamUrl &= "&id=" & Me.ClientID & "_" & "RicercaCercaProdotto"
            Dim DetailedSearchJScript As String = "AjaxExecute('" & DetailedSearchParamUrl & "','" & Request("container2") & "','POST');"
            ButtonDetailedSearch.Attributes.Add("onclick", DetailedSearchJScript)
            Cell.Controls.Add(ButtonDetailedSearch)
            Row.Cells.Add(Cell)
            'CELLA 8
            Cell = New TableCell
            Cell.VerticalAlign = VerticalAlign.Top
            TextBox = New TextBox
            TextBox.Width = Unit.Percentage(96)
            TextBox.CssClass = "FieldSearch"
            TextBox.ID = "TextCercaRifDDT"
            If (Request("cercarifddt") & "").Trim <> "" Then
                TextBox.Text = Request("cercarifddt")
            End If
            Cell.Controls.Add(TextBox)
            Row.Cells.Add(Cell)
            'CELLA 9
            Cell = New TableCell
            ' Empty cells under quantity, the optional net price and the total keep the filter row
            ' aligned with the headings.
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            If VISUALIZZA_PREZZO_NETTO Then
                'CELLA 10
                Cell = New TableCell
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)
            End If

            'CELLA 10
            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)

            'CELLA 11
            Cell = New TableCell
            Cell.VerticalAlign = VerticalAlign.Top
            Cell.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonOrdinamento As New HtmlInputButton
            ' The ID ButtonCerca is the Enter-key target in StampaTabella's keyboard mapping.
            ButtonOrdinamento.ID = "ButtonCerca"
            ButtonOrdinamento.Attributes.Add("Class", "ButtonSearch")
            If Language.ContainsKey("search") Then
                ButtonOrdinamento.Attributes.Add("Title", Language("search"))
            Else
                ButtonOrdinamento.Attributes.Add("Title", "search")
            End If

            ButtonOrdinamento.Attributes.Add("OnClick", "AjaxExecute('" & Param & "','" & Request("container1") & "','POST');")
            Cell.Controls.Add(ButtonOrdinamento)
            Row.Cells.Add(Cell)
            'AGGIUNTA DELLA RIGA AL BODY
            Table.Rows.Add(Row)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the ORDER BY clause. A sort column made only of letters, digits and underscores is
    ''' used as given, with DESC only for decrescente; any other column gives DATAFATTURA DESC.
    ''' CHIAVE is always added as a second key, so rows with equal sort values keep a fixed order
    ''' across pages. For example, QUANTITA with Decrescente gives ' ORDER BY QUANTITA DESC  ,CHIAVE
    ''' '.
    ''' </summary>
    Private Function CreaStringOrder() As String
        Try
            Dim QSort As String = ""
            ' A name with spaces, commas or quotes fails the pattern, and the list falls back to
            ' date order.
            If (Ord_Dettaglio & "") <> "" AndAlso Regex.IsMatch(Ord_Dettaglio, "^[A-Za-z0-9_]+$") Then
                QSort = QSort & " ORDER BY " & Ord_Dettaglio
                If (Ord_Verso & "").ToLower = "decrescente" Then
                    QSort = QSort & " DESC "
                End If
            Else
                QSort = QSort & " ORDER BY DATAFATTURA DESC"
            End If
            QSort = QSort & " ,CHIAVE "
            Return QSort
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs the filtered, sorted, paginated query on vl_fatven and renders one row per
    ''' invoice line. The Filter text is shared by a COUNT query, which sets TotalPage, and by the
    ''' page query. Values for ? placeholders go into FilterParams in the order the placeholders
    ''' appear, and that list is bound to both commands.
    ''' </summary>
    Private Function StampaTabella_Body(ByRef DBData As OdbcConnection) As Table
        Try
            Dim strEvent As String = ""
            Dim ScriptOnClick As String = ""
            Dim Icon As HtmlGenericControl = Nothing
            Dim Row As TableRow = Nothing
            Dim Cell As TableCell = Nothing
            Dim ToolTipText As String = ""
            Dim ToolTipValue As String = ""
            Dim DoubleClickEnable As Boolean = False
            Dim AgentiAutorizzati As String = ""
            Dim ColumnsWidth As Integer = 0
            'VISUALIZZA SOLO GLI AGENTI AUTORIZZATI
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") AndAlso
             Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
            Else
                ' Agent restriction. It stays empty when AUTORIZZATUTTIAGENTI is True or no list
                ' is configured, and an empty value later means no agent limit.
                If ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                    AgentiAutorizzati = ListaFunzioni("AGENTIAUTORIZZATI")
                End If
            End If
            'CREA UNA NUOVA TABELLA PER IL BODY
            Dim Table As New Table
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "CoolGridSmall"
            Dim SelQuery As String = ""
            Dim Filter As String = ""
            Dim FilterParams As New List(Of String)
            ' Base select. Filter is kept separate so the count query can reuse it without ORDER
            ' BY or paging.
            SelQuery &= "select * FROM vl_fatven "
            ' Keeps rows with no company or with the login's company.
            Filter &= String.Concat("WHERE (DITTA IS NULL OR DITTA='' OR DITTA = '", Login.Azienda, "') ")

            ' The invoice number is matched as a substring with LIKE '%value%'.
            If (Request("cercanumerofattura") & "").Trim <> "" Then
                Filter &= " AND NUMEROFATTURA LIKE '%" & Utility.ValidateString((Request("cercanumerofattura") & "").Trim, MatchType.Generic) & "%'"
            End If
            'CAUSALI
            If Request("cercacausale") & "" <> "" Then
                ' Causale codes from the picker form a comma list: C1,C2 becomes CAUSALE IN
                ' ('C1','C2').
                Filter &= " AND CAUSALE IN ('" & Utility.ValidateString((Request("cercacausale") & "").Trim, MatchType.Generic).Replace(",", "','") & "')"
            End If
            'CLIENTEINTESTATARIO
            If (Request("findclieint") & "").Trim <> "" Then
                ' Client filters use ? placeholders. ODBC binds them by position, so each Add must
                ' follow the position of its placeholder in Filter.
                Filter &= " AND ELEMENTO=?"
                FilterParams.Add((Request("findclieint") & "").Trim)
            End If
            'CLIENTEFATTURAZIONE
            If (Request("findcliefatt") & "").Trim <> "" Then
                Filter &= " AND CLIENTEFATTURAZIONE=?"
                FilterParams.Add((Request("findcliefatt") & "").Trim)
            End If
            'CLIENTESPEDIZIONE
            If (Request("findcliesped") & "").Trim <> "" Then
                Filter &= " AND CLIENTESPEDIZIONE=?"
                FilterParams.Add((Request("findcliesped") & "").Trim)
            End If
            'PRODOTTO
            If (Request("cercaprodotto") & "").Trim <> "" Then
                ' The product text matches either the article code or its description.
                Filter &= " AND (CODICEARTICOLO LIKE '%" & Utility.ValidateString((Request("cercaprodotto") & "").Trim, MatchType.Generic) & "%' OR DESCRIZIONEARTICOLO LIKE '%" & Utility.ValidateString((Request("cercaprodotto") & "").Trim, MatchType.Generic) & "%') "
            End If
            'RIF DDT
            If (Request("cercarifddt") & "").Trim <> "" Then
                ' The delivery note reference matches NUMERODDT as a substring.
                Filter &= " AND NUMERODDT LIKE '%" & Utility.ValidateString((Request("cercarifddt") & "").Trim, MatchType.Generic) & "%' "
            End If
            'DATAFATTURADA
            If Utility.IsDate((Request("cercadatafatturada") & "").Trim) Then
                ' Dates from the pickers arrive as yyyyMMdd. They are parsed and written back in
                ' the same format, then compared unquoted with DATAFATTURA. A value that fails
                ' Utility.IsDate adds no bound.
                Filter &= " AND DATAFATTURA >= " & DateTime.ParseExact((Request("cercadatafatturada") & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyyMMdd")
            End If
            'DATAFATTURAA
            If Utility.IsDate((Request("cercadatafatturaa") & "").Trim) Then
                Filter &= " AND DATAFATTURA <= " & DateTime.ParseExact((Request("cercadatafatturaa") & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyyMMdd")
            End If

            'ELEMENTI AUTORIZZATI
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") Then
                ' When VISUALIZZASOLOAUTORIZZATI is True, rows are limited to the elements
                ' authorized for the linked element, or to ELEMENTO='' when the login has none. A
                ' value that is not a Boolean throws, and the body is not rendered.
                If Boolean.Parse((ListaFunzioni("VISUALIZZASOLOAUTORIZZATI") & "").Trim) Then
                    If Login.ElementoCollegato <> "" Then
                        Dim listaelementi As String = FunzioniElementi.RecuperaElementiAutorizzati(DBData, Login.ElementoCollegato)
                        Filter &= " AND ELEMENTO IN ('" & listaelementi.Replace(",", "','") & "') "
                    Else
                        Filter &= " AND ELEMENTO =''"
                    End If
                End If
            End If
            ' The section selects pre-invoices (PREFATTURA=1, with the agent limit) or invoices
            ' (PREFATTURA=0). In this query the agent limit applies to pre-invoices only.
            If (Request("sezione") & "").Trim = "prefatture" Then
                Filter &= " AND PREFATTURA=1"
                If AgentiAutorizzati <> "" Then
                    Filter &= " AND AGENTE IN ('" & AgentiAutorizzati.Replace(",", "','") & "')"
                End If
            Else
                Filter &= " AND PREFATTURA=0"
            End If
            'FILTRI AGGIUNTIVI
            'DATACREAZIONE
            If ListaParametri.ContainsKey("FILTAGGR_DATACREAZIONERIGA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_DATACREAZIONERIGA")) Then
                ' The creation date is rewritten as yyyy/MM/dd and compared as a quoted string
                ' with the date expression that Utility.SQL_DateTimeToDate builds.
                If Utility.IsDate(Request("finddatacreazione") & "") Then
                    Filter &= " AND " & Utility.SQL_DateTimeToDate("DATACREAZIONE") & " = '" &
                        DateTime.ParseExact((Request("finddatacreazione") & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyy/MM/dd") &
                        "'"
                End If
            End If
            'MAGAZZINO
            If ListaParametri.ContainsKey("FILTAGGR_MAGAZZINO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MAGAZZINO")) Then
                ' An explicit warehouse choice becomes an IN list. With no choice, a configured
                ' warehouse group limits lines to that group's warehouses in the company. The same
                ' group limit also applies when the warehouse filter is switched off.
                If (Request("findmagazzino") & "").Trim <> "" Then
                    Filter &= " AND MAGAZZINO IN('" & Utility.ValidateString((Request("findmagazzino") & "").Trim, MatchType.Generic).Replace(",", "','") & "') "
                    'SE ABILITATO IL GRUPPO DI MAGAZZINO ( SE SONO VISIBILI ANCHE LE NON DEL RISPETTIVO GRUPPO )
                ElseIf ListaFunzioniImpostazioniPegaso.ContainsKey("GRUPMAGAABILITATI_CICLOATTIVO") AndAlso (ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim <> "" Then
                    'ESCLUDI LE FATTURE CON PRODOTTI SU MAGAZZINI NON VALIDI PER IL GRUPPO MAGAZZINI SELEZIONATO
                    Filter &= $" AND MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='{Login.Azienda}') AND CODICEGRUPPO IN ('{Utility.ValidateString((ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim.Replace(",", "','"), MatchType.Generic)}'))"
                End If
                'SE ABILITATO IL GRUPPO DI MAGAZZINO ( SE SONO VISIBILI ANCHE LE NON DEL RISPETTIVO GRUPPO )
            ElseIf ListaFunzioniImpostazioniPegaso.ContainsKey("GRUPMAGAABILITATI_CICLOATTIVO") AndAlso (ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim <> "" Then
                'ESCLUDI LE FATTURE CON PRODOTTI SU MAGAZZINI NON VALIDI PER IL GRUPPO MAGAZZINI SELEZIONATO
                Filter &= $" AND MAGAZZINO IN (SELECT CODICE FROM an_magazzini WHERE (DITTA IS NULL OR DITTA='' OR DITTA='{Login.Azienda}') AND CODICEGRUPPO IN ('{Utility.ValidateString((ListaFunzioniImpostazioniPegaso("GRUPMAGAABILITATI_CICLOATTIVO") & "").Trim.Replace(",", "','"), MatchType.Generic)}'))"
            End If
            'CONSORZIO
            If ListaParametri.ContainsKey("FILTAGGR_CONSORZIO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CONSORZIO")) Then
                ' The consortium, association, payment mode, agent, zone head and VAT code filters
                ' each add an equality placeholder only when the filter is enabled and filled.
                If (Request("findconsorzio") & "").Trim <> "" Then
                    Filter &= " AND CONSORZIO =?"
                    FilterParams.Add((Request("findconsorzio") & "").Trim)
                End If
            End If
            'ASSOCIAZIONE
            If ListaParametri.ContainsKey("FILTAGGR_ASSOCIAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_ASSOCIAZIONE")) Then
                If (Request("findassociazione") & "").Trim <> "" Then
                    Filter &= " AND ASSOCIAZIONE =?"
                    FilterParams.Add((Request("findassociazione") & "").Trim)
                End If
            End If
            'MODPAG
            If ListaParametri.ContainsKey("FILTAGGR_MODPAGAMENTO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MODPAGAMENTO")) Then
                If (Request("findmodpag") & "").Trim <> "" Then
                    Filter &= " AND MODALITAPAGAMENTO =?"
                    FilterParams.Add((Request("findmodpag") & "").Trim)
                End If
            End If
            'AGENTE
            If ListaParametri.ContainsKey("FILTAGGR_AGENTE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_AGENTE")) Then
                If Request("findagente") & "" <> "" Then
                    Filter &= " AND AGENTE=?"
                    FilterParams.Add((Request("findagente") & "").Trim)
                End If
            End If
            'CAPOZONA
            If ListaParametri.ContainsKey("FILTAGGR_CAPOZONA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CAPOZONA")) Then
                ' Zone-head and VAT values are bound without Trim, unlike the other codes.
                If Request("findcapozona") & "" <> "" Then
                    Filter &= " AND CAPOZONA=?"
                    FilterParams.Add(Request("findcapozona") & "")
                End If
            End If
            'CODIVA 
            If ListaParametri.ContainsKey("FILTAGGR_CODIVA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CODIVA")) Then
                If Request("findassogiva") & "" <> "" Then
                    Filter &= " AND CODICEIVA=?"
                    FilterParams.Add(Request("findassogiva") & "")
                End If
            End If

            ' Suggested supplier: keeps lines whose article has that FORNITORESUGGERITO in
            ' an_prod, with company and state conditions from Utility.SQL_DittaStato. Its
            ' placeholder is the last one added.
            If ListaParametri.GetFlag("FILTAGGR_FORNITORESUGGERITO", False) AndAlso Request("findfornitoresuggerito").IsNotEmpty Then
                Filter &= $" AND CODICEARTICOLO IN (SELECT CODICE FROM an_prod WHERE {Utility.SQL_DittaStato(True, True, "DITTA", "")} AND FORNITORESUGGERITO = ?)"
                FilterParams.Add(Request("findfornitoresuggerito") & "")
            End If

            'EST
            If (Request("itaest") & "").Trim <> "" Then

                ' Area codes: 1 keeps elements in the company's nation, 2 keeps those elsewhere, 3
                ' those in EU nations other than the company's, and 4 those in non-EU nations
                ' other than the company's. 0, the blank dropdown entry, is not empty but matches
                ' no branch, so it adds nothing.
                Dim Sel As String = (Request("itaest") & "").Trim

                If Sel = "1" Then
                    'ITALIA
                    Filter &= " AND ELEMENTO IN (SELECT CODICE FROM an_enti WHERE NAZIONE='" & Login.NazioneAzienda & "')"
                ElseIf Sel = "2" Then
                    'ESTERO
                    Filter &= " AND ELEMENTO IN (SELECT CODICE FROM an_enti WHERE NAZIONE<>'" & Login.NazioneAzienda & "')"
                ElseIf Sel = "3" Then
                    'CEE
                    Filter &= " AND ELEMENTO IN (SELECT CODICE FROM an_enti WHERE NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE UE=1 AND CODICE<>'" & Login.NazioneAzienda & "')) "
                ElseIf Sel = "4" Then
                    'EXTRACEE
                    Filter &= " AND ELEMENTO IN (SELECT CODICE FROM an_enti WHERE NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE UE=0 AND CODICE<>'" & Login.NazioneAzienda & "')) "

                End If

            End If

            ' Full query: select, filter, order, then the paging clause that Utility.SQL_Paginate
            ' builds from ActualPage and NumeroRighePerPagina.
            SelQuery &= Filter
            SelQuery &= CreaStringOrder()
            SelQuery &= Utility.SQL_Paginate(ActualPage, NumeroRighePerPagina)
            'CALCOLO DEL NUMERO DI RIGHE
            Dim CmdCount As New OdbcCommand("SELECT COUNT(*) FROM vl_fatven " & Filter, DBData)
            For Each FilterValue As String In FilterParams
                CmdCount.Parameters.AddWithValue("?", FilterValue)
            Next
            ' ExecuteScalar returns an object, which Long.Parse reads through its string form.
            ' Integer division with / then gives a Double: 45 rows at 20 per page give 2.25, which
            ' Ceiling turns into 3. No rows give 0, so StampaTabella shows no pager.
            Dim Count As Integer = Long.Parse(CmdCount.ExecuteScalar)
            'IMPOSTA LE VARIABILI PER IL CONTROLLO DELLA PAGINAZIONE
            TotalPage = Math.Ceiling(Count / NumeroRighePerPagina)
            'CREA VARIABILI
            Dim CausaliLette As New Hashtable
            ' Per-request caches of code to description, so each causale or element is looked up
            ' once however many lines share it.
            Dim ElementiLette As New Hashtable
            'CICLO FRA GLI ELEMENTI
            Dim Adapter As New OdbcDataAdapter(SelQuery, DBData)
            ' The same placeholders are bound again for the page query, since each command has its
            ' own parameter collection.
            For Each FilterValue As String In FilterParams
                Adapter.SelectCommand.Parameters.AddWithValue("?", FilterValue)
            Next
            Dim Data As New DataTable
            Adapter.Fill(Data)
            Dim RigheDati As IEnumerator = Data.Rows.GetEnumerator
            While RigheDati.MoveNext
                ToolTipValue = ""
                DoubleClickEnable = False
                'URL PER I LINK
                ScriptOnClick = "app=" & Request("app")
                ' Link to the invoice card (page 6) for this line's CHIAVEFATTURA. GeneraUrl
                ' appends the containers, filters, paging and sort, so the card receives the list
                ' state together with provenienza=ricercaxrighe.
                ScriptOnClick &= "&page=" & 6
                ScriptOnClick &= "&chiavefattura=" & RigheDati.Current("CHIAVEFATTURA")
                ScriptOnClick &= "&provenienza=ricercaxrighe"
                GeneraUrl(ScriptOnClick, True, True, True, True)
                'CREA UNA RIGA
                Row = New TableRow
                'CELLA PER IL LOCK
                Cell = New TableCell
                Cell.Width = Unit.Percentage(2)
                Cell.VerticalAlign = VerticalAlign.Top
                ' The lock icon appears only for lines in use by another session, because this
                ' session's locks were released in Page_Load. Clicking asks page 3 for lock
                ' information, passing USERINUSE encrypted with SessionCryptData and then
                ' URL-encoded.
                If RigheDati.Current("INUSE") AndAlso RigheDati.Current("USERINUSE") & "" <> Login.SessionID Then
                    Icon = New HtmlGenericControl("DIV")
                    Icon.Attributes.Add("class", "ButtonLockAnimato")
                    strEvent = "app=" & Request("app")
                    strEvent &= "&page=" & 3
                    strEvent &= "&azione=informazionirecordlock"
                    strEvent &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RigheDati.Current("USERINUSE") & ""))
                    Icon.Attributes.Add("onclick", "AjaxExecute('" & strEvent & "','" & Request("container3") & "','POST');")
                    If Language.ContainsKey("elementoinusodaaltroutente") Then
                        Icon.Attributes.Add("title", Language("elementoinusodaaltroutente"))
                    Else
                        Icon.Attributes.Add("title", "elementoinusodaaltroutente")
                    End If
                    Cell.Controls.Add(Icon)
                Else
                    Cell.Text = ""
                End If
                Row.Cells.Add(Cell)
                'CELLA 3
                Cell = New TableCell
                Cell.Width = Unit.Percentage(6)
                Cell.CssClass = "LinkCell"
                Cell.HorizontalAlign = HorizontalAlign.Center
                Cell.Text = RigheDati.Current("NUMEROFATTURA")

                ' Double-click on the number. The view modes from PASSAASCHEDAINMODALITA are set
                ' first. The edit modes below replace the attribute when editing is allowed. If
                ' neither applies, the fallback opens the card in view mode in the same tab.
                If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "" = "VISUALIZZA") Then
                    Cell.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & ScriptOnClick & "&modalitascheda=visualizza';")
                    DoubleClickEnable = True
                ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "" = "VISUALIZZAINNUOVASCHEDA") Then
                    Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & ScriptOnClick & "&modalitascheda=visualizza", ""))
                    DoubleClickEnable = True
                End If

                ' Editing is allowed when no agent list applies or the line's agent is in it. Both
                ' sides are wrapped in commas so partial codes do not match: with list A1,A2,
                ' agent A2 finds ',A2,' in ',A1,A2,', while agent A does not. The line must also
                ' be free or locked by this session.
                If AgentiAutorizzati = "" OrElse String.Concat(",", AgentiAutorizzati, ",").Contains("," & RigheDati.Current("AGENTE") & ",") Then
                    If (Not RigheDati.Current("INUSE")) OrElse (RigheDati.Current("INUSE") AndAlso RigheDati.Current("USERINUSE") & "" = Login.SessionID) Then
                        If ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "" = "MODIFICA") Then
                            Cell.Attributes.Add("ondblclick", "window.location.href = 'default.aspx?" & ScriptOnClick & "&modalitascheda=modifica';")
                            DoubleClickEnable = True
                        ElseIf ListaFunzioni.ContainsKey("PASSAASCHEDAINMODALITA") AndAlso (ListaFunzioni("PASSAASCHEDAINMODALITA") & "" = "MODIFICAINNUOVASCHEDA") Then
                            Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & ScriptOnClick & "&modalitascheda=modifica", ""))
                            DoubleClickEnable = True
                        End If
                    End If
                End If

                If Not DoubleClickEnable Then
                    Cell.Attributes.Add("ondblclick", "window.location.href='default.aspx?" & ScriptOnClick & "&modalitascheda=visualizza';")
                End If

                Row.Cells.Add(Cell)

                'CELLA DATAFATTURA
                Cell = New TableCell
                Cell.Width = Unit.Percentage(8)
                Cell.HorizontalAlign = HorizontalAlign.Center
                ' DATAFATTURA is stored as yyyyMMdd and shown as dd/MM/yyyy. The tooltip adds
                ' DATACOMPETENZA on a second line when it is a valid date.
                If Utility.IsDate(RigheDati.Current("DATAFATTURA")) Then
                    Cell.Text = DateTime.ParseExact(RigheDati.Current("DATAFATTURA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    If Language.ContainsKey("datafattura") Then
                        ToolTipValue &= Language("datafattura") & ": "
                    Else
                        ToolTipValue &= "datafattura: "
                    End If
                    ToolTipValue &= DateTime.ParseExact(RigheDati.Current("DATAFATTURA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                End If
                If (RigheDati.Current("DATACOMPETENZA") & "").trim <> "" AndAlso Utility.IsDate(RigheDati.Current("DATACOMPETENZA")) Then
                    If Language.ContainsKey("datacompetenza") Then
                        ToolTipValue &= Environment.NewLine & Language("datacompetenza") & ": "
                    Else
                        ToolTipValue &= Environment.NewLine & "datacompetenza: "
                    End If
                    ToolTipValue &= DateTime.ParseExact(RigheDati.Current("DATACOMPETENZA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                End If
                If (ToolTipValue & "").Trim <> "" Then Cell.ToolTip = ToolTipValue
                Row.Cells.Add(Cell)
                'CELLA CAUSALE
                Cell = New TableCell
                Cell.Width = Unit.Percentage(8)
                Cell.CssClass = "textTruncate"
                ToolTipText = ""
                'CONTROLLA SE LA DESCRIZIONE DELLA CAUSALE 
                'è GIA STATA LETTA ALTRIMENTI LEGGILA BISOGNA TENERE NELLE HASHTABLE CAUSALI E ELEMENTI 
                'I VALORI DI  CODICE DESCRIZIONE E NON SIMPLICEMENTE LA DESCRIZIONE DELLA CHIAVE
                If CausaliLette.ContainsKey(RigheDati.Current("CAUSALE")) Then
                    ' The causale description comes from the cache, or is read from an_causaliven
                    ' and then cached.
                    ToolTipText = CausaliLette(RigheDati.Current("CAUSALE"))
                Else
                    ToolTipText = Utility.GetCodeValue(DBData, "an_causaliven", RigheDati.Current("CAUSALE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                    'AGGIUNGE LA DESCRIZIONE ALL'ELENCO DELLE DESCRIZIONE LETTE PER CONTENERE L'ACCESSO AL DB
                    CausaliLette.Add(RigheDati.Current("CAUSALE"), ToolTipText)
                End If
                Cell.Text = RigheDati.Current("CAUSALE") & " - " & ToolTipText
                Cell.ToolTip = RigheDati.Current("CAUSALE") & " - " & ToolTipText
                Row.Cells.Add(Cell)
                'CELLA INTESTATARIO
                Cell = New TableCell
                If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then
                    Cell.Width = Unit.Percentage(10)
                Else
                    Cell.Width = Unit.Percentage(14)
                End If

                Cell.CssClass = "textTruncate LinkCell"
                ToolTipText = ""
                'CONTROLLA SE LA DESCRIZIONE DELL'ELEMENTO 
                'è GIA STATA LETTA ALTRIMENTI LEGGILA BISOGNA TENERE NELLE HASHTABLE CAUSALI E ELEMENTI 
                'I VALORI DI  CODICE DESCRIZIONE E NON SIMPLICEMENTE LA DESCRIZIONE DELLA CHIAVE
                If ElementiLette.ContainsKey(RigheDati.Current("ELEMENTO")) Then
                    ' One cache serves intestatario, billing and delivery clients, all read from
                    ' an_enti by RAGIONE, so a client appearing in several roles is read only
                    ' once.
                    ToolTipText = ElementiLette(RigheDati.Current("ELEMENTO"))
                Else
                    ToolTipText = Utility.GetCodeValue(DBData, "an_enti", RigheDati.Current("ELEMENTO"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                    'AGGIUNGE LA DESCRIZIONE ALL'ELENCO DELLE DESCRIZIONE LETTE PER CONTENERE L'ACCESSO AL DB
                    ElementiLette.Add(RigheDati.Current("ELEMENTO"), ToolTipText)
                End If
                Cell.Text = RigheDati.Current("ELEMENTO") & " - " & ToolTipText
                Cell.ToolTip = RigheDati.Current("ELEMENTO") & " - " & ToolTipText
                ' Double-click opens the element card in another tab through GestioneElementi page
                ' 18.
                Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" &
                    RigheDati.Current("ELEMENTO") & "&modalitascheda=visualizza", ""))
                Row.Cells.Add(Cell)


                'NUOVA FUNZIONALITA'
                'CELLA CLIENTE DI FATTURAZIONE
                If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then
                    ' The billing-client cell is rendered under the same flag as its header and
                    ' filter cells.
                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(9)

                    Cell.CssClass = "textTruncate LinkCell"
                    ToolTipText = ""
                    'CONTROLLA SE LA DESCRIZIONE DELL'ELEMENTO 
                    'è GIA STATA LETTA ALTRIMENTI LEGGILA BISOGNA TENERE NELLE HASHTABLE CAUSALI E ELEMENTI 
                    'I VALORI DI  CODICE DESCRIZIONE E NON SIMPLICEMENTE LA DESCRIZIONE DELLA CHIAVE
                    If ElementiLette.ContainsKey(RigheDati.Current("CLIENTEFATTURAZIONE")) Then
                        ToolTipText = ElementiLette(RigheDati.Current("CLIENTEFATTURAZIONE"))
                    Else
                        ToolTipText = Utility.GetCodeValue(DBData, "an_enti", RigheDati.Current("CLIENTEFATTURAZIONE"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                        'AGGIUNGE LA DESCRIZIONE ALL'ELENCO DELLE DESCRIZIONE LETTE PER CONTENERE L'ACCESSO AL DB
                        ElementiLette.Add(RigheDati.Current("CLIENTEFATTURAZIONE"), ToolTipText)
                    End If
                    Cell.Text = RigheDati.Current("CLIENTEFATTURAZIONE") & " - " & ToolTipText
                    Cell.ToolTip = RigheDati.Current("CLIENTEFATTURAZIONE") & " - " & ToolTipText
                    Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" &
                        RigheDati.Current("CLIENTEFATTURAZIONE") & "&modalitascheda=visualizza", ""))
                    Row.Cells.Add(Cell)
                End If

                'CELLA CLIENTESPEDIZIONE
                Cell = New TableCell

                ' Widths mirror the header: 14 and 14 without the billing client, 10, 9 and 9 with
                ' it.
                If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then
                    Cell.Width = Unit.Percentage(9)
                Else
                    Cell.Width = Unit.Percentage(14)
                End If

                Cell.CssClass = "textTruncate LinkCell"
                ToolTipText = ""
                'CONTROLLA SE LA DESCRIZIONE DELL'ELEMENTO 
                'è GIA STATA LETTA ALTRIMENTI LEGGILA BISOGNA TENERE NELLE HASHTABLE CAUSALI E ELEMENTI 
                'I VALORI DI  CODICE DESCRIZIONE E NON SIMPLICEMENTE LA DESCRIZIONE DELLA CHIAVE
                If ElementiLette.ContainsKey(RigheDati.Current("CLIENTESPEDIZIONE")) Then
                    ToolTipText = ElementiLette(RigheDati.Current("CLIENTESPEDIZIONE"))
                Else
                    ToolTipText = Utility.GetCodeValue(DBData, "an_enti", RigheDati.Current("CLIENTESPEDIZIONE"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                    'AGGIUNGE LA DESCRIZIONE ALL'ELENCO DELLE DESCRIZIONE LETTE PER CONTENERE L'ACCESSO AL DB
                    ElementiLette.Add(RigheDati.Current("CLIENTESPEDIZIONE"), ToolTipText)
                End If
                Cell.Text = RigheDati.Current("CLIENTESPEDIZIONE") & " - " & ToolTipText
                Cell.ToolTip = RigheDati.Current("CLIENTESPEDIZIONE") & " - " & ToolTipText
                Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice=" &
                      RigheDati.Current("CLIENTESPEDIZIONE") & "&modalitascheda=visualizza", ""))
                Row.Cells.Add(Cell)


                'CELLA PRODOTTO
                Cell = New TableCell
                Cell.Width = Unit.Percentage(15)
                ' truncateDesc decides whether the product cell also truncates its text.
                If truncateDesc Then
                    Cell.CssClass = "textTruncate LinkCell"
                Else
                    Cell.CssClass = "LinkCell"
                End If

                ' Normal and kit lines show code and description. Only normal lines with a
                ' non-blank code link to the product card. Other row types show just the
                ' description.
                If (RigheDati.Current("TIPORIGA") & "").trim = TipoRigaCicloAttivo.Normale OrElse (RigheDati.Current("TIPORIGA") & "").trim = TipoRigaCicloAttivo.Kit Then
                    ToolTipText = RigheDati.Current("CODICEARTICOLO") & " - " & RigheDati.Current("DESCRIZIONEARTICOLO")
                    If (RigheDati.Current("CODICEARTICOLO") & "").Trim <> "" AndAlso (RigheDati.Current("TIPORIGA") & "").trim = TipoRigaCicloAttivo.Normale Then
                        Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" &
                    RigheDati.Current("CODICEARTICOLO") & "&modalitascheda=visualizza", ""))
                    End If
                Else
                    ToolTipText = RigheDati.Current("DESCRIZIONEARTICOLO") & ""
                End If
                Cell.Text = ToolTipText
                Cell.ToolTip = ToolTipText
                Row.Cells.Add(Cell)

                'NUMERODDT
                If (RigheDati.Current("NUMERODDT") & "").trim <> "" Then
                    ' The delivery note cell shows N° and, when DATADDT is a valid date, its
                    ' dd/MM/yyyy form, and links to the delivery note card. Lines without
                    ' NUMERODDT get an empty cell of the same width.
                    Cell = New TableCell
                    Cell.CssClass = "textTruncate LinkCell"
                    Cell.Width = Unit.Percentage(10)
                    Cell.Text = "N° " & (RigheDati.Current("NUMERODDT") & "").trim
                    If Utility.IsDate(RigheDati.Current("DATADDT")) Then
                        Cell.Text &= " del  " & DateTime.ParseExact(RigheDati.Current("DATADDT"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                    Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneDDTVendita&page=6&chiaveddt=" & RigheDati.Current("CHIAVEDDT") & "&modalitascheda=visualizza", ""))
                    Row.Cells.Add(Cell)
                Else
                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(10)
                    Row.Cells.Add(Cell)
                End If
                'CELLA UNITàDIMISURA
                Cell = New TableCell
                Cell.Width = Unit.Percentage(2)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Cell.Text = RigheDati.Current("UM")
                Row.Cells.Add(Cell)
                'CELLA QUANTITA
                Cell = New TableCell
                ' Body widths also add up to 100: 2+6+8+8+14+14+15+10+2+8+3+8+2 by default. With
                ' the net price shown, quantity and total drop to 6 and 5 to make room for the 5
                ' percent price cell.
                ColumnsWidth = 8
                If VISUALIZZA_PREZZO_NETTO Then ColumnsWidth -= 2
                Cell.Width = Unit.Percentage(ColumnsWidth)
                Cell.HorizontalAlign = HorizontalAlign.Right
                ' QUANTITA is formatted with N and NumeroDecimaliQuantita digits, with group
                ' separators from the current culture.
                Cell.Text = Decimal.Parse(RigheDati.Current("QUANTITA")).ToString("N" & NumeroDecimaliQuantita)
                Row.Cells.Add(Cell)

                If VISUALIZZA_PREZZO_NETTO Then
                    'CELLA PREZZO NETTO
                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(5)
                    Cell.HorizontalAlign = HorizontalAlign.Right
                    ' The net price is computed per line by the kernel from CHIAVE, one call for
                    ' each rendered row.
                    Cell.Text = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(DBData, CInt(RigheDati.Current("CHIAVE"))).ToString("N" & NumeroDecimaliTotali)
                    Row.Cells.Add(Cell)
                End If

                'CELLA VALUTA
                Cell = New TableCell
                Cell.Width = Unit.Percentage(3)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Cell.Text = RigheDati.Current("VALUTA")
                Row.Cells.Add(Cell)
                'CELLA VALORENETTO
                Cell = New TableCell
                ColumnsWidth = 8
                If VISUALIZZA_PREZZO_NETTO Then ColumnsWidth -= 3
                Cell.Width = Unit.Percentage(ColumnsWidth)
                Cell.HorizontalAlign = HorizontalAlign.Right
                ' VATOT fills the last value column with two decimals.
                Cell.Text = Decimal.Parse(RigheDati.Current("VATOT")).ToString("N" & NumeroDecimaliTotali)
                Row.Cells.Add(Cell)


                ' Appends the actions-menu cell last, passing the enumerator positioned on the
                ' current line.
                StampaTabella_Body_CascadeMenu(Row, RigheDati, AgentiAutorizzati)

                'AGGIUNGE LA RIGA
                Table.Rows.Add(Row)
            End While
            'AGGIUNTA DELLA RIGA AL BODY
            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the actions menu for one line. View in the same tab or a new tab is always offered.
    ''' Edit in the same or a new tab is offered under the same agent and lock rules as the
    ''' double-click. The menu control is added to the user control and linked to the row's button.
    ''' </summary>
    Private Sub StampaTabella_Body_CascadeMenu(ByRef Row As TableRow, ByVal RigheDati As IEnumerator, ByVal AgentiAutorizzati As String)
        Try
            'VARIABILI
            Dim Cell As TableCell
            Dim ToolTipText As String = ""
            'CREA MENU A CASCATA
            Cell = New TableCell
            Cell.Width = Unit.Percentage(2)
            Cell.HorizontalAlign = HorizontalAlign.Center
            Dim ButtonMenu As New HtmlInputButton
            ' IDs include the line's CHIAVE, so each button and menu on the page is distinct.
            ButtonMenu.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
            ButtonMenu.Attributes.Add("class", "ButtonDownload")
            'MENU A CASCATA
            If Language.ContainsKey("azioni") Then
                ToolTipText = Language("azioni")
            Else
                ToolTipText = "azioni"
            End If
            Dim Cascade As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, ToolTipText)
            Dim EnablePopUp As Boolean = False
            'CREAZIONE DELL'URL DA PASSARE AL BOTTONE
            Dim ControlUrl As String = "app=" & Request("app")
            ControlUrl &= "&page=" & 6
            ControlUrl &= "&chiavefattura=" & RigheDati.Current("CHIAVEFATTURA")
            ControlUrl &= "&provenienza=ricercaxrighe"
            ' Same card URL as the row double-click, with the full list state appended.
            GeneraUrl(ControlUrl, True, True, True, True)
            'AGGIUNTA DEL BOTTONE PER LA VISUALIZZAZIONE DELLA SCHEDA
            If (Request("sezione") & "").Trim = "prefatture" Then
                If Language.ContainsKey("visualizzaprefattura") Then
                    ToolTipText = Language("visualizzaprefattura")
                Else
                    ToolTipText = "visualizzaprefattura"
                End If
            Else
                If Language.ContainsKey("visualizzafattura") Then
                    ToolTipText = Language("visualizzafattura")
                Else
                    ToolTipText = "visualizzafattura"
                End If
            End If
            Cascade.AddButton("window.location.href = 'default.aspx?" &
                          ControlUrl &
                          "&modalitascheda=visualizza';",
                          "ButtonAccept",
                          ToolTipText,
                          CascadeMenu.Direzione.Sinistra)

            If Language.ContainsKey("visualizzafatturainnuovascheda") Then
                ToolTipText = Language("visualizzafatturainnuovascheda")
            Else
                ToolTipText = "visualizzafatturainnuovascheda"
            End If
            Cascade.AddButton(Utility.CreaScriptCambioTab("default.aspx?" &
                          ControlUrl &
                          "&modalitascheda=visualizza", ""),
                          "ButtonAccept",
                          ToolTipText,
                          CascadeMenu.Direzione.Sinistra)

            'CONTROLLA LO STATO DEL RECORD E DECIDE SE AGGIUNGERE IL TASTO DI MODIFICA OPPURE NO
            If AgentiAutorizzati = "" OrElse String.Concat(",", AgentiAutorizzati, ",").Contains("," & RigheDati.Current("AGENTE") & ",") Then
                ' Edit entries need a permitted agent and a line that no other session has locked.
                If (Not RigheDati.Current("INUSE")) OrElse (RigheDati.Current("INUSE") AndAlso RigheDati.Current("USERINUSE") & "" = Login.SessionID) Then
                    'AGGIUNT DEL BOTTONE PER LA MODIFICA DEL RECORD
                    If (Request("sezione") & "").Trim = "prefatture" Then
                        If Language.ContainsKey("modificaprefattura") Then
                            ToolTipText = Language("modificaprefattura")
                        Else
                            ToolTipText = "modificaprefattura"
                        End If
                    Else
                        If Language.ContainsKey("modificafattura") Then
                            ToolTipText = Language("modificafattura")
                        Else
                            ToolTipText = "modificafattura"
                        End If
                    End If
                    Cascade.AddButton("window.location.href = 'default.aspx?" &
                                      ControlUrl &
                                      "&modalitascheda=modifica';",
                                      "ButtonModify",
                                      ToolTipText,
                                      CascadeMenu.Direzione.Sinistra)

                    If Language.ContainsKey("modificafatturainnuovascheda") Then
                        ToolTipText = Language("modificafatturainnuovascheda")
                    Else
                        ToolTipText = "modificafatturainnuovascheda"
                    End If
                    Cascade.AddButton(Utility.CreaScriptCambioTab("default.aspx?" &
                             ControlUrl &
                             "&modalitascheda=modifica", ""),
                             "ButtonModify",
                             ToolTipText,
                             CascadeMenu.Direzione.Sinistra)


                End If
            End If
            ' The menu goes into this control's tree, not into the cell. LinkToControl attaches it
            ' to the button and opens it on a left click.
            Me.Controls.Add(Cascade)
            Cascade.LinkToControl(ButtonMenu, CascadeMenu.MouseButtons.LeftButton, CascadeMenu.Direzione.Destra, False)
            Cell.Controls.Add(ButtonMenu)
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Pager footer with first, previous, page box and total, go, next and last. Each button posts
    ''' a paging azione with the containers, live filters, current page, total pages and sort.
    ''' InizializzaValori reads these before the paging helper adjusts ActualPage.
    ''' </summary>
    Private Function StampaTabella_Paginazione() As Table
        Try
            'USERO' UNA TABELLA PER INSERIRE LE VARIE FUNZIONALITA'
            Dim Table As New Table
            Table.CssClass = "FooterTable"
            Table.Width = Unit.Percentage(100)
            Table.CellSpacing = 0
            Table.CellPadding = 0
            'COLONNE DELLA TABELLA HEADER
            Dim TabRow As New TableRow
            TabRow.CssClass = "Pager"
            Dim TabCell As TableCell
            'CELLA 1
            TabCell = New TableCell
            TabCell.HorizontalAlign = HorizontalAlign.Center
            Dim Button As New HtmlInputButton
            ' The IDs PageStart, PageBackward, PageForward and PageEnd are the targets that
            ' StampaTabella binds to keys.
            Button.ID = "PageStart"
            Button.Attributes.Add("Class", "LeftArrowAll")
            If Language.ContainsKey("start") Then
                Button.Attributes.Add("Title", Language("start"))
            Else
                Button.Attributes.Add("Title", "start")
            End If
            Dim Param As String = "app=" & Request("app")
            Param &= "&page=" & Request("page")
            Param &= "&azione=pagestart"
            GeneraUrl(Param, True, True, True, True)
            Button.Attributes.Add("onclick", "AjaxExecute('" & Param & "','" & Request("container1") & "','POST');")
            TabCell.Controls.Add(Button)
            'BOTTONE PER LA PAGINA PRECEDENTE
            Button = New HtmlInputButton
            Button.ID = "PageBackward"
            Button.Attributes.Add("Class", "LeftArrow")
            If Language.ContainsKey("backward") Then
                Button.Attributes.Add("Title", Language("backward"))
            Else
                Button.Attributes.Add("Title", "backward")
            End If
            Param = "app=" & Request("app")
            Param &= "&page=" & Request("page")
            Param &= "&azione=pagebackward"
            GeneraUrl(Param, True, True, True, True)
            Button.Attributes.Add("onclick", "AjaxExecute('" & Param & "','" & Request("container1") & "','POST');")
            TabCell.Controls.Add(Button)
            'LABEL PAGINA
            Dim Label As New Label
            Label.CssClass = "Label"
            If Language.ContainsKey("page") Then
                Label.Text = Language("page")
            Else
                Label.Text = "page"
            End If
            TabCell.Controls.Add(Label)
            'CASELLA DI TESTO PER STAMPAE LA PAGINA SELEZIONATA
            Dim InputPage As New TextBox
            InputPage.CssClass = "InputPage"
            InputPage.ID = "InputPage"
            InputPage.MaxLength = 5
            InputPage.Attributes.Add("Size", "5")
            InputPage.Text = ActualPage.ToString
            TabCell.Controls.Add(InputPage)
            'LABEL PAGINA
            Label = New Label
            Label.CssClass = "Label"
            If Language.ContainsKey("of") Then
                Label.Text = Language("of")
            Else
                Label.Text = "of"
            End If
            ' Shows TotalPage as computed by the body for this render.
            Label.Text &= " " & TotalPage.ToString
            TabCell.Controls.Add(Label)
            'BOTTONE PER FORZARE LA PAGINA SELEZIONATA
            Button = New HtmlInputButton
            Button.Attributes.Add("Class", "ButtonGo")
            Param = "app=" & Request("app")
            Param &= "&page=" & Request("page")
            Param &= "&azione=pagego"
            GeneraUrl(Param, True, True, True, True)
            ' Adds the typed page as a JavaScript expression, evaluated and encoded with
            ' encodeURIComponent at click time. PageGo clamps it.
            Param &= "&inputpage='+ encodeURIComponent(" & Me.ClientID & "_InputPage.value) + '"
            Button.Attributes.Add("onclick", "AjaxExecute('" & Param & "','" & Request("container1") & "','POST');")
            If Language.ContainsKey("go") Then
                Button.Value = Language("go")
            Else
                Button.Value = "go"
            End If
            TabCell.Controls.Add(Button)
            'BOTTONE PER LA PAGINA SUCCESSIVA
            Button = New HtmlInputButton
            Button.ID = "PageForward"
            Button.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                Button.Attributes.Add("Title", Language("forward"))
            Else
                Button.Attributes.Add("Title", "forward")
            End If
            Param = "app=" & Request("app")
            Param &= "&page=" & Request("page")
            Param &= "&azione=pageforward"
            GeneraUrl(Param, True, True, True, True)
            Button.Attributes.Add("onclick", "AjaxExecute('" & Param & "','" & Request("container1") & "')")
            TabCell.Controls.Add(Button)
            'BOTTONE PER L'ULTIMA PAGINA
            Button = New HtmlInputButton
            Button.ID = "PageEnd"
            Button.Attributes.Add("Class", "RightArrowAll")
            If Language.ContainsKey("end") Then
                Button.Attributes.Add("Title", Language("end"))
            Else
                Button.Attributes.Add("Title", "end")
            End If
            Param = "app=" & Request("app")
            Param &= "&page=" & Request("page")
            Param &= "&azione=pageend"
            GeneraUrl(Param, True, True, True, True)
            Button.Attributes.Add("onclick", "AjaxExecute('" & Param & "','" & Request("container1") & "')")
            TabCell.Controls.Add(Button)
            'AGGIUNTA DELLA CELLA ALLA RIGA
            TabRow.Cells.Add(TabCell)
            'AGGIUNTA DELLA RIGA AL BODY
            Table.Rows.Add(TabRow)
            'RITORNA LA TABELLA 
            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Moves back one page. Page 1, or anything below it, becomes 1.
    ''' </summary>
    Private Sub PageBackward()
        'CONTROLLA LE PAGINE ATTUALI E FORZA I LIMTI DI RIGA
        If ActualPage > 1 Then
            ActualPage -= 1
        Else
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Moves forward unless already at TotalPage: with 5 pages, page 3 becomes 4 and page 5 stays
    ''' 5. An ActualPage below 1 also takes the else branch and becomes TotalPage.
    ''' </summary>
    Private Sub PageForward()
        'CONTROLLA LE PAGINE ATTUALI E FORZA I LIMTI DI RIGA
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
    ''' TotalPage here is the count sent by the previous render.
    ''' </summary>
    Private Sub PageEnd()
        ActualPage = TotalPage
    End Sub

    ''' <summary>
    ''' Reads inputpage and clamps it to the range 1 to TotalPage: 9 with 5 pages gives 5, and blank
    ''' gives 0 and then 1. A non-numeric value makes Long.Parse throw outside any Try here, so
    ''' Page_Load's Catch logs it and no table is rendered.
    ''' </summary>
    Private Sub PageGo()
        'CONTROLLA LE PAGINE ATTUALI E FORZA I LIMTI DI RIGA
        If Utility.ValidateString(Request("inputpage"), MatchType.Exact).Trim = "" Then
            ActualPage = 0
        Else
            ActualPage = Long.Parse(Utility.ValidateString(Request("inputpage"), MatchType.Exact))
        End If
        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Appends the shared list state to a query string passed ByRef. Most filter values are
    ''' JavaScript fragments of the form '+ $(id).value +', not server values. They work only
    ''' because callers place the result inside a single-quoted AjaxExecute argument, and they read
    ''' the values from the page when the user clicks. The ids are ClientID plus the IDs given in
    ''' the filter row and the optional filter block.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean, ByVal Cerca As Boolean, ByVal Paginazione As Boolean, ByVal Ordinamento As Boolean)
        Try
            'CONTAINER
            If Container Then
                ' Container ids are echoed from the request, so the next response targets the same
                ' DIVs.
                Url &= "&container1=" & Request("container1")
                Url &= "&container2=" & Request("container2")
                Url &= "&container3=" & Request("container3")
            End If



            'TEXTCERCANUMEROFATTURA
            Url &= "&cercanumerofattura='+ $('" & Me.ClientID & "_TextCercaNumeroFattura').value +'"
            'CAUSALI
            Url &= "&cercacausale='+ $('" & Me.ClientID & "_RicercaCercaCausale_Hidden').value +'"
            'CLIENTEINTESTATARIO
            Url &= "&findclieint='+ $('" & Me.ClientID & "_RicercaCercaClieInt_Hidden').value +'"
            'CLIENTEFATTURA 
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACLIEFAT")) Then
                ' Added only when the flag that renders the billing-client picker is on.
                Url &= "&findcliefatt='+ $('" & Me.ClientID & "_RicercaCercaClieFatt_Hidden').value +'"
            End If
            'CLIENTESPEDIZIONE
            Url &= "&findcliesped='+ $('" & Me.ClientID & "_RicercaCercaClieSped_Hidden').value +'"
            'PRODOTTO
            Url &= "&cercaprodotto='+ $('" & Me.ClientID & "_RicercaCercaProdotto').value +'"
            'RIF DDT
            Url &= "&cercarifddt='+ $('" & Me.ClientID & "_TextCercaRifDDT').value +'"
            'DATAFATTURARADA
            Url &= "&cercadatafatturada='+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaDa_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaDa_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaDa_Giorno').value,2) +'"
            'DATAFATTURAA
            Url &= "&cercadatafatturaa='+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaA_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaA_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_SelCercaDataFatturaA_Giorno').value,2) +'"

            'PAGINAZIONE
            If Paginazione Then
                ' Paging values are the server-side numbers of this render.
                Url &= "&actualpage=" & ActualPage
                Url &= "&totalpage=" & TotalPage
            End If
            'ORDINAMENTO
            If Ordinamento Then
                ' Sort values currently in effect.
                Url &= "&orddettaglio=" & Ord_Dettaglio
                Url &= "&ordverso=" & Ord_Verso
            End If

            ' The section is always carried, so a pre-invoice list stays in that section across
            ' reloads.
            Url &= "&sezione=" & Request("sezione")

            'FILTAGGR_ASSOCIAZIONE
            If ListaParametri.ContainsKey("FILTAGGR_ASSOCIAZIONE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_ASSOCIAZIONE")) Then
                ' Optional filter values are wrapped in encodeURIComponent. Each is sent only when
                ' the same flag that renders its picker is on.
                Url &= "&findassociazione='+ encodeURIComponent($('" & Me.ClientID & "_SearchAssociazione_Hidden').value) +'"
            End If
            'FILTAGGR_MODPAGAMENTO
            If ListaParametri.ContainsKey("FILTAGGR_MODPAGAMENTO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MODPAGAMENTO")) Then
                Url &= "&findmodpag='+ encodeURIComponent($('" & Me.ClientID & "_SearchModPag_Hidden').value) +'"
            End If
            'FILTAGGR_CONSORZIO
            If ListaParametri.ContainsKey("FILTAGGR_CONSORZIO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CONSORZIO")) Then
                Url &= "&findconsorzio='+ encodeURIComponent($('" & Me.ClientID & "_SearchConsorzio_Hidden').value) +'"
            End If
            'FILTAGGR_MAGAZZINO
            If ListaParametri.ContainsKey("FILTAGGR_MAGAZZINO") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_MAGAZZINO")) Then
                Url &= "&findmagazzino='+ encodeURIComponent($('" & Me.ClientID & "_SearchMagazzino_Hidden').value) +'"
            End If
            If ListaParametri.ContainsKey("FILTAGGR_DATACREAZIONERIGA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_DATACREAZIONERIGA")) Then
                ' The creation date is built from the three picker parts padded to 4, 2 and 2
                ' digits, so month 3 becomes 03, giving the yyyyMMdd that the body parses.
                Url &= "&finddatacreazione='+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONE_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONE_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_SEARCHDATACREAZIONE_Giorno').value,2) +'"
            End If
            'FILTAGGR_AGENTE
            If ListaParametri.ContainsKey("FILTAGGR_AGENTE") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_AGENTE")) Then
                Url &= "&findagente='+ encodeURIComponent($('" & Me.ClientID & "_searchAgente_Hidden').value) +'"
            End If
            'FILTAGGR_CAPOZONA
            If ListaParametri.ContainsKey("FILTAGGR_CAPOZONA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CAPOZONA")) Then
                Url &= "&findcapozona='+ encodeURIComponent($('" & Me.ClientID & "_searchCapoZona_Hidden').value) +'"
            End If
            'FILTAGGR_CODIVA
            If ListaParametri.ContainsKey("FILTAGGR_CODIVA") AndAlso Boolean.Parse(ListaParametri("FILTAGGR_CODIVA")) Then
                Url &= "&findassogiva='+ encodeURIComponent($('" & Me.ClientID & "_SearchCodIva_Hidden').value) +'"
            End If
            ' The area dropdown value is always sent, because the dropdown is always rendered.
            Url &= "&itaest='+ $('" & Me.ClientID & "_DropItaEst').value +'"
            If ListaParametri.GetFlag("FILTAGGR_FORNITORESUGGERITO", False) Then
                ' The suggested supplier uses the popup's own helper to build its request
                ' fragment.
                Url &= PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "SearchFornitoreSuggerito", "findfornitoresuggerito", False)
            End If
        Catch ex As Exception
            ' Logged under PWNET, as in Page_Load.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

End Class
