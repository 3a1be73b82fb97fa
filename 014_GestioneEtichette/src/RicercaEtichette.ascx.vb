' Renders a user control that lists stored labels (rows of dt_label) in a paged, filterable grid
' and offers a print and a delete action per row. The first request, without azione, only emits
' three empty DIV containers and a script that calls AjaxExecute back with azione=showtable; every
' later request rebuilds the whole grid through StampaCorpo. The server keeps no grid state
' between requests. The current page, the page count, the sort pair, the filter values and the
' client ids of the three containers travel in each request's query, and InizializzaValori reads
' them into fields before any action runs. GeneraUrl copies that state back into every link the
' control emits, so paging and actions keep the same filters and targets.
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports System.Globalization
Imports ControlliGrafici
Imports PopUpRicerca
Imports System.Web.UI
Imports PWKernel

''' <summary>
''' Every field holds a per-request value. All of them are refilled on each load from the session
''' login and the request, and the paging methods rewrite the page fields before StampaCorpo reads
''' them.
''' </summary>
Public Class RicercaEtichette
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Helper built in Page_Load from the login. It supplies the dictionary, the function and
    ''' parameter lists, the code-description lookups and the LogRecord call that every Catch in
    ''' this control uses.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Localised texts by key for the user's language. Most reads check ContainsKey and fall back
    ''' to the key itself, so a missing translation shows the raw key instead of failing. Reads that
    ''' index the dictionary directly throw KeyNotFoundException when the key is absent.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Function settings of the application named by the app query value. Only the RIGHEPERPAGINA
    ''' entry is read, in TableBody.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Session login. It supplies the company code, the ODBC connection string, the DBType that
    ''' picks the paging syntax and the user name passed to LogRecord.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Rows per page. TableBody sets it from RIGHEPERPAGINA, or to 20 when that entry is absent or
    ''' blank.
    ''' </summary>
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' Page count. It arrives with the request so the paging actions can clamp against it.
    ''' TableBody then overwrites it with the count for the current filters, so links built after
    ''' that carry the fresh value.
    ''' </summary>
    Private TotalPage As Integer
    ''' <summary>
    ''' One-based current page taken from the request. PageBackward, PageForward and PageGo adjust
    ''' it before TableBody turns it into a row offset.
    ''' </summary>
    Private ActualPage As Integer
    ''' <summary>
    ''' Sort column and direction ("crescente" or "decrescente") carried between requests.
    ''' InizializzaValori supplies the defaults CODICEPRODOTTO and crescente.
    ''' </summary>
    Private Ord_Dettaglio As String
    Private Ord_Verso As String
    ''' <summary>
    ''' Document helpers built per request with the login. TableBody uses them to fetch the header
    ''' of the record each label refers to, so the reference column can show that record's number
    ''' and date.
    ''' </summary>
    Private FunzioniDDTFornitore As FunzioniDDTFornitore
    Private FunzioniAllestimentiVendita As FunzioniAllestimentiVendita
    Private FunzioniDDTVendita As FunzioniDDTVendita
    Private FunzioniFattureVendita As FunzioniFattureVendita
    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    Private FunzioniOrdiniContoLavoro As FunzioniOrdiniContoLavoro
    Private FunzioniOrdiniAcquisto As FunzioniOrdiniAcquisto
    Private FunzioniPackingList As FunzioniPackingList

    ''' <summary>
    ''' Fixed ID, so that ClientID stays the same from one request to the next. Every script here
    ''' prefixes ClientID to element ids such as _DropTipoEtichetta or _InputPage.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ID = "RicercaEtichette"
    End Sub

    ''' <summary>
    ''' Entry point for both the first page request and the AJAX calls. Login and Utility are set
    ''' before the Try so the Catch can still log. InizializzaValori must run before the Select
    ''' because the paging actions and StampaCorpo read the fields it fills from the query.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)

        ' Everything from the dictionary load onward is inside this Try. Any failure, such as a
        ' non-numeric actualpage parsed in InizializzaValori, is only logged, and the response
        ' then carries no grid.
        Try
            'Recupero del dizionario
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneEtichette\Dictionary"), "application")

            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)

            InizializzaValori()

            ' Dispatch on azione. An empty value means first load, which only writes the
            ' placeholders. The three paging actions move ActualPage and then redraw. Every other
            ' value, including the showtable sent by the placeholder script and by the search
            ' button, redraws with the request's current state.
            Select Case If(Request("azione"), "")
                Case ""
                    CreaContainer()
                ' The paging actions change only ActualPage. The redraw that follows recounts the
                ' rows and may replace TotalPage.
                Case "pagebackward"
                    PageBackward()
                    StampaCorpo()
                Case "pageforward"
                    PageForward()
                    StampaCorpo()
                Case "pagego"
                    PageGo()
                    StampaCorpo()
                Case Else
                    StampaCorpo()
            End Select

        Catch ex As Exception
            ' Logged with "PWNET" as the second argument, where the other handlers pass
            ' Login.Utente.
            Utility.LogRecord(ex, "PWNET")
        End Try


    End Sub

    ''' <summary>
    ''' Builds the per-request helpers and reads the paging and sort state from the query. Paging
    ''' values go through Integer.Parse, so a non-numeric actualpage or totalpage throws out to
    ''' Page_Load's Catch; a missing or empty one defaults to 1.
    ''' </summary>
    Private Sub InizializzaValori()

        FunzioniDDTFornitore = New FunzioniDDTFornitore(Login)
        FunzioniAllestimentiVendita = New FunzioniAllestimentiVendita(Login)
        FunzioniDDTVendita = New FunzioniDDTVendita(Login)
        FunzioniFattureVendita = New FunzioniFattureVendita(Login)
        FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)
        FunzioniOrdiniContoLavoro = New FunzioniOrdiniContoLavoro(Login)
        FunzioniPackingList = New FunzioniPackingList(Login)
        FunzioniOrdiniAcquisto = New FunzioniOrdiniAcquisto(Login)

        If If(Request("actualpage"), "") <> "" Then
            ActualPage = Integer.Parse(Request("actualpage"))
        Else
            ActualPage = 1
        End If

        If If(Request("totalpage"), "") <> "" Then
            TotalPage = Integer.Parse(Request("totalpage"))
        Else
            TotalPage = 1
        End If


        ' Sort values are trimmed only for the emptiness test, and a non-blank value is kept
        ' untrimmed. Example: with no orddettaglio and no ordverso, the fields become
        ' CODICEPRODOTTO and crescente.
        If If(Request("orddettaglio"), "").Trim <> "" Then
            Ord_Dettaglio = Request("orddettaglio")
        Else
            Ord_Dettaglio = "CODICEPRODOTTO"
        End If

        If If(Request("ordverso"), "").Trim <> "" Then
            Ord_Verso = Request("ordverso")
        Else
            Ord_Verso = "crescente"
        End If

    End Sub

    ''' <summary>
    ''' Reads a query value, turning a missing one into an empty string, and escapes it for use
    ''' inside a single-quoted JavaScript string literal. Every AjaxExecute call in this control
    ''' embeds request values this way. Example: O'Neil comes back as O\'Neil, so the quote can't
    ''' end the literal early.
    ''' </summary>
    Private Function ValoreScript(ByVal Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(If(Request(Nome), ""))
    End Function

#Region " Gestione griglia"
    ''' <summary>
    ''' First-load output. The three empty DIVs are added to the control, so their client ids are
    ''' Me.ClientID followed by _Container1, _Container2 and _Container3. The script then calls
    ''' AjaxExecute with azione=showtable, those ids and whatever paging and sort values the first
    ''' request had. It passes Container1's id as the second argument.
    ''' </summary>
    Private Sub CreaContainer()

        Try

            Dim HtmlContainer1 = New HtmlGenericControl("DIV")
            HtmlContainer1.ID = "Container1"
            Me.Controls.Add(HtmlContainer1)

            Dim HtmlContainer2 = New HtmlGenericControl("DIV")
            HtmlContainer2.ID = "Container2"
            Me.Controls.Add(HtmlContainer2)

            Dim HtmlContainer3 = New HtmlGenericControl("DIV")
            HtmlContainer3.ID = "Container3"
            Me.Controls.Add(HtmlContainer3)

            Dim HtmlScript As HtmlGenericControl
            HtmlScript = New HtmlGenericControl("SCRIPT")

            ' The query is assembled inside a JavaScript string literal, so request values pass
            ' through ValoreScript. The container ids are built from ClientID here.
            HtmlScript.InnerHtml = "AjaxExecute('app=" & ValoreScript("app")
            HtmlScript.InnerHtml += "&page=" & ValoreScript("page")
            HtmlScript.InnerHtml += "&azione=showtable"
            HtmlScript.InnerHtml += "&container1=" & Me.ClientID & "_" & HtmlContainer1.ID
            HtmlScript.InnerHtml += "&container2=" & Me.ClientID & "_" & HtmlContainer2.ID
            HtmlScript.InnerHtml += "&container3=" & Me.ClientID & "_" & HtmlContainer3.ID
            HtmlScript.InnerHtml += "&actualpage=" & ValoreScript("actualpage")
            HtmlScript.InnerHtml += "&totalpage=" & ValoreScript("totalpage")
            HtmlScript.InnerHtml += "&orddettaglio=" & ValoreScript("orddettaglio")
            HtmlScript.InnerHtml += "&ordverso=" & ValoreScript("ordverso")
            HtmlScript.InnerHtml += "','" + Me.ClientID & "_" & HtmlContainer1.ID + "','POST');"

            Me.Controls.Add(HtmlScript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Appends the state groups chosen by the four flags to UrlAjax; the string is ByRef, so the
    ''' caller's URL grows in place. Container ids and filters are copied from the incoming query.
    ''' Paging values come from the fields, so links built after TableBody carry the recounted
    ''' TotalPage, while the toolbar and search links, built earlier, carry the request's value.
    ''' </summary>
    Private Sub GeneraUrl(ByRef UrlAjax As String, ByVal Container As Boolean, ByVal Paginazione As Boolean, ByVal Ordinamento As Boolean, ByVal Parametri As Boolean)

        Try

            If Container = True Then
                UrlAjax += "&container1=" & ValoreScript("container1")
                UrlAjax += "&container2=" & ValoreScript("container2")
                UrlAjax += "&container3=" & ValoreScript("container3")
            End If

            ' ActualPage and TotalPage are integers, so they are appended without escaping.
            If Paginazione = True Then
                UrlAjax += "&actualpage=" & ActualPage
                UrlAjax += "&totalpage=" & TotalPage
            End If

            ' The sort fields may hold raw query text, so they are escaped for the JavaScript
            ' literal.
            If Ordinamento = True Then
                UrlAjax += "&orddettaglio=" & System.Web.HttpUtility.JavaScriptStringEncode(Ord_Dettaglio)
                UrlAjax += "&ordverso=" & System.Web.HttpUtility.JavaScriptStringEncode(Ord_Verso)
            End If

            ' The filters the list was drawn with, so that paging keeps them.
            If Parametri = True Then
                UrlAjax += "&findtipoetichetta=" & ValoreScript("findtipoetichetta")
                UrlAjax += "&findprodotto=" & ValoreScript("findprodotto")
                UrlAjax += "&findelemento=" & ValoreScript("findelemento")
                UrlAjax += "&findlotto=" & ValoreScript("findlotto")
                UrlAjax += "&findtiporiferimento=" & ValoreScript("findtiporiferimento")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Draws the full grid response in a fixed order: the tab-update script, the toolbar, the
    ''' banner, then the scroll table and the keyboard handler. One ODBC connection is opened here
    ''' and lent to TableHeader and TableBody. The Finally closes it if an exception left it open.
    ''' </summary>
    Private Sub StampaCorpo()
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'script gestione cambio tab
            Dim HtmlScript As HtmlGenericControl
            HtmlScript = New HtmlGenericControl("SCRIPT")
            HtmlScript.InnerHtml = Utility.CreaScriptAggirnaTab("Etichette", "Ricerca etichette", "")
            Controls.Add(HtmlScript)

            ' The toolbar links are built before TableBody recounts, so their totalpage is still
            ' the one that arrived with the request.
            InserisciToolBar()

            Header()

            ' The table is added to Controls before its parts are assigned. After logging a
            ' failure, TableHeader and TableBody return Nothing, and that Nothing is assigned as
            ' it is.
            Dim Tabella As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ScrollTable", 96, False, 0, True, True)
            Controls.Add(Tabella)
            Tabella.Header = TableHeader(DBData)
            ' TableBody must run before the footer test because it replaces TotalPage with the
            ' count for the current filters. Example: 45 matching rows at 20 per page give 3
            ' pages, so the footer appears; 15 rows give 1 page and no footer.
            Tabella.Body = TableBody(DBData)
            Dim Buttons As KeyboardManager.KeyboardButtonsListAction
            If TotalPage > 1 Then
                Tabella.Footer = TableFooter()
            End If
            ' The Enter key entry gets the client id built for the search button, which
            ' TableHeader creates with ID ButtonCerca.
            Buttons.EnterKey = Me.ClientID & "_" & "ButtonCerca"
            Dim Keyboard = New KeyboardManager(Login, Buttons, "paginaprincipale")
            Controls.Add(Keyboard)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the main toolbar with two buttons. The new-label button posts
    ''' azione=inseriscietichetta to page 2 with all the current state and targets the container2 id
    ''' from the query. The desktop button, bound to F12, sends the browser to default.aspx with
    ''' page=4 for the same app.
    ''' </summary>
    Private Sub InserisciToolBar()
        Try
            Dim Toolbar As New ToolBar(Login, "MainToolBar", False, ToolBar.AttivaStutturaTastiFunzione.NonAttivare)

            Dim Titolo As String = ""
            If Language.ContainsKey("nuovaetichetta") Then
                Titolo = Language("nuovaetichetta")
            Else
                Titolo = "nuovaetichetta"
            End If
            Dim UrlChiamata = "AjaxExecute('"
            UrlChiamata += "app=" & ValoreScript("app")
            UrlChiamata += "&page=2"
            UrlChiamata += "&azione=inseriscietichetta"
            ' All four flags are set, so the insert page receives the containers, paging, sort and
            ' filters of the current view.
            GeneraUrl(UrlChiamata, True, True, True, True)
            UrlChiamata += "','" + ValoreScript("container2") + "','POST');"

            Toolbar.AddButton(UrlChiamata, "ButtonAdd", Titolo, KeyboardManager.KeyboardButtonsFunction.None, Nothing)
            If Language.ContainsKey("tornaadesktop") Then
                Titolo = Language("tornaadesktop")
            Else
                Titolo = "tornaadesktop"
            End If
            Toolbar.AddButton("window.location.href = 'default.aspx?app=" + ValoreScript("app") + "&page=4'", "ButtonDesktop", Titolo, KeyboardManager.KeyboardButtonsFunction.F12Key, Nothing)

            Controls.Add(Toolbar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Banner table above the grid. It has a 6% cell with the barcode icon DIV and a 94% cell
    ''' holding the localised title.
    ''' </summary>
    Private Sub Header()

        Dim Tabella As New Table
        Tabella.CssClass = "WhiteTable"
        Tabella.Width = Unit.Percentage(100)
        Tabella.CellPadding = 1
        Tabella.CellSpacing = 1

        Dim Riga As New TableRow
        Dim Colonna As New TableCell
        Colonna.Width = Unit.Percentage(6)
        Dim Immagine As New HtmlGenericControl("DIV")
        Immagine.Attributes.Add("Class", "IconDiv Barcode")
        Colonna.Controls.Add(Immagine)
        Riga.Cells.Add(Colonna)

        Colonna = New TableCell
        Colonna.Width = Unit.Percentage(94)
        Dim Sottotabella As New Table
        Sottotabella.Width = Unit.Percentage(100)
        Sottotabella.CellPadding = 0
        Sottotabella.CellSpacing = 0
        Sottotabella.CssClass = "WhiteTable"
        Dim Sottoriga As New TableRow
        Sottoriga.CssClass = "WhiteRow"
        Dim Sottocella As New TableCell
        Sottocella.Width = Unit.Percentage(100)
        Sottocella.CssClass = "BlueCell"
        ' Unlike most lookups here, this one indexes Language directly, and Header has no Try. A
        ' missing gestioneetichette key therefore throws KeyNotFoundException into StampaCorpo's
        ' Catch, and the table after the banner is never built.
        Sottocella.Text = Language("gestioneetichette")
        Sottoriga.Cells.Add(Sottocella)
        Sottotabella.Rows.Add(Sottoriga)
        Colonna.Controls.Add(Sottotabella)
        Riga.Cells.Add(Colonna)

        Tabella.Rows.Add(Riga)


        Me.Controls.Add(Tabella)

    End Sub

#Region " Tabella"

    ''' <summary>
    ''' Returns a table with a row of column titles and a search row whose controls show the filters
    ''' of the current request. It reads the label types through the connection it is given. Any
    ''' failure is logged and Nothing is returned.
    ''' </summary>
    Private Function TableHeader(ByRef DBData As System.Data.Odbc.OdbcConnection) As System.Web.UI.WebControls.Table

        Try
            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Tabella.CssClass = "TableGenerica"

            Dim colonna As TableHeaderCell

            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"

            colonna = New TableHeaderCell
            colonna.Width = Unit.Percentage(8)
            colonna.Text = If(Language.ContainsKey("tpoetichetta"), Language("tpoetichetta"), "tpoetichetta")
            Riga.Cells.Add(colonna)

            colonna = New TableHeaderCell
            colonna.Width = Unit.Percentage(20)
            colonna.Text = If(Language.ContainsKey("prodotto"), Language("prodotto"), "prodotto")
            Riga.Cells.Add(colonna)

            colonna = New TableHeaderCell
            colonna.Width = Unit.Percentage(20)
            colonna.Text = If(Language.ContainsKey("lotto"), Language("lotto"), "lotto")
            Riga.Cells.Add(colonna)

            colonna = New TableHeaderCell
            colonna.Width = Unit.Percentage(8)
            colonna.Text = If(Language.ContainsKey("quantita"), Language("quantita"), "quantita")
            Riga.Cells.Add(colonna)

            colonna = New TableHeaderCell
            colonna.Width = Unit.Percentage(20)
            colonna.Text = If(Language.ContainsKey("riferimento"), Language("riferimento"), "riferimento")
            Riga.Cells.Add(colonna)

            colonna = New TableHeaderCell
            colonna.Width = Unit.Percentage(20)
            colonna.Text = If(Language.ContainsKey("elemento"), Language("elemento"), "elemento")
            Riga.Cells.Add(colonna)

            ' The narrow column titled S sits over the printed tick that TableBody draws. The last
            ' title is blank, above the per-row action button.
            colonna = New TableHeaderCell
            colonna.Width = Unit.Percentage(2)
            colonna.Text = "S"
            Riga.Cells.Add(colonna)

            colonna = New TableHeaderCell
            colonna.Width = Unit.Percentage(2)
            colonna.Text = ""
            Riga.Cells.Add(colonna)

            Tabella.Rows.Add(Riga)

            'RIGA PER LE RICERCHE
            Riga = New TableRow
            ' Second row, with one filter control per column. The cells under the quantity and S
            ' titles stay empty, and the last cell holds the search button.
            Riga.CssClass = "TrSearch"

            Dim celletta As New TableCell
            ' Label-type filter. A blank first item means no filter; it is followed by every row
            ' of an_etichette, with DESCRIZIONE as text and CODICE as value.
            Dim ListaTipiEtichette = New DropDownList
            ListaTipiEtichette.ID = "DropTipoEtichetta"
            ListaTipiEtichette.Width = Unit.Percentage(90)
            Dim Voce = New ListItem("", "")
            ListaTipiEtichette.Items.Add(Voce)
            Dim strSQL = "SELECT * FROM an_etichette"
            Dim CMDApp As New OdbcCommand(strSQL, DBData)
            Dim DA As New OdbcDataAdapter(CMDApp)
            Dim DTApp As New DataTable
            DA.Fill(DTApp)
            For Each rigaAgenti As DataRow In DTApp.Rows
                Voce = New ListItem(rigaAgenti("DESCRIZIONE"), rigaAgenti("CODICE"))
                ListaTipiEtichette.Items.Add(Voce)
            Next
            ' Restores the filter used for this request. If the value is not among the items, the
            ' DropDownList setter throws ArgumentOutOfRangeException, and the Catch returns
            ' Nothing for the header.
            If If(Request("findtipoetichetta"), "").Trim <> "" Then
                ListaTipiEtichette.SelectedValue = Request("findtipoetichetta")
            End If
            celletta.Controls.Add(ListaTipiEtichette)
            Riga.Cells.Add(celletta)

            celletta = New TableCell
            ' Product lookup popup bound to an_prod, given the container2 and container3 ids from
            ' the query. The search button reads the element Me.ClientID & "_FindProdotto_Hidden"
            ' for this filter, so the ID FindProdotto must not change.
            Dim FindProdotto = New PopUpRicerca.PopupRicerca(Login, "FindProdotto", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            FindProdotto.Width = Unit.Percentage(98)
            FindProdotto.HeightWindow = 500
            FindProdotto.WidthWindow = 1200
            FindProdotto.Value = If(Request("findprodotto"), "")
            celletta.Controls.Add(FindProdotto)
            Riga.Cells.Add(celletta)

            celletta = New TableCell
            ' Lot lookup on dt_lotti_head, keyed by CHIAVE and shown by code. Its value is the lot
            ' key that TableBody compares with CHIAVETESTATALOTTO. Unlike the product filter, its
            ' value is assigned only when the query value is non-blank.
            Dim findlotto = New PopUpRicerca.PopupRicerca(Login, "FindLotto", "dt_lotti_head", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            findlotto.Width = Unit.Percentage(98)
            findlotto.HeightWindow = 500
            findlotto.WidthWindow = 1200
            findlotto.CodeField = "CHIAVE"
            findlotto.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
            If If(Request("findlotto"), "").Trim <> "" Then
                findlotto.Value = If(Request("findlotto"), "")
            End If
            celletta.Controls.Add(findlotto)
            Riga.Cells.Add(celletta)

            ' This empty cell keeps the following filters aligned under their titles.
            celletta = New TableCell()
            Riga.Cells.Add(celletta)

            celletta = New TableCell
            ' Reference-type filter. TableBody parses these numeric item values with Long.Parse
            ' and compares them with TIPORIFERIMENTO. The first five texts are read without
            ' ContainsKey, so a missing translation throws and ends the header build in the Catch.
            Dim ListaTipiRiferimento = New DropDownList
            ListaTipiRiferimento.Width = Unit.Percentage(90)
            ListaTipiRiferimento.ID = "DropTipoRiferimento"
            Voce = New ListItem("", "")
            ListaTipiRiferimento.Items.Add(Voce)
            Voce = New ListItem(Language("ddtfornitore"), 1)
            ListaTipiRiferimento.Items.Add(Voce)
            Voce = New ListItem(Language("allestimento"), 2)
            ListaTipiRiferimento.Items.Add(Voce)
            Voce = New ListItem(Language("ddtvendita"), 3)
            ListaTipiRiferimento.Items.Add(Voce)
            Voce = New ListItem(Language("packinglist"), 4)
            ListaTipiRiferimento.Items.Add(Voce)
            Voce = New ListItem(Language("fatturavendita"), 5)
            ListaTipiRiferimento.Items.Add(Voce)
            If Language.ContainsKey("produzioneinterna") Then
                Voce = New ListItem(Language("produzioneinterna"), 6)
            Else
                Voce = New ListItem("produzioneinterna", 6)
            End If
            ListaTipiRiferimento.Items.Add(Voce)
            If Language.ContainsKey("movimentomagazzino") Then
                Voce = New ListItem(Language("movimentomagazzino"), 8)
            Else
                Voce = New ListItem("movimentomagazzino", 8)
            End If
            ListaTipiRiferimento.Items.Add(Voce)
            If Language.ContainsKey("ordineterzista") Then
                Voce = New ListItem(Language("ordineterzista"), 9)
            Else
                Voce = New ListItem("ordineterzista", 9)
            End If
            ListaTipiRiferimento.Items.Add(Voce)
            If Language.ContainsKey("packinglist") Then
                Voce = New ListItem(Language("packinglist"), 4)
            Else
                Voce = New ListItem("packinglist", 4)
            End If
            ListaTipiRiferimento.Items.Add(Voce)
            If Language.ContainsKey("ordineacquisto") Then
                Voce = New ListItem(Language("ordineacquisto"), 11)
            Else
                Voce = New ListItem("ordineacquisto", 11)
            End If
            ListaTipiRiferimento.Items.Add(Voce)
            If If(Request("findtiporiferimento"), "").Trim <> "" Then
                ListaTipiRiferimento.SelectedValue = Request("findtiporiferimento")
            End If
            celletta.Controls.Add(ListaTipiRiferimento)
            Riga.Cells.Add(celletta)

            celletta = New TableCell
            ' Counterparty lookup on an_enti that shows RAGIONE. TableBody compares its value with
            ' ELEMENTO.
            Dim FindElemento = New PopUpRicerca.PopupRicerca(Login, "FindElemento", "an_enti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            FindElemento.Width = Unit.Percentage(98)
            FindElemento.HeightWindow = 500
            FindElemento.WidthWindow = 1200
            FindElemento.DescriptionField = "RAGIONE"
            If If(Request("findelemento"), "").Trim <> "" Then
                FindElemento.Value = If(Request("findelemento"), "")
            End If
            celletta.Controls.Add(FindElemento)
            Riga.Cells.Add(celletta)

            celletta = New TableCell()
            Riga.Cells.Add(celletta)

            'RIGA PER I PULSANTI DI RICERCA
            Dim UrlAjax = "app=" + ValoreScript("app")
            UrlAjax += "&page=" + ValoreScript("page")
            UrlAjax += "&azione=showtable"
            ' Each filter is spliced in as a client-side expression: a quote closes the literal,
            ' the element's value is concatenated at click time, and a new literal opens. The
            ' search therefore posts what the user has just chosen rather than what the request
            ' carried.
            UrlAjax += "&findtipoetichetta='+ $('" + Me.ClientID + "_DropTipoEtichetta').value +'"
            UrlAjax += "&findprodotto='+ $('" + Me.ClientID + "_FindProdotto_Hidden').value +'"
            UrlAjax += "&findelemento='+ $('" + Me.ClientID + "_FindElemento_Hidden').value +'"
            UrlAjax += "&findlotto='+ $('" + Me.ClientID + "_FindLotto_Hidden').value +'"
            UrlAjax += "&findtiporiferimento='+ $('" + Me.ClientID + "_DropTipoRiferimento').value +'"

            ' Containers and paging are added, but not the sort or the old filters, because the
            ' new filters are already in the URL. With no sort, the next request falls back to
            ' CODICEPRODOTTO and crescente. The current actualpage is sent unchanged, so a search
            ' keeps the page number of the view it starts from.
            GeneraUrl(UrlAjax, True, True, False, False)

            celletta = New TableCell
            celletta.VerticalAlign = VerticalAlign.Top
            celletta.HorizontalAlign = HorizontalAlign.Right

            ' Search button. Its ID ButtonCerca is the one StampaCorpo hands to the keyboard
            ' manager for Enter, and the response targets the container1 id from the query.
            Dim img = New HtmlControls.HtmlInputButton
            img.ID = "ButtonCerca"
            img.Attributes.Add("Class", "ButtonSearch")
            img.Attributes.Add("Title", Language("search"))
            img.Attributes.Add("OnClick", "AjaxExecute('" + UrlAjax + "','" + ValoreScript("container1") + "','POST');")
            celletta.Controls.Add(img)
            Riga.Cells.Add(celletta)

            Tabella.Rows.Add(Riga)

            TableHeader = Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            TableHeader = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds a sort toggle for Colonna. On the active column it links to the opposite direction,
    ''' with an up arrow when ascending and a down arrow when descending. On any other column it
    ''' links to descending with the inactive down arrow. If Ord_Verso is neither word, the active
    ''' column's button gets no handler and no class. Example: Ord_Dettaglio CODICEPRODOTTO,
    ''' crescente and Colonna CODICEPRODOTTO give ordverso=decrescente and ButtonActiveUpArrow.
    ''' </summary>
    Private Function StampaTabella_HerderRow_ButtonOrdinamento(Colonna As String) As HtmlControls.HtmlInputButton

        Try

            Dim Immagine = New HtmlControls.HtmlInputButton
            Dim UrlAjax = "app=" + ValoreScript("app")
            UrlAjax += "&page=" + ValoreScript("page")
            UrlAjax += "&azione=" & ValoreScript("azione")
            ' Ordering is left out of GeneraUrl so the new pair can be appended once below.
            ' Containers, paging and filters are kept, so a re-sort stays within the current view.
            GeneraUrl(UrlAjax, True, True, False, True)

            If Colonna = Ord_Dettaglio Then
                If Ord_Verso.ToLower = "crescente" Then
                    UrlAjax += "&orddettaglio=" & Colonna
                    UrlAjax += "&ordverso=decrescente"
                    Immagine.Attributes.Add("onclick", "AjaxExecute('" + UrlAjax + "','" + ValoreScript("container1") + "','POST');")
                    Immagine.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower = "decrescente" Then
                    UrlAjax += "&orddettaglio=" & Colonna
                    UrlAjax += "&ordverso=crescente"
                    Immagine.Attributes.Add("onclick", "AjaxExecute('" + UrlAjax + "','" + ValoreScript("container1") + "','POST');")
                    Immagine.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else
                UrlAjax += "&orddettaglio=" & Colonna
                UrlAjax += "&ordverso=decrescente"
                Immagine.Attributes.Add("onclick", "AjaxExecute('" + UrlAjax + "','" + ValoreScript("container1") + "','POST');")
                Immagine.Attributes.Add("class", "ButtonNotActiveDownArrow")
            End If

            StampaTabella_HerderRow_ButtonOrdinamento = Immagine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            StampaTabella_HerderRow_ButtonOrdinamento = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs the filtered, paged query on dt_label and recounts the matching rows to refresh
    ''' TotalPage. Each row becomes a grid row with looked-up descriptions, its source document, a
    ''' printed mark and an action menu. Any exception is logged and Nothing is returned for the
    ''' whole body, including one thrown for an unresolved reference on a single row.
    ''' </summary>
    Private Function TableBody(ByRef DBData As System.Data.Odbc.OdbcConnection) As System.Web.UI.WebControls.Table

        Try

            Dim TestataDDT_Fornitore As FunzioniDDTFornitore.TestataDDTFornitore = Nothing
            Dim TestataAllVend As FunzioniAllestimentiVendita.TestataAllestimentoVendita = Nothing
            Dim TestataDDT_Vend As FunzioniDDTVendita.TestataDDTVendita = Nothing
            Dim TestataFV As FunzioniFattureVendita.TestataFatturaVendita = Nothing
            Dim Ordine_Produzione As FunzioniOrdiniProduzione.OrdineProduzione = Nothing
            Dim Ordine_ContoLaboro As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = Nothing
            Dim Ordine_Acquisto As FunzioniOrdiniAcquisto.TestataOrdineAcquisto = Nothing
            Dim TestataPackingList As FunzioniPackingList.TestataPackingList = Nothing

            Dim HtmlIcona As HtmlControls.HtmlGenericControl = Nothing

            Dim Tabella As New Table
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Tabella.CssClass = "CoolGridSmall"
            Dim Riga As TableRow
            Dim Colonna As TableCell

            'Ricavo il numero totale di righe e faccio il count dei dati necessari
            Dim strSQL As String = ""

            strSQL += "SELECT * FROM dt_label  "

            Dim ParametriWhere As New List(Of Object)
            ' Rows with no company (DITTA NULL or empty) are shown for every company, alongside
            ' the rows of the login's company. Appending "" turns a Nothing company into an empty
            ' string.
            Dim Where As String = "WHERE (DITTA IS NULL OR DITTA='' OR DITTA = ?) "
            ParametriWhere.Add(Login.Azienda & "")


            'filtri inseriti
            If If(Request("findprodotto"), "") <> "" Then
                Where += " AND CODICEPRODOTTO=?"
                ' ODBC parameters are positional, so each value must go into ParametriWhere in the
                ' same order as its ? in Where. Both the count query and the page query replay
                ' this list.
                ParametriWhere.Add(Request("findprodotto"))
            End If

            If If(Request("findtipoetichetta"), "") <> "" Then
                Where += " AND TIPOETICHETTA=?"
                ' Type filters go through Long.Parse, so a non-numeric value throws and the body
                ' is dropped.
                ParametriWhere.Add(Long.Parse(Request("findtipoetichetta")))
            End If

            If If(Request("findelemento"), "") <> "" Then
                Where += " AND ELEMENTO=?"
                ParametriWhere.Add(Request("findelemento"))
            End If

            If If(Request("findlotto"), "") <> "" Then
                Where += " AND CHIAVETESTATALOTTO=?"
                ParametriWhere.Add(Request("findlotto"))
            End If

            If If(Request("findtiporiferimento"), "") <> "" Then
                Where += " AND TIPORIFERIMENTO=?"
                ParametriWhere.Add(Long.Parse(Request("findtiporiferimento")))
            End If


            ' Where is kept separate so the count query can reuse it without ORDER BY or the
            ' paging clause.
            strSQL += Where

            If If(Request("ordinamento"), "") <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(Request("ordinamento"), "^[A-Za-z0-9_\.]+$") Then
                ' The column name is concatenated into the SQL, so it is accepted only when it
                ' consists of letters, digits, underscores and dots. When it is absent or
                ' rejected, rows come highest CHIAVE first. Descending order applies only for the
                ' exact word decrescente.
                strSQL += " ORDER BY " & Request("ordinamento")

                If If(Request("versoordinamento"), "") = "decrescente" Then
                    strSQL += " DESC "
                End If
            Else
                strSQL += " ORDER BY CHIAVE DESC"
            End If


            ' Rows per page come from RIGHEPERPAGINA when that entry is present and not blank,
            ' otherwise 20. CInt throws on a non-numeric setting.
            If ListaFunzioni.ContainsKey("RIGHEPERPAGINA") AndAlso If(ListaFunzioni("RIGHEPERPAGINA"), "").Trim <> "" Then
                NumeroRighePerPagina = CInt(ListaFunzioni("RIGHEPERPAGINA"))
            Else
                NumeroRighePerPagina = 20
            End If

            ' The paging syntax depends on Login.DBType: 0 uses LIMIT offset,count, while 1 and 2
            ' use OFFSET … ROWS FETCH NEXT … ROWS ONLY. Any other value adds no clause, so every
            ' matching row is read. The offset is (ActualPage − 1) × rows, and a page of 0 or
            ' below starts at 0. Example: page 3 at 20 rows gives LIMIT 40,20.
            Select Case Login.DBType
                Case 0
                    If ActualPage > 0 Then
                        strSQL += " LIMIT " & ActualPage * NumeroRighePerPagina - NumeroRighePerPagina & "," & NumeroRighePerPagina
                    Else
                        strSQL += " LIMIT 0," & NumeroRighePerPagina
                    End If
                Case 1, 2
                    If ActualPage > 0 Then
                        strSQL += " OFFSET " & ActualPage * NumeroRighePerPagina - NumeroRighePerPagina & " ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    Else
                        strSQL += " OFFSET 0 ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    End If
            End Select

            ' Counts with the same Where and the same parameters as the page query.
            Dim CMDConta As New OdbcCommand("SELECT COUNT(*) FROM dt_label " & Where, DBData)
            For Each Valore As Object In ParametriWhere
                CMDConta.Parameters.AddWithValue("?", Valore)
            Next
            ' COUNT(*) always returns one row. Its value is converted to a string and parsed,
            ' whatever numeric type the driver returns.
            Dim TotaleRighe As Integer = CInt(Long.Parse(CStr(CMDConta.ExecuteScalar)))
            ' Page count is the ceiling of rows over page size. Example: 41 rows at 20 per page
            ' give 2.05, so 3 pages. 0 rows give 0 pages, and the footer is skipped because it
            ' needs more than 1.
            TotalPage = CInt(Math.Ceiling(TotaleRighe / NumeroRighePerPagina))

            ' The page query receives the same values in the same order.
            Dim CMD As New OdbcDataAdapter(strSQL, DBData)
            For Each Valore As Object In ParametriWhere
                CMD.SelectCommand.Parameters.AddWithValue("?", Valore)
            Next
            Dim DTRigheDati As New DataTable
            CMD.Fill(DTRigheDati)

            'colonne del body
            Dim RigheDati As IEnumerator
            ' Rows are walked with an untyped enumerator, so every RigheDati.Current access is
            ' late-bound and needs Option Strict off. The same enumerator is passed to
            ' TableBody_CascadeMenu for the current row.
            RigheDati = DTRigheDati.Rows.GetEnumerator
            While RigheDati.MoveNext
                Riga = New TableRow
                'Colonna tipo etichetta
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(8)
                ' Descriptions come from Utility.GetCodeValue over the open connection. The label
                ' type is looked up only when TIPOETICHETTA is non-blank.
                If (RigheDati.Current("TIPOETICHETTA") & "").trim <> "" Then
                    Colonna.Text = (Utility.GetCodeValue(DBData, "an_etichette", RigheDati.Current("TIPOETICHETTA"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
                Riga.Cells.Add(Colonna)
                'Colonna prodotto
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(20)
                If (RigheDati.Current("CODICEPRODOTTO") & "").trim <> "" Then
                    Colonna.Text = RigheDati.Current("CODICEPRODOTTO") & " - " &
                        Utility.GetCodeValue(DBData, "an_prod", RigheDati.Current("CODICEPRODOTTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                End If
                Riga.Cells.Add(Colonna)
                'Colonna lotto
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(20)
                ' A zero CHIAVETESTATALOTTO leaves the lot cell empty.
                If RigheDati.Current("CHIAVETESTATALOTTO") <> 0 Then
                    Colonna.Text = Utility.GetCodeValue(DBData, "dt_lotti_head", RigheDati.Current("CHIAVETESTATALOTTO"), "CHIAVE", "DESCRIZIONE", True, Nothing, "", -1)
                End If
                Riga.Cells.Add(Colonna)
                'Colonna um
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(2)
                Colonna.HorizontalAlign = HorizontalAlign.Center
                Colonna.Text = RigheDati.Current("UM") & ""
                Riga.Cells.Add(Colonna)
                'Colonna quantita
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(6)
                Colonna.HorizontalAlign = HorizontalAlign.Right

                ' A zero quantity leaves the cell blank. Otherwise the quantity uses the N format
                ' of the current culture; for instance, 12.5 shows as 12.50 under an English
                ' culture.
                If Decimal.Parse(RigheDati.Current("QUANTITA")) <> 0 Then
                    Colonna.Text = Decimal.Parse(RigheDati.Current("QUANTITA")).ToString("N")
                End If

                ' When the available quantity differs from the label quantity, the cell is
                ' coloured and its tooltip lists both. Example: QUANTITA 10 and
                ' QUANTITADISPONIBILE 4 give the qtaetichetta text with 10.00, then, on the next
                ' line, qtadisponibile with 4.00. TableBody_CascadeMenu makes the same comparison
                ' to hide the delete entry, so highlighted rows offer no delete.
                If Decimal.Parse(RigheDati.Current("QUANTITA")) <> Decimal.Parse(RigheDati.Current("QUANTITADISPONIBILE")) Then
                    Dim value = ""
                    If Language.ContainsKey("qtaetichetta") Then
                        value = Language("qtaetichetta")
                    Else
                        value = "qtaetichetta"
                    End If
                    value += ": " & Decimal.Parse(RigheDati.Current("QUANTITA")).ToString("N")

                    value += Environment.NewLine

                    If Language.ContainsKey("qtadisponibile") Then
                        value += Language("qtadisponibile")
                    Else
                        value += "qtadisponibile"
                    End If
                    value += ": " & Decimal.Parse(RigheDati.Current("QUANTITADISPONIBILE")).ToString("N")

                    Colonna.Attributes.Add("title", value)
                    Colonna.CssClass = "BlueCell"
                End If

                Riga.Cells.Add(Colonna)
                'Colonna Riferimento
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(18)
                ' The reference text depends on TIPORIFERIMENTO. The matching helper fetches the
                ' source record by CHIAVETESTATARIFERIMENTO, and the cell shows the translated
                ' type name, the record's number and, when the stored yyyyMMdd string is a valid
                ' date, " del " plus that date. Types not listed leave the cell empty.
                Select Case RigheDati.Current("TIPORIFERIMENTO")
                    Case FunzioniEtichette.TipoRiferimento.DDTFornitore
                        TestataDDT_Fornitore = FunzioniDDTFornitore.RecuperaTestataDDTFornitore(DBData, RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        Colonna.Text = Language("ddtfornitore") & " " & TestataDDT_Fornitore.NumeroDDT

                        If Utility.IsDate(TestataDDT_Fornitore.DataDDT) Then
                            Colonna.Text += " del " & Date.ParseExact(TestataDDT_Fornitore.DataDDT, "yyyyMMdd", New DateTimeFormatInfo).ToShortDateString
                        End If
                    Case FunzioniEtichette.TipoRiferimento.AllestimentoVendita
                        TestataAllVend = FunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(DBData, RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        Colonna.Text = Language("allestimento") & " " & TestataAllVend.NumeroAllestimento

                        If Utility.IsDate(TestataAllVend.DataAllestimento) Then
                            Colonna.Text += " del " & Date.ParseExact(TestataAllVend.DataAllestimento, "yyyyMMdd", New DateTimeFormatInfo).ToShortDateString
                        End If
                    Case FunzioniEtichette.TipoRiferimento.DDTVendita
                        TestataDDT_Vend = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        Colonna.Text = Language("ddtvendita") & " " & TestataDDT_Vend.NumeroDDT

                        If Utility.IsDate(TestataDDT_Vend.DataDDT) Then
                            Colonna.Text += " del " & Date.ParseExact(TestataDDT_Vend.DataDDT, "yyyyMMdd", New DateTimeFormatInfo).ToShortDateString
                        End If
                    Case FunzioniEtichette.TipoRiferimento.FatturaVendita
                        TestataFV = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        Colonna.Text = Language("fatturavendita") & " " & TestataFV.NumeroFattura

                        If Utility.IsDate(TestataFV.DataFattura) Then
                            Colonna.Text += " del " & Date.ParseExact(TestataFV.DataFattura, "yyyyMMdd", New DateTimeFormatInfo).ToShortDateString
                        End If
                    Case FunzioniEtichette.TipoRiferimento.OrdineProduzione
                        Ordine_Produzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, RigheDati.Current("CHIAVETESTATARIFERIMENTO"), False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        ' For this type and the three below, a record key of 0 or less throws.
                        ' That abandons the whole body, not just this row.
                        If Ordine_Produzione.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineProduzione")
                        Else
                            If Language.ContainsKey("ordineproduzione") Then
                                Colonna.Text = Language("ordineproduzione")
                            Else
                                Colonna.Text = "ordineproduzione"
                            End If
                            Colonna.Text += " " & Ordine_Produzione.NumeroOrdine

                            If Utility.IsDate(Ordine_Produzione.DataOrdine) Then
                                Colonna.Text += " del " & Date.ParseExact(Ordine_Produzione.DataOrdine, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            End If
                        End If
                    ' This type has no source lookup and shows only the movimentomagazzino text.
                    Case FunzioniEtichette.TipoRiferimento.ProduzioneInterna
                        If Language.ContainsKey("movimentomagazzino") Then
                            Colonna.Text = Language("movimentomagazzino")
                        Else
                            Colonna.Text = "movimentomagazzino"
                        End If
                    Case FunzioniEtichette.TipoRiferimento.OrdineTerzista
                        Ordine_ContoLaboro = FunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(DBData, RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        If Ordine_ContoLaboro.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        Else
                            If Language.ContainsKey("ordineterzista") Then
                                Colonna.Text = Language("ordineterzista")
                            Else
                                Colonna.Text = "ordineterzista"
                            End If
                            Colonna.Text += " " & Ordine_ContoLaboro.NumeroOrdine

                            If Utility.IsDate(Ordine_ContoLaboro.DataOrdine) Then
                                Colonna.Text += " del " & Date.ParseExact(Ordine_ContoLaboro.DataOrdine, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            End If
                        End If
                    Case FunzioniEtichette.TipoRiferimento.PackingList
                        TestataPackingList = FunzioniPackingList.RecuperaPackingList(DBData, RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        If TestataPackingList.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaPackingList_" & RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        Else
                            If Language.ContainsKey("packinglist") Then
                                Colonna.Text = Language("packinglist")
                            Else
                                Colonna.Text = "packinglist"
                            End If
                            Colonna.Text += " " & TestataPackingList.Numero

                            If Utility.IsDate(TestataPackingList.Data) Then
                                Colonna.Text += " del " & Date.ParseExact(TestataPackingList.Data, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            End If
                        End If
                    Case FunzioniEtichette.TipoRiferimento.OrdineAcquisto
                        Ordine_Acquisto = FunzioniOrdiniAcquisto.RecuperaTestataOrdineAcquisto(DBData, RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        If Ordine_Acquisto.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & RigheDati.Current("CHIAVETESTATARIFERIMENTO"))
                        Else
                            If Language.ContainsKey("ordineacquisto") Then
                                Colonna.Text = Language("ordineacquisto")
                            Else
                                Colonna.Text = "ordineacquisto"
                            End If
                            Colonna.Text += " " & Ordine_Acquisto.NumeroOrdine

                            If Utility.IsDate(Ordine_Acquisto.DataOrdine) Then
                                Colonna.Text += " del " & Date.ParseExact(Ordine_Acquisto.DataOrdine, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                            End If
                        End If
                End Select
                Riga.Cells.Add(Colonna)
                'Bottone dettaglio riferimento
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(2)
                ' Only four reference types get an info button. Its script, built by
                ' CreaScriptCambioTab, points at default.aspx of the related application with
                ' CHIAVETESTATARIFERIMENTO as the key.
                Select Case RigheDati.Current("TIPORIFERIMENTO")
                    Case FunzioniEtichette.TipoRiferimento.DDTFornitore
                        HtmlIcona = New HtmlGenericControl("DIV")
                        HtmlIcona.Attributes.Add("class", "ButtonInfo")
                        HtmlIcona.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneDDTFornitore&page=6&chiaveddt=" & RigheDati.Current("CHIAVETESTATARIFERIMENTO"), ""))
                        Colonna.Controls.Add(HtmlIcona)
                    Case FunzioniEtichette.TipoRiferimento.OrdineTerzista
                        HtmlIcona = New HtmlGenericControl("DIV")
                        HtmlIcona.Attributes.Add("class", "ButtonInfo")
                        HtmlIcona.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniContoLavoro&page=6&chiaveordine=" & RigheDati.Current("CHIAVETESTATARIFERIMENTO"), ""))
                        Colonna.Controls.Add(HtmlIcona)
                    Case FunzioniEtichette.TipoRiferimento.OrdineAcquisto
                        HtmlIcona = New HtmlGenericControl("DIV")
                        HtmlIcona.Attributes.Add("class", "ButtonInfo")
                        HtmlIcona.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniAcquisto&page=6&chiaveordine=" & RigheDati.Current("CHIAVETESTATARIFERIMENTO"), ""))
                        Colonna.Controls.Add(HtmlIcona)
                    Case FunzioniEtichette.TipoRiferimento.PackingList
                        HtmlIcona = New HtmlGenericControl("DIV")
                        HtmlIcona.Attributes.Add("class", "ButtonInfo")
                        HtmlIcona.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestionePackingList&page=2&chiavepackinglist=" & RigheDati.Current("CHIAVETESTATARIFERIMENTO"), ""))
                        Colonna.Controls.Add(HtmlIcona)
                End Select

                Riga.Cells.Add(Colonna)
                'Colonna elemento
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(20)
                ' ELEMENTO is compared with "" directly, so the code and its RAGIONE from an_enti
                ' appear only when the value is non-empty.
                If RigheDati.Current("ELEMENTO") <> "" Then
                    Colonna.Text = RigheDati.Current("ELEMENTO") & " - " & Utility.GetCodeValue(DBData, "an_enti", RigheDati.Current("ELEMENTO"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                End If
                Riga.Cells.Add(Colonna)
                'Colonna stampato
                Colonna = New TableCell
                Colonna.Width = Unit.Percentage(2)
                ' The tick appears only when STAMPATO equals "true"; any other value gives a
                ' non-breaking space.
                If RigheDati.Current("STAMPATO") = "true" Then
                    Dim Img = New HtmlControls.HtmlInputButton()
                    Img.Attributes.Add("class", "ButtonTick")
                    Colonna.Controls.Add(Img)
                Else
                    Colonna.Text = "&nbsp;"
                End If
                Riga.Cells.Add(Colonna)
                'Bottone menù
                TableBody_CascadeMenu(Riga, RigheDati)
                'Aggiungi riga
                Tabella.Rows.Add(Riga)
            End While

            TableBody = Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            TableBody = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Appends the last cell to Row: a button that opens a cascade menu for the label at
    ''' RigheDati.Current. The print entry is always present; the delete entry appears only when
    ''' QUANTITA equals QUANTITADISPONIBILE. Both entries post to page 2 with the label's CHIAVE and
    ''' the full current state, targeting the container2 id from the query. On error the failure is
    ''' logged and the row gets no menu cell.
    ''' </summary>
    Private Sub TableBody_CascadeMenu(ByRef Row As TableRow, ByVal RigheDati As IEnumerator)
        Try
            Dim Colonna = New TableCell
            Colonna.Width = Unit.Percentage(2)
            Colonna.HorizontalAlign = HorizontalAlign.Center

            Dim ButtonInfo = New HtmlControls.HtmlInputButton
            ' The button and menu ids both end in the label's CHIAVE, so each row's pair stays
            ' distinct within the control.
            ButtonInfo.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
            ButtonInfo.Attributes.Add("class", "ButtonDownload")


            Dim Titolo As String = ""
            If Language.ContainsKey("azioni") Then
                Titolo = Language("azioni")
            Else
                Titolo = "azioni"
            End If
            ' ScriptBtnElimina first holds the print call; the variable is reused below for the
            ' delete call.
            Dim MenuButtonMenu As New CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, Titolo, 0)


            Dim ScriptBtnElimina As String = "AjaxExecute('"
            ScriptBtnElimina &= "app=" & ValoreScript("app")
            ScriptBtnElimina &= "&page=2"
            ScriptBtnElimina &= "&azione=stampaetichetta"
            ScriptBtnElimina &= "&chiave=" & RigheDati.Current("CHIAVE")

            GeneraUrl(ScriptBtnElimina, True, True, True, True)

            ScriptBtnElimina &= "','" + ValoreScript("container2") + "','POST');"

            If Language.ContainsKey("stampaetichetta") Then
                Titolo = Language("stampaetichetta")
            Else
                Titolo = "stampaetichetta"
            End If

            MenuButtonMenu.AddButton(ScriptBtnElimina, "ButtonFilePdf", Titolo, CascadeMenu.Direzione.Destra)


            ' Delete is offered only when the two quantities match. Example: 10 and 10 show it; 10
            ' and 4 don't.
            If Decimal.Parse(RigheDati.Current("QUANTITA")) = Decimal.Parse(RigheDati.Current("QUANTITADISPONIBILE")) Then
                'elimina
                ScriptBtnElimina = "app=" & ValoreScript("app")
                ScriptBtnElimina &= "&page=2"
                ScriptBtnElimina &= "&azione=eliminaetichetta"
                ScriptBtnElimina &= "&chiave=" & RigheDati.Current("CHIAVE")

                GeneraUrl(ScriptBtnElimina, True, True, True, True)

                If Language.ContainsKey("eliminaetichetta") Then
                    Titolo = Language("eliminaetichetta")
                Else
                    Titolo = "eliminaetichetta"
                End If

                ' The AjaxExecute wrapper is added here, at the AddButton call, while the print
                ' script was wrapped as it was built.
                MenuButtonMenu.AddButton("AjaxExecute('" & ScriptBtnElimina & "','" + ValoreScript("container2") + "','POST');", "ButtonDelete", Titolo, CascadeMenu.Direzione.Destra)
            End If

            ' The menu is added to the control itself, not to the row cell, and is then linked to
            ' the row's button for a left click.
            Me.Controls.Add(MenuButtonMenu)

            MenuButtonMenu.LinkToControl(ButtonInfo, CascadeMenu.MouseButtons.LeftButton, CascadeMenu.Direzione.Destra, False)

            Colonna.Controls.Add(ButtonInfo)
            Row.Cells.Add(Colonna)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region " Footer"

    ''' <summary>
    ''' Pager row, shown only when StampaCorpo finds more than one page. It holds back and forward
    ''' arrows, a page box pre-filled with ActualPage, an "of TotalPage" label and a go button. Each
    ''' button posts the full state with its own azione and targets the container1 id from the
    ''' query.
    ''' </summary>
    Private Function TableFooter() As System.Web.UI.WebControls.Table

        Try
            Dim Tabella As New Table
            Tabella.CssClass = "FooterTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Dim Riga As TableRow
            Riga = New TableRow
            Riga.CssClass = "Pager"
            Dim Colonna As TableCell
            Colonna = New TableCell
            Colonna.HorizontalAlign = HorizontalAlign.Center

            Dim Immagine = New System.Web.UI.HtmlControls.HtmlInputButton
            Immagine.ID = "PageBackward"
            Immagine.Attributes.Add("Class", "LeftArrow")
            If Language.ContainsKey("backward") Then
                Immagine.Attributes.Add("Title", Language("backward"))
            Else
                Immagine.Attributes.Add("Title", "backward")
            End If

            'url di postback
            Dim UrlAjax = "app=" & ValoreScript("app")
            ' These links are built after TableBody, so their totalpage is the fresh count that
            ' PageForward and PageGo clamp against on the next request.
            UrlAjax += "&page=" & ValoreScript("page")
            UrlAjax += "&azione=pagebackward"
            GeneraUrl(UrlAjax, True, True, True, True)

            Immagine.Attributes.Add("onclick", "AjaxExecute('" + UrlAjax + "','" + ValoreScript("container1") + "','POST');")

            Colonna.Controls.Add(Immagine)

            Dim LabelPaginazione = New Label
            LabelPaginazione.CssClass = "Label"
            If Language.ContainsKey("page") Then
                LabelPaginazione.Text = Language("page")
            Else
                LabelPaginazione.Text = "page"
            End If
            Colonna.Controls.Add(LabelPaginazione)

            ' The box's client id is Me.ClientID & "_InputPage", and the go button reads it by
            ' that name.
            Dim InputPaginazione As New TextBox
            InputPaginazione.CssClass = "InputPage"
            InputPaginazione.ID = "InputPage"
            InputPaginazione.MaxLength = 5
            InputPaginazione.Attributes.Add("Size", "5")
            InputPaginazione.Text = ActualPage.ToString
            Colonna.Controls.Add(InputPaginazione)

            LabelPaginazione = New Label
            LabelPaginazione.CssClass = "Label"
            If Language.ContainsKey("of") Then
                LabelPaginazione.Text = Language("of")
            Else
                LabelPaginazione.Text = "of"
            End If
            LabelPaginazione.Text &= " " & TotalPage.ToString
            Colonna.Controls.Add(LabelPaginazione)

            Immagine = New System.Web.UI.HtmlControls.HtmlInputButton
            Immagine.Attributes.Add("Class", "ButtonGo")
            UrlAjax = "app=" & ValoreScript("app")
            UrlAjax += "&page=" & ValoreScript("page")
            UrlAjax += "&azione=pagego"
            GeneraUrl(UrlAjax, True, True, True, True)
            ' The typed page is URL-encoded in the browser at click time and spliced into the
            ' JavaScript string. PageGo then validates it as numeric on the server.
            UrlAjax += "&inputpage='+ encodeURIComponent(" & Me.ClientID & "_InputPage.value) + '"
            Immagine.Attributes.Add("onclick", "AjaxExecute('" + UrlAjax + "','" + ValoreScript("container1") + "','POST');")
            If Language.ContainsKey("go") Then
                Immagine.Value = Language("go")
            Else
                Immagine.Value = "go"
            End If
            Colonna.Controls.Add(Immagine)


            Immagine = New System.Web.UI.HtmlControls.HtmlInputButton
            Immagine.ID = "PageForward"
            Immagine.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                Immagine.Attributes.Add("Title", Language("forward"))
            Else
                Immagine.Attributes.Add("Title", "forward")
            End If
            UrlAjax = "app=" & ValoreScript("app")
            UrlAjax += "&page=" & ValoreScript("page")
            UrlAjax += "&azione=pageforward"
            GeneraUrl(UrlAjax, True, True, True, True)
            Immagine.Attributes.Add("onclick", "AjaxExecute('" + UrlAjax + "','" + ValoreScript("container1") + "')")
            Colonna.Controls.Add(Immagine)

            Riga.Cells.Add(Colonna)
            Tabella.Rows.Add(Riga)

            TableFooter = Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            TableFooter = Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Moves back one page, never below 1. Example: 1 stays 1, and 3 becomes 2.
    ''' </summary>
    Private Sub PageBackward()
        If ActualPage > 1 Then
            ActualPage -= 1
        Else
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Moves forward one page while ActualPage lies in 1..TotalPage−1; otherwise ActualPage becomes
    ''' TotalPage. Example with TotalPage 3: 2 becomes 3, 3 stays 3, and 0 jumps to 3. TotalPage
    ''' here is the request's value, before TableBody recounts.
    ''' </summary>
    Private Sub PageForward()
        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage += 1
        Else
            ActualPage = TotalPage
        End If
    End Sub

    ''' <summary>
    ''' Jumps to the typed page, clamped into 1..TotalPage. An empty result after validation becomes
    ''' 0 and then 1; with TotalPage 3, an input of 7 becomes 3. Because of Long.Parse followed by
    ''' CInt, a number beyond Integer range throws OverflowException, which ends in Page_Load's
    ''' Catch.
    ''' </summary>
    Private Sub PageGo()
        If Utility.ValidateString(Request("inputpage"), MatchType.Numeric).Trim = "" Then
            ActualPage = 0
        Else
            ActualPage = CInt(Long.Parse(Utility.ValidateString(Request("inputpage"), MatchType.Numeric)))
        End If

        ' The upper bound is tested first, so when TotalPage is 0 the lower bound still sets the
        ' page to 1.
        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub

End Class
