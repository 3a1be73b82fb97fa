' Renders a filterable, sortable list of the rows of table dt_ordprz_ril whose STATO is empty,
' restricted to one work centre, with hours, optional costs, totals and per-row modify and delete
' actions. The first request (no recognised "azione") only emits three empty divs and a script
' that posts back with azione=caricatabella; that second request builds the toolbar, heading, tabs
' and a scroll table with header, body and footer. Page_Load always runs InizializzaValori first,
' because every render method reads the shared flags, dictionary, decimals and sort fields it
' fills. Client actions are JavaScript calls to AjaxExecute whose URLs GeneraUrl extends with the
' containers, tab, filters, sort and dates.
Imports System.Web
Imports System.Web.UI.WebControls


Public Class GestioneMontaggio
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Read from the "PWLOGIN" session entry on every load; its database string, language, user and
    ''' icon feed the rest of the control.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Label dictionary for the user's language. Every lookup in this control falls back to showing
    ''' the key itself when the dictionary lacks it.
    ''' </summary>
    Dim Language As Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Function settings for the requested app. GESTISCIMONTAGGIO and VISUALIZZACOSTI take effect
    ''' only when this list and ListaParametri both hold the key and both values convert to True.
    ''' </summary>
    Dim ListaFunzioni As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Parameter settings for the requested app. Besides the shared flags, it supplies
    ''' NUMERODECIMALI and the work centre (CENTRODILAVOROMONTAGGIO) that the data query requires.
    ''' </summary>
    Dim ListaParametri As Generic.Dictionary(Of String, String)

    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Dim FormatoDecimali As System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' Decimal places for the "N" format of hours and costs. It is 2 unless a non-blank
    ''' NUMERODECIMALI setting overrides it.
    ''' </summary>
    Dim NumeroDecimali As Integer
    Dim FunzioniCommessa As PWKernel.FunzioniCommessa

    ''' <summary>
    ''' Sort column key: one of commessa, dipendente, datainizio or datafine. VersoOrdinamento holds
    ''' "crescente", "decrescente" or empty, and empty is treated as ascending both by the header
    ''' arrows and by the query.
    ''' </summary>
    Dim Ordinamento As String
    Dim VersoOrdinamento As String

    ''' <summary>
    ''' A fixed ID keeps ClientID the same on each request, so the "ClientID_..." element ids
    ''' written into the scripts refer to the controls rendered by the next request.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.ID = "GestioneMontaggio"
    End Sub

    ''' <summary>
    ''' Dispatches on the trimmed, lower-cased "azione" value. "caricatabella" renders the full
    ''' list, "tornaadesktop" emits a redirect, and anything else, including a missing value, emits
    ''' the three containers. Any exception from the dictionary load or the chosen branch is logged,
    ''' and the response is left with whatever controls were added before the failure.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Login = CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")
            InizializzaValori()
            Select Case (Request("azione") & "").Trim.ToLower
                Case "caricatabella" : StampaTabella()
                Case "tornaadesktop" : TornaADesktop()
                Case Else : GeneraContainer()
            End Select

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the shared fields before any rendering. A failure part way, such as Integer.Parse on a
    ''' non-numeric NUMERODECIMALI, is logged, and every assignment after the failing line is
    ''' skipped, including FunzioniCommessa and the sort defaults.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)

            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FormatoDecimali = New System.Globalization.NumberFormatInfo
            FormatoDecimali.CurrencyDecimalSeparator = ","

            NumeroDecimali = 2
            ' The function setting is checked after the parameter setting, so it wins when both
            ' are set. For example, a parameter of "3" and a function value of "1" leave 1.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri("NUMERODECIMALI") & "").Trim <> "" Then NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))

            FunzioniCommessa = New PWKernel.FunzioniCommessa(Login)

            Ordinamento = Request("ordinamento") & ""
            VersoOrdinamento = Request("versoordinamento") & ""
            ' Without a sort column, the list opens on start date, newest first. If a column
            ' arrives without a direction, the direction is left empty and behaves as ascending.
            If Ordinamento = "" Then
                Ordinamento = "datainizio"
                VersoOrdinamento = "decrescente"
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds three empty divs. Container1 receives the table, Container2 the edit forms (page=13),
    ''' and Container3 is handed to the popups and date pickers. The script then loads the table
    ''' into Container1.
    ''' </summary>
    Private Sub GeneraContainer()
        ' Dates for the first load are today's date in yyyyMMdd form for both bounds. The URL
        ' skips GeneraUrl, so the first table load carries no sort values and falls back to the
        ' defaults in InizializzaValori.
        Try

            Dim Container As System.Web.UI.HtmlControls.HtmlGenericControl

            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container1"
            Me.Controls.Add(Container)

            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container2"
            Me.Controls.Add(Container)

            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container3"
            Me.Controls.Add(Container)

            Dim Url As String
            ' CodificaValoreUrl percent-escapes and then JavaScript-escapes the value, because the
            ' URL is placed inside a single-quoted JavaScript string. For example, an app value "a
            ' b" becomes "a%20b".
            Url = "app=" & CodificaValoreUrl(Request("app"))
            Url = Url & "&page=" & CodificaValoreUrl(Request("page"))
            Url = Url & "&azione=caricatabella"
            ' The container ids are sent as ClientID plus suffix. Later requests read them back
            ' from Request("container1/2/3") instead of recomputing them.
            Url = Url & "&container1=" & Me.ClientID & "_Container1"
            Url = Url & "&container2=" & Me.ClientID & "_Container2"
            Url = Url & "&container3=" & Me.ClientID & "_Container3"

            Url = Url & "&cercadatada=" & System.DateTime.Now.ToString("yyyyMMdd")
            Url = Url & "&cercadataa=" & System.DateTime.Now.ToString("yyyyMMdd")

            ' A tab passed on the first request is kept. Otherwise "situazione" is used, and that
            ' value decides which tab StampaTabella_Tabs marks as selected.
            If (Request("tab") & "").Trim <> "" Then
                Url = Url & "&tab=" & CodificaValoreUrl(Request("tab"))
            Else
                Url = Url & "&tab=situazione"
            End If

            Dim Script As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The script targets Container1, so the response to azione=caricatabella replaces that
            ' div's content with the rendered list.
            Script.InnerHtml = "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container1','POST');"
            Me.Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The connection is opened once and shared by the body query and the per-row lookups. The
    ''' Finally block closes it when an exception skips the normal Close, and Close is not repeated
    ''' when the state is already Closed.
    ''' </summary>
    Private Sub StampaTabella()
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Intestazione
            StampaTabella_ToolBar()
            StampaTabella_Intestazione()
            StampaTabella_Tabs()

            Dim Tabella_ContainerScroolMontaggio As ControlliGrafici.ScrollTable
            Tabella_ContainerScroolMontaggio = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScroolMontaggio", 95, False, 0, True, True)
            Me.Controls.Add(Tabella_ContainerScroolMontaggio)

            Dim TotaleOre As Double
            Dim TotaleCosti As Double = 0

            TotaleOre = 0
            TotaleCosti = 0

            Tabella_ContainerScroolMontaggio.Header = StampaTabella_HerderRow()
            ' The body must be built before the footer, because StampaTabella_Dati adds each row's
            ' positive hours and costs into these ByRef totals. With an empty result or an error
            ' message, both totals stay 0.
            Tabella_ContainerScroolMontaggio.Body = StampaTabella_Dati(DBData, TotaleOre, TotaleCosti)
            Tabella_ContainerScroolMontaggio.Footer = StampaTabella_Dati_FooterRow(TotaleOre, TotaleCosti)

            Dim ButtonsList As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ButtonsList = New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the search button that StampaTabella_HerderRow_Filtri creates
            ' with ID "ButtonCerca", prefixed here with this control's ClientID.
            ButtonsList.EnterKey = Me.ClientID & "_ButtonCerca"

            Dim KeyboardManager As ControlliGrafici.KeyboardManager
            KeyboardManager = New ControlliGrafici.KeyboardManager(Login, ButtonsList, "gestionemontaggio")
            Me.Controls.Add(KeyboardManager)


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
    ''' The two insert buttons appear only when GESTISCIMONTAGGIO is enabled in both lists. The
    ''' return-to-desktop button is always present. If CBool fails on a non-boolean setting, the
    ''' exception is logged and the toolbar is never added, because the Add call sits at the end of
    ''' the Try.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()
        Try
            Dim ToolBar As ControlliGrafici.ToolBar
            ToolBar = New ControlliGrafici.ToolBar(Login, "toolgestionemontaggio", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            ToolBar.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard

            Dim LabelPulsante As String = ""

            Dim Url As String = ""

            If ListaParametri.ContainsKey("GESTISCIMONTAGGIO") AndAlso CBool(ListaParametri("GESTISCIMONTAGGIO")) AndAlso _
                ListaFunzioni.ContainsKey("GESTISCIMONTAGGIO") AndAlso CBool(ListaFunzioni("GESTISCIMONTAGGIO")) Then
                Url = "app=" & CodificaValoreUrl(Request("app"))
                Url = Url & "&page=13"
                Url = Url & "&azione=inseriscilavorazione"
                ' The "'+...+'" fragments close the single-quoted URL literal, append the value
                ' read in the browser from the popup's hidden input, and reopen the literal. Every
                ' URL built this way must therefore be wrapped in AjaxExecute('...').
                Url = Url & "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Url = Url & "&dipendente='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaDipendente_Hidden').value)+'"
                Url = Url & "&stazione='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaStazione_Hidden').value)+'"

                ' Also passes the current filters, tab, dates and sort, so that the edit page
                ' served by page=13 in Container2 has the state needed to reload the list
                ' afterwards.
                GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

                If Language.ContainsKey("inseriscimontaggiodettagliato") Then
                    LabelPulsante = Language("inseriscimontaggiodettagliato")
                Else
                    LabelPulsante = "inseriscimontaggiodettagliato"
                End If
                ' Insert requests load into container2, the div reserved for edit forms. The
                ' detailed insert is bound to F5 and the block insert to F6.
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container2")) & "','POST')", "ButtonAdd", LabelPulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)

                Url = "app=" & CodificaValoreUrl(Request("app"))
                Url = Url & "&page=13"
                Url = Url & "&azione=inseriscibloccolavorazione"
                Url = Url & "&commessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Url = Url & "&dipendente='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaDipendente_Hidden').value)+'"
                Url = Url & "&stazione='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaStazione_Hidden').value)+'"
                GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

                If Language.ContainsKey("inseriscimontaggioblocco") Then
                    LabelPulsante = Language("inseriscimontaggioblocco")
                Else
                    LabelPulsante = "inseriscimontaggioblocco"
                End If

                ToolBar.AddButton("AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container2")) & "','POST')", "ButtonAdd", LabelPulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key, Nothing)
            End If


            If Language.ContainsKey("tornaadesktop") Then
                LabelPulsante = Language("tornaadesktop")
            Else
                LabelPulsante = "tornaadesktop"
            End If
            Url = "app=" & CodificaValoreUrl(Request("app"))
            Url = Url & "&page=" & CodificaValoreUrl(Request("page"))
            Url = Url & "&azione=tornaadesktop"

            ' This request goes to container1, and the response of the "tornaadesktop" branch
            ' replaces the list with the redirect script from TornaADesktop.
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');", "ButtonDesktop", LabelPulsante, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F12Key, Nothing)

            Me.Controls.Add(ToolBar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the heading band: a fixed 60-pixel cell showing the icon class taken from the login,
    ''' next to the translated title.
    ''' </summary>
    Private Sub StampaTabella_Intestazione()
        Try

            Dim Tabella_Header As New Table
            With Tabella_Header
                .CssClass = "WhiteTable"
                .Width = Unit.Percentage(100)
                .CellPadding = 1
                .CellSpacing = 0
            End With

            Dim Riga_Header As New TableRow

            Dim Cella_Header As New TableCell
            With Cella_Header
                .Width = Unit.Pixel(60)
            End With

            Dim IconDiv As System.Web.UI.HtmlControls.HtmlGenericControl
            IconDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella_Header.Controls.Add(IconDiv)

            Riga_Header.Cells.Add(Cella_Header)

            Cella_Header = New TableCell
            With Cella_Header
                .CssClass = "BlueCell"
                If Language.ContainsKey("intestazionegestionemontaggio") Then
                    .Text = Language("intestazionegestionemontaggio")
                Else
                    .Text = "intestazionegestionemontaggio"
                End If
            End With
            Riga_Header.Cells.Add(Cella_Header)

            Tabella_Header.Rows.Add(Riga_Header)

            Me.Controls.Add(Tabella_Header)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds two tabs from one base URL. GeneraUrl is called with Tab=False so that each tab can
    ''' append its own "tab" value, and with UsaData=False so that each tab can choose its own
    ''' dates. The base URL still carries the current filter fields and the sort.
    ''' </summary>
    Private Sub StampaTabella_Tabs()
        Try
            Dim Tabs As ControlliGrafici.Tabs
            Tabs = New ControlliGrafici.Tabs(Login)

            Dim Label As String = ""
            Dim Selected As Boolean = False
            Dim Tab As String = ""

            Dim Url As String = "app=" & CodificaValoreUrl(Request("app"))
            Url = Url & "&page=" & CodificaValoreUrl(Request("page"))
            Url = Url & "&azione=caricatabella"
            GeneraUrl(Url, False, True, False, Ordinamento, VersoOrdinamento)

            If Language.ContainsKey("tabsituazione") Then
                Label = Language("tabsituazione")
            Else
                Label = "tabsituazione"
            End If

            ' The comparison is exact and case-sensitive, with no trimming. A tab value such as
            ' "Situazione" leaves both tabs unselected.
            If (Request("tab") & "") = "situazione" Then
                Selected = True
            Else
                Selected = False
            End If

            ' The situazione tab keeps the dates chosen in the two date selectors. Each part is
            ' left-padded to 4, 2 and 2 digits, so year 2024, month 3, day 7 is sent as yyyyMMdd
            ' "20240307".
            Dim Url1 As String = Url
            Url1 = Url1 & "&cercadatada='+ PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Anno" & "').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Mese" & "').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Giorno" & "').value, 2) +'"
            Url1 = Url1 & "&cercadataa='+ PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Anno" & "').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Mese" & "').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Giorno" & "').value, 2) +'"

            Tabs.Add("AjaxExecute('" & Url1 & "&tab=situazione','" & CodificaTestoScript(Request("container1")) & "','POST');", Label, Selected, "", "", False)

            If Language.ContainsKey("tabanomalie") Then
                Label = Language("tabanomalie")
            Else
                Label = "tabanomalie"
            End If

            If (Request("tab") & "") = "anomalie" Then
                Selected = True
            Else
                Selected = False
            End If

            ' The anomalie tab resets both dates to today. StampaTabella_Dati still applies them
            ' when they are valid dates.
            Dim Url2 As String = Url
            Url2 = Url2 & "&cercadatada=" & System.DateTime.Now.ToString("yyyyMMdd")
            Url2 = Url2 & "&cercadataa=" & System.DateTime.Now.ToString("yyyyMMdd")

            Tabs.Add("AjaxExecute('" & Url2 & "&tab=anomalie','" & CodificaTestoScript(Request("container1")) & "','POST');", Label, Selected, "", "", False)

            Me.Controls.Add(Tabs)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the column header row, whose cell widths always total 100%: 14+32+16+10+10+8+8+2 when
    ''' costs are shown, and 14+40+16+10+10+8+2 when they are not. The stazione column takes the 8%
    ''' freed by the missing cost column. The filter row is appended as a second row of the same
    ''' table.
    ''' </summary>
    Private Function StampaTabella_HerderRow() As Table
        Try
            Dim Tabella_HeaderRow As New Table
            With Tabella_HeaderRow
                .CssClass = "HeaderTable"
                .Width = Unit.Percentage(100)
                .CellSpacing = 0
                .CellPadding = 0
            End With

            Dim Riga_HeaderRow As New TableRow
            Riga_HeaderRow.CssClass = "HeaderRow"

            Dim Url As String = "app=" & CodificaValoreUrl(Request("app"))
            Url = Url & "&page=" & CodificaValoreUrl(Request("page"))
            ' The current "azione" is reused, which on this path is "caricatabella", so a sort
            ' click reloads the list in container1.
            Url = Url & "&azione=" & CodificaValoreUrl(Request("azione"))
            ' Each column's sort button starts from the same URL (GeneraUrl appends to it)
            Dim UrlOrdina As String = Url

            Dim Cella_HeaderRow As TableHeaderCell
            Dim Etichetta As Label
            Dim Button As System.Web.UI.HtmlControls.HtmlInputButton

            Cella_HeaderRow = New TableHeaderCell
            Cella_HeaderRow.Width = Unit.Percentage(14)
            Etichetta = New Label
            Etichetta.CssClass = "LabelBlueBold"

            If Language.ContainsKey("commessa") Then
                Etichetta.Text = Language("commessa")
            Else
                Etichetta.Text = "commessa"
            End If
            Cella_HeaderRow.Controls.Add(Etichetta)

            Button = New System.Web.UI.HtmlControls.HtmlInputButton
            ' Each sortable column uses the same three-state rule. The active ascending column, or
            ' the active column with an empty direction, shows an up arrow and requests
            ' descending; the active descending column shows a down arrow and requests ascending;
            ' every other column shows an inactive up arrow and requests ascending.
            If Ordinamento = "commessa" Then
                If VersoOrdinamento.ToLower = "crescente" OrElse VersoOrdinamento.ToLower = "" Then
                    Button.Attributes.Add("class", "ButtonActiveUpArrow")

                    GeneraUrl(Url, True, True, True, "commessa", "decrescente")
                    Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
                Else
                    Button.Attributes.Add("class", "ButtonActiveDownArrow")

                    GeneraUrl(Url, True, True, True, "commessa", "crescente")
                    Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
                End If
            Else
                Button.Attributes.Add("class", "ButtonNotActiveUpArrow")

                GeneraUrl(Url, True, True, True, "commessa", "crescente")
                Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
            End If
            Cella_HeaderRow.Controls.Add(Button)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableHeaderCell
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                Cella_HeaderRow.Width = Unit.Percentage(32)
            Else
                Cella_HeaderRow.Width = Unit.Percentage(40)
            End If

            Etichetta = New Label
            Etichetta.CssClass = "LabelBlueBold"
            If Language.ContainsKey("stazione") Then
                Etichetta.Text = Language("stazione")
            Else
                Etichetta.Text = "stazione"
            End If
            Cella_HeaderRow.Controls.Add(Etichetta)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableHeaderCell
            Cella_HeaderRow.Width = Unit.Percentage(16)

            Etichetta = New Label
            Etichetta.CssClass = "LabelBlueBold"
            If Language.ContainsKey("dipendente") Then
                Etichetta.Text = Language("dipendente")
            Else
                Etichetta.Text = "dipendente"
            End If
            Cella_HeaderRow.Controls.Add(Etichetta)

            ' The URL must be reset to the shared prefix before each column, because GeneraUrl
            ' appends to it by reference. Without the reset, the previous column's parameters
            ' would be repeated.
            Url = UrlOrdina
            Button = New System.Web.UI.HtmlControls.HtmlInputButton
            If Ordinamento = "dipendente" Then
                If VersoOrdinamento.ToLower = "crescente" OrElse VersoOrdinamento.ToLower = "" Then
                    Button.Attributes.Add("class", "ButtonActiveUpArrow")

                    GeneraUrl(Url, True, True, True, "dipendente", "decrescente")
                    Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
                Else
                    Button.Attributes.Add("class", "ButtonActiveDownArrow")

                    GeneraUrl(Url, True, True, True, "dipendente", "crescente")
                    Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
                End If
            Else
                Button.Attributes.Add("class", "ButtonNotActiveUpArrow")

                GeneraUrl(Url, True, True, True, "dipendente", "crescente")
                Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
            End If
            Cella_HeaderRow.Controls.Add(Button)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableHeaderCell
            Cella_HeaderRow.Width = Unit.Percentage(10)
            Etichetta = New Label
            Etichetta.CssClass = "LabelBlueBold"
            If Language.ContainsKey("datainizio") Then
                Etichetta.Text = Language("datainizio")
            Else
                Etichetta.Text = "datainizio"
            End If
            Cella_HeaderRow.Controls.Add(Etichetta)

            Url = UrlOrdina
            Button = New System.Web.UI.HtmlControls.HtmlInputButton
            If Ordinamento = "datainizio" Then
                If VersoOrdinamento.ToLower = "crescente" OrElse VersoOrdinamento.ToLower = "" Then
                    Button.Attributes.Add("class", "ButtonActiveUpArrow")

                    GeneraUrl(Url, True, True, True, "datainizio", "decrescente")
                    Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
                Else
                    Button.Attributes.Add("class", "ButtonActiveDownArrow")

                    GeneraUrl(Url, True, True, True, "datainizio", "crescente")
                    Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
                End If
            Else
                Button.Attributes.Add("class", "ButtonNotActiveUpArrow")

                GeneraUrl(Url, True, True, True, "datainizio", "crescente")
                Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
            End If
            Cella_HeaderRow.Controls.Add(Button)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableHeaderCell
            Cella_HeaderRow.Width = Unit.Percentage(10)
            Etichetta = New Label
            Etichetta.CssClass = "LabelBlueBold"
            If Language.ContainsKey("datafine") Then
                Etichetta.Text = Language("datafine")
            Else
                Etichetta.Text = "datafine"
            End If
            Cella_HeaderRow.Controls.Add(Etichetta)

            Url = UrlOrdina
            Button = New System.Web.UI.HtmlControls.HtmlInputButton
            If Ordinamento = "datafine" Then
                If VersoOrdinamento.ToLower = "crescente" OrElse VersoOrdinamento.ToLower = "" Then
                    Button.Attributes.Add("class", "ButtonActiveUpArrow")

                    GeneraUrl(Url, True, True, True, "datafine", "decrescente")
                    Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
                Else
                    Button.Attributes.Add("class", "ButtonActiveDownArrow")

                    GeneraUrl(Url, True, True, True, "datafine", "crescente")
                    Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
                End If
            Else
                Button.Attributes.Add("class", "ButtonNotActiveUpArrow")

                GeneraUrl(Url, True, True, True, "datafine", "crescente")
                Button.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
            End If
            Cella_HeaderRow.Controls.Add(Button)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            ' Hours and cost columns have plain text headers and no sort button, because the query
            ' offers no order for them.
            Cella_HeaderRow = New TableHeaderCell
            Cella_HeaderRow.Width = Unit.Percentage(8)
            If Language.ContainsKey("totaleore") Then
                Cella_HeaderRow.Text = Language("totaleore")
            Else
                Cella_HeaderRow.Text = "totaleore"
            End If
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                Cella_HeaderRow = New TableHeaderCell
                Cella_HeaderRow.Width = Unit.Percentage(8)
                If Language.ContainsKey("costototale") Then
                    Cella_HeaderRow.Text = Language("costototale")
                Else
                    Cella_HeaderRow.Text = "costototale"
                End If
                Riga_HeaderRow.Cells.Add(Cella_HeaderRow)
            End If

            ' The 2% column sits above the per-row action menu button.
            Cella_HeaderRow = New TableHeaderCell
            Cella_HeaderRow.Width = Unit.Percentage(2)
            Cella_HeaderRow.Text = "&nbsp;"
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Tabella_HeaderRow.Rows.Add(Riga_HeaderRow)

            StampaTabella_HerderRow_Filtri(Tabella_HeaderRow)

            Return Tabella_HeaderRow

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the filter row to the table passed in, with cells matching the header columns:
    ''' commessa, stazione, dipendente, one cell spanning both date columns, an empty cell under
    ''' hours, an optional empty cell under costs, and the search button under the menu column.
    ''' Current request values refill the filters, so a reload shows what was searched.
    ''' </summary>
    Private Sub StampaTabella_HerderRow_Filtri(ByRef Table As Table)
        Try

            Dim Riga_HeaderRow As New TableRow
            Riga_HeaderRow.CssClass = "TrSearch"

            Dim Url As String = "app=" & CodificaValoreUrl(Request("app"))
            Url = Url & "&page=" & CodificaValoreUrl(Request("page"))
            Url = Url & "&azione=" & CodificaValoreUrl(Request("azione"))

            ' The search URL keeps the current tab and sort, and it reads the filters and dates
            ' from the browser at click time.
            GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

            Dim Cella_HeaderRow As New TableCell
            Cella_HeaderRow.Width = Unit.Percentage(14)
            Dim PopUpRicerca As PopUpRicerca.PopupRicerca
            PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaCodiceCommessa", "dt_commes", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            ' Unless VEDITUTTECOMMESSE is set to a Boolean.Parse-able true value, the job popup
            ' lists only rows whose AVANZAMENTO differs from 'C'. Boolean.Parse accepts only
            ' "True" or "False", ignoring case, so any other value throws, the exception is
            ' logged, and the filter row is not added.
            If Not (ListaFunzioni.ContainsKey("VEDITUTTECOMMESSE") AndAlso Boolean.Parse(ListaFunzioni("VEDITUTTECOMMESSE"))) Then PopUpRicerca.Filter = "AVANZAMENTO<>'C'"
            PopUpRicerca.Width = Unit.Percentage(90)
            If (Request("cercacodicecommessa") & "").Trim <> "" Then PopUpRicerca.Value = Request("cercacodicecommessa")
            Cella_HeaderRow.Controls.Add(PopUpRicerca)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableCell
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                Cella_HeaderRow.Width = Unit.Percentage(32)
            Else
                Cella_HeaderRow.Width = Unit.Percentage(40)
            End If

            ' The station popup depends on the job filter. It lists top-level rows (empty
            ' CHIAVEPADRE, STAZIONE = 1) of the chosen job and returns CHIAVE, the numeric key
            ' that the data query compares with CHIAVECOMPONENTE.
            PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaStazione", "dt_commes_detail", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            PopUpRicerca.Width = Unit.Percentage(90)

            If (Request("cercacodicecommessa") & "").Trim <> "" Then
                ' The job code passes through ValidateString with MatchType.AlphaNumeric before it
                ' is placed inside the quoted filter text.
                PopUpRicerca.Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='" & Utility.ValidateString(Request("cercacodicecommessa") & "", TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "' AND STAZIONE = 1"
            Else
                PopUpRicerca.Filter = " CHIAVEPADRE='' AND CODICECOMMESSA='' AND STAZIONE = 1"
            End If
            PopUpRicerca.CodeField = "CHIAVE"
            PopUpRicerca.DescriptionField = "CODICEPRODOTTO"
            PopUpRicerca.WidthWindow = 650

            ' Without a job, the popup is disabled and its filter on an empty job code is kept. A
            ' station value sent without a job is not restored here, although StampaTabella_Dati
            ' still applies it.
            If (Request("cercacodicecommessa") & "").Trim <> "" Then
                If (Request("cercastazione") & "").Trim <> "" Then PopUpRicerca.Value = Request("cercastazione")
            Else
                PopUpRicerca.Enable = False
            End If

            Cella_HeaderRow.Controls.Add(PopUpRicerca)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableCell
            PopUpRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaDipendente", "an_enti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            PopUpRicerca.Filter = "TIPO='DIPENDENTE'"
            PopUpRicerca.CodeField = "CODICE"
            PopUpRicerca.DescriptionField = "RAGIONE"
            ' The employee popup is set to show the description (RAGIONE) rather than the code,
            ' while its code field remains CODICE.
            PopUpRicerca.VisualizzaValue = PopUpRicerca.ModalitaVisualizza.Descrizione
            PopUpRicerca.Width = Unit.Percentage(90)
            If (Request("cercadipendente") & "").Trim <> "" Then PopUpRicerca.Value = Request("cercadipendente")
            Cella_HeaderRow.Controls.Add(PopUpRicerca)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableCell
            Cella_HeaderRow.ColumnSpan = 2

            Dim Etichetta As Label
            Etichetta = New Label
            Etichetta.CssClass = "LabelBlue"
            Etichetta.Width = Unit.Percentage(10)
            If Language.ContainsKey("da") Then
                Etichetta.Text = Language("da")
            Else
                Etichetta.Text = "da"
            End If
            Etichetta.Text &= " "
            Cella_HeaderRow.Controls.Add(Etichetta)

            Dim SelezionaData As SelezionaData.SelezionaData
            SelezionaData = New SelezionaData.SelezionaData(Login, "SelCercaDataDa", Request("container3"), False)
            SelezionaData.Width = Unit.Percentage(40)
            ' On the situazione tab both date selectors are highlighted, because that tab's
            ' requests read its dates from them.
            If (Request("tab") & "").Trim = "situazione" Then
                SelezionaData.HighLight = True
            End If
            ' A date value is restored only when Utility.IsDate accepts it. Otherwise the selector
            ' keeps its own initial state.
            If Utility.IsDate(Request("cercadatada") & "") Then SelezionaData.Parse(Request("cercadatada"))
            Cella_HeaderRow.Controls.Add(SelezionaData)

            Etichetta = New Label
            Etichetta.CssClass = "LabelBlue"
            Etichetta.Width = Unit.Percentage(10)
            Etichetta.Text &= " "
            If Language.ContainsKey("a") Then
                Etichetta.Text &= Language("a")
            Else
                Etichetta.Text &= "a"
            End If
            Etichetta.Text &= " "
            Cella_HeaderRow.Controls.Add(Etichetta)

            SelezionaData = New SelezionaData.SelezionaData(Login, "SelCercaDataA", Request("container3"), False)
            SelezionaData.Width = Unit.Percentage(40)
            If (Request("tab") & "").Trim = "situazione" Then
                SelezionaData.HighLight = True
            End If
            If Utility.IsDate(Request("cercadataa") & "") Then SelezionaData.Parse(Request("cercadataa"))
            Cella_HeaderRow.Controls.Add(SelezionaData)

            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableCell
            Cella_HeaderRow.Text = ""
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                Cella_HeaderRow = New TableCell
                Cella_HeaderRow.Text = ""
                Riga_HeaderRow.Cells.Add(Cella_HeaderRow)
            End If

            Cella_HeaderRow = New TableCell

            Dim Button As System.Web.UI.HtmlControls.HtmlInputButton
            Button = New System.Web.UI.HtmlControls.HtmlInputButton
            Button.ID = "ButtonCerca"
            Button.Attributes.Add("class", "ButtonSearch")
            Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container1")) & "','POST');")
            Cella_HeaderRow.Controls.Add(Button)

            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Table.Rows.Add(Riga_HeaderRow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the body table and accumulates positive hours and costs into the ByRef totals. When a
    ''' required input is missing, it shows one row with the translated message key instead of
    ''' querying. An exception is logged, and Nothing becomes the scroll table body.
    ''' </summary>
    Private Function StampaTabella_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TotaleRigheOre As Double, ByRef TotaleRigheCosto As Double) As Table
        Try
            Dim Tabella_Dati As New Table
            Tabella_Dati.ID = "TableGestioneMontaggio"
            Tabella_Dati.CssClass = "CoolGridSmall"
            Tabella_Dati.Width = Unit.Percentage(100)
            Tabella_Dati.CellSpacing = 0
            Tabella_Dati.CellPadding = 0

            Dim RecordNonTrovato As String = ""
            Dim ParametriQuery As New Generic.List(Of System.Data.Odbc.OdbcParameter)
            Dim Query As String = "SELECT " & _
                                    " * FROM dt_ordprz_ril " & _
                                    "WHERE STATO=''"

            ' The work centre from the parameters is required. Without it, the query is not run
            ' and the message "er_centrodilavoromontaggio" is shown.
            If ListaParametri.ContainsKey("CENTRODILAVOROMONTAGGIO") AndAlso (ListaParametri("CENTRODILAVOROMONTAGGIO") & "").Trim <> "" Then
                Query = Query & " AND CENTRODILAVORO='" & ListaParametri("CENTRODILAVOROMONTAGGIO") & "'"
            Else
                RecordNonTrovato = "er_centrodilavoromontaggio"
            End If

            ' The ODBC "?" placeholders are bound by position, not by name. The parameters must be
            ' added in the same order as their placeholders appear: job code first, then employee.
            If (Request("cercacodicecommessa") & "").Trim <> "" Then
                Query = Query & " AND CODICECOMMESSA=?"
                ParametriQuery.Add(New System.Data.Odbc.OdbcParameter("CODICECOMMESSA", CObj(Request("cercacodicecommessa"))))
            End If

            If (Request("cercastazione") & "").Trim <> "" Then
                ' Val followed by CLng turns the station value into a whole number. A non-numeric
                ' value such as "abc" gives 0 and filters on CHIAVECOMPONENTE=0.
                Query = Query & " AND CHIAVECOMPONENTE=" & CLng(Val(Request("cercastazione")))
            End If

            If (Request("cercadipendente") & "").Trim <> "" Then
                Query = Query & " AND CODICEDIPENDENTE=?"
                ParametriQuery.Add(New System.Data.Odbc.OdbcParameter("CODICEDIPENDENTE", CObj(Request("cercadipendente"))))
            End If

            If Utility.IsDate(Request("cercadatada")) Then
                ' The start bound compares DATAORAINIZIO with the yyyyMMdd text of the parsed
                ' date. An invalid or missing date on any tab other than anomalie replaces any
                ' earlier message with "at_vuotodata", so a missing work centre together with
                ' missing dates shows only the date message.
                Query = Query & " AND DATAORAINIZIO>=" & System.DateTime.ParseExact(Request("cercadatada"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd")
            Else
                If (Request("tab") & "") <> "anomalie" Then RecordNonTrovato = "at_vuotodata"
            End If

            If Utility.IsDate(Request("cercadataa")) Then
                ' The end bound is moved one day later, so a range ending on day D keeps records
                ' up to D+1 in yyyyMMdd form. Records with no end time are always kept, so an open
                ' record still passes this filter.
                Query = Query & " AND (DATAORAFINE IS NULL OR DATAORAFINE<=" & System.DateTime.ParseExact(Request("cercadataa"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).AddDays(1).ToString("yyyyMMdd") & ")"
            Else
                If (Request("tab") & "") <> "anomalie" Then RecordNonTrovato = "at_vuotodata"
            End If

            If (Request("tab") & "") = "anomalie" Then
                ' Anomalies are records with no end (DATAORAFINE NULL, as the kernel stores it, or 0)
                ' or ending before they start. The date filters above still apply when their values are valid.
                Query = Query & " AND (DATAORAFINE IS NULL OR DATAORAFINE=0 OR DATAORAINIZIO>DATAORAFINE)"
            End If

            ' Only the first sort key takes DESC. For commessa, CHIAVECOMPONENTE is added as an
            ' ascending second key, so the rows of one job stay grouped by component.
            If Ordinamento <> "" Then
                Select Case Ordinamento
                    Case "commessa" : Query = Query & " ORDER BY CODICECOMMESSA "
                    Case "dipendente" : Query = Query & " ORDER BY CODICEDIPENDENTE "
                    Case "datainizio" : Query = Query & " ORDER BY DATAORAINIZIO"
                    Case "datafine" : Query = Query & " ORDER BY DATAORAFINE"
                End Select
                If VersoOrdinamento = "decrescente" Then Query = Query & " DESC "
                If Ordinamento = "commessa" Then Query = Query & " ,CHIAVECOMPONENTE "

            Else
                Query = Query & " ORDER BY DATAORAINIZIO"
            End If

            ' The message key is empty only when the work centre is set and, outside the anomalie
            ' tab, both dates are valid. Only then is the query run.
            If RecordNonTrovato.Trim = "" Then
                Dim DataAdapter As New System.Data.Odbc.OdbcDataAdapter(Query, DBData)
                DataAdapter.SelectCommand.Parameters.AddRange(ParametriQuery.ToArray)
                Dim Data As New DataTable
                DataAdapter.Fill(Data)

                Dim RigheDati As IEnumerator = Data.Rows.GetEnumerator
                While RigheDati.MoveNext
                    Dim Riga_Dati As New TableRow

                    ' Outside the anomalie tab, a row is coloured red when its start or end is
                    ' missing or its end comes before its start. On the anomalie tab the query
                    ' already returns only such rows, so no row is coloured.
                    If (Request("tab") & "") <> "anomalie" AndAlso (RigheDati.Current("DATAORAINIZIO") Is DBNull.Value OrElse RigheDati.Current("DATAORAFINE") Is DBNull.Value OrElse RigheDati.Current("DATAORAFINE").Subtract(RigheDati.Current("DATAORAINIZIO")).TotalHours < 0) Then
                        Riga_Dati.CssClass = "RedRow"
                    End If

                    Dim Cella_Dati As TableCell
                    Cella_Dati = New TableCell
                    ' This cell spans the commessa and stazione header columns, so its width is
                    ' their sum: 14+32=46 with costs, or 14+40=54 without.
                    Cella_Dati.ColumnSpan = 2
                    If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                        Cella_Dati.Width = Unit.Percentage(46)
                    Else
                        Cella_Dati.Width = Unit.Percentage(54)
                    End If

                    ' With a positive component key, the cell shows the kernel's full code for
                    ' that job row, and it stays blank when the returned Chiave is negative.
                    ' Otherwise the plain job code is shown.
                    If RigheDati.Current("CHIAVECOMPONENTE") > 0 Then
                        Dim DettaglioCommessa As PWKernel.FunzioniCommessa.DettaglioRigaCommessa = FunzioniCommessa.RecuperaDettaglioRigaCommessa(DBData, RigheDati.Current("CHIAVECOMPONENTE"))
                        If DettaglioCommessa.Chiave >= 0 Then Cella_Dati.Text = DettaglioCommessa.CodiceCompleto
                    Else
                        Cella_Dati.Text = RigheDati.Current("CODICECOMMESSA")
                    End If

                    Riga_Dati.Cells.Add(Cella_Dati)

                    Cella_Dati = New TableCell
                    Cella_Dati.Width = Unit.Percentage(16)
                    If (RigheDati.Current("CODICEDIPENDENTE") & "").ToString.Trim <> "" Then
                        ' Shows "code - name", with the name looked up in an_enti by CODICE. Rows
                        ' without an employee code leave the cell empty.
                        Cella_Dati.Text = RigheDati.Current("CODICEDIPENDENTE") & " - " & Utility.GetCodeValue(DBData, "an_enti", RigheDati.Current("CODICEDIPENDENTE"), "CODICE", "RAGIONE", True, Nothing, "", -1) & " "
                    Else
                        Cella_Dati.Text = ""
                    End If

                    Riga_Dati.Cells.Add(Cella_Dati)


                    Cella_Dati = New TableCell
                    Cella_Dati.Width = Unit.Percentage(10)
                    Cella_Dati.HorizontalAlign = HorizontalAlign.Left
                    If Not RigheDati.Current("DATAORAINIZIO") Is DBNull.Value Then Cella_Dati.Text = RigheDati.Current("DATAORAINIZIO") Else Cella_Dati.Text = ""
                    Riga_Dati.Cells.Add(Cella_Dati)

                    Cella_Dati = New TableCell
                    Cella_Dati.Width = Unit.Percentage(10)
                    Cella_Dati.HorizontalAlign = HorizontalAlign.Left
                    If Not RigheDati.Current("DATAORAFINE") Is DBNull.Value Then Cella_Dati.Text = RigheDati.Current("DATAORAFINE") Else Cella_Dati.Text = ""
                    Riga_Dati.Cells.Add(Cella_Dati)

                    Cella_Dati = New TableCell
                    Cella_Dati.Width = Unit.Percentage(8)
                    Cella_Dati.HorizontalAlign = HorizontalAlign.Right
                    ' Only positive hours are shown and added. For hours 1.5, 0 and 2.25, the
                    ' cells show 1.50, blank and 2.25 with two decimals, and the footer total is
                    ' 3.75. A null or non-numeric TOTALEORE makes Double.Parse throw, which ends
                    ' the whole body build.
                    If Double.Parse(RigheDati.Current("TOTALEORE")) > 0 Then
                        Cella_Dati.Text = Double.Parse(RigheDati.Current("TOTALEORE")).ToString("N" & NumeroDecimali)
                        TotaleRigheOre += RigheDati.Current("TOTALEORE")
                    Else
                        Cella_Dati.Text = ""
                    End If
                    Riga_Dati.Cells.Add(Cella_Dati)

                    Tabella_Dati.Rows.Add(Riga_Dati)

                    If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                        Cella_Dati = New TableCell
                        Cella_Dati.Width = Unit.Percentage(8)
                        Cella_Dati.HorizontalAlign = HorizontalAlign.Right
                        ' Costs follow the same rule as hours. Only positive values are shown and
                        ' added to the cost total, which appears only while VISUALIZZACOSTI is
                        ' enabled in both lists.
                        If Double.Parse(RigheDati.Current("VALORETOTALE")) > 0 Then
                            Cella_Dati.Text = Double.Parse(RigheDati.Current("VALORETOTALE")).ToString("N" & NumeroDecimali)
                            TotaleRigheCosto += RigheDati.Current("VALORETOTALE")
                        Else
                            Cella_Dati.Text = ""
                        End If
                        Riga_Dati.Cells.Add(Cella_Dati)
                    End If

                    'Cascade Menu
                    StampaTabella_Dati_CascadeMenu(Riga_Dati, RigheDati)

                    Tabella_Dati.Rows.Add(Riga_Dati)
                End While

            Else

                Dim Riga_Dati As New TableRow
                Dim Cella_Dati As New TableCell
                ' The message key is translated when the dictionary knows it, and otherwise shown
                ' as it stands.
                If Language.ContainsKey(RecordNonTrovato) Then Cella_Dati.Text = Language(RecordNonTrovato) Else Cella_Dati.Text = RecordNonTrovato
                Riga_Dati.Cells.Add(Cella_Dati)
                Tabella_Dati.Rows.Add(Riga_Dati)

            End If


            Return Tabella_Dati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the last cell of a data row. When GESTISCIMONTAGGIO is enabled in both lists, that cell
    ''' holds a button whose menu offers modify and delete for the record in RigheDati.Current. The
    ''' menu and button ids include the record's CHIAVE, so each row's menu is distinct.
    ''' </summary>
    Private Sub StampaTabella_Dati_CascadeMenu(ByRef Row As TableRow, ByVal RigheDati As IEnumerator)
        Try
            Dim Cella_Dati As New TableCell
            With Cella_Dati
                .Width = Unit.Percentage(2)
                .HorizontalAlign = HorizontalAlign.Right
            End With

            If ListaParametri.ContainsKey("GESTISCIMONTAGGIO") AndAlso CBool(ListaParametri("GESTISCIMONTAGGIO")) AndAlso ListaFunzioni.ContainsKey("GESTISCIMONTAGGIO") AndAlso CBool(ListaFunzioni("GESTISCIMONTAGGIO")) Then

                Dim ButtonMenu As System.Web.UI.HtmlControls.HtmlInputButton
                Dim Label As String

                ButtonMenu = New System.Web.UI.HtmlControls.HtmlInputButton
                ButtonMenu.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
                ButtonMenu.Attributes.Add("class", "ButtonDownload")

                Label = ""
                If Language.ContainsKey("azioni") Then Label = Language("azioni") Else Label = "azioni"
                Dim CascadeMenu As ControlliGrafici.CascadeMenu
                CascadeMenu = New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, Label, 0)

                Dim Url As String
                Url = "app=" & CodificaValoreUrl(Request("app"))
                Url = Url & "&page=13"
                Url = Url & "&azione=modificalavorazione"
                ' The record key is validated as numeric before it is written into the script.
                ' Both actions load page 13 into container2, and GeneraUrl adds the current
                ' filters, tab, dates and sort.
                Url = Url & "&chiaverilevazione='+encodeURIComponent('" & Utility.ValidateString(CStr(RigheDati.Current("CHIAVE")), TelnoVan.TelnoVan.MatchType.Numeric) & "')+'"
                GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

                If Language.ContainsKey("modificamontaggio") Then
                    Label = Language("modificamontaggio")
                Else
                    Label = "modificamontaggio"
                End If

                CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container2")) & "','POST');", "ButtonModify", Label, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                Url = "app=" & CodificaValoreUrl(Request("app"))
                Url = Url & "&page=13"
                Url = Url & "&azione=eliminalavorazione"
                Url = Url & "&chiaverilevazione='+encodeURIComponent('" & Utility.ValidateString(CStr(RigheDati.Current("CHIAVE")), TelnoVan.TelnoVan.MatchType.Numeric) & "')+'"
                GeneraUrl(Url, True, True, True, Ordinamento, VersoOrdinamento)

                If Language.ContainsKey("eliminamontaggio") Then
                    Label = Language("eliminamontaggio")
                Else
                    Label = "eliminamontaggio"
                End If

                CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & CodificaTestoScript(Request("container2")) & "','POST');", "ButtonDelete", Label, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                Cella_Dati.Controls.Add(ButtonMenu)
                ' The menu is added to the control itself rather than to the cell, and is then
                ' linked to the row's button, so a left click opens it to the right.
                Me.Controls.Add(CascadeMenu)
                CascadeMenu.LinkToControl(ButtonMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)

            Else
                Cella_Dati.Text = ""
            End If

            Row.Cells.Add(Cella_Dati)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Answers the "tornaadesktop" request with a script that sends the browser to page 1 of the
    ''' same app, passing forzato=true.
    ''' </summary>
    Private Sub TornaADesktop()
        Try
            Dim Script As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Script.InnerHtml = "window.location.href = 'default.aspx?app=" & CodificaValoreUrl(Request("app")) & "&page=1&forzato=true'"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the totals row, whose widths always total 100%: 58+12+12+8+8+2 with costs and
    ''' 66+12+12+8+2 without. The first three cells together take 82%, the same as the header's
    ''' columns before hours, so the totals sit under the hours and cost columns. Both totals use
    ''' the same NumeroDecimali format as the rows.
    ''' </summary>
    Private Function StampaTabella_Dati_FooterRow(ByVal TotaleOre As Double, ByVal TotaleCosti As Double) As Table
        Try
            Dim Tabella_HeaderRow As New Table
            With Tabella_HeaderRow
                .CssClass = "CoolGrid"
                .Width = Unit.Percentage(100)
                .CellSpacing = 0
                .CellPadding = 0
            End With

            Dim Riga_HeaderRow As New TableRow
            Riga_HeaderRow.CssClass = "WhiteRow"

            Dim Cella_HeaderRow As TableCell


            Cella_HeaderRow = New TableCell
            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                Cella_HeaderRow.Width = Unit.Percentage(58)
            Else
                Cella_HeaderRow.Width = Unit.Percentage(66)
            End If
            Cella_HeaderRow.CssClass = "BlueCell"
            Cella_HeaderRow.Text = Language("totale")
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)


            Cella_HeaderRow = New TableCell
            Cella_HeaderRow.Width = Unit.Percentage(12)
            Cella_HeaderRow.HorizontalAlign = HorizontalAlign.Left
            Cella_HeaderRow.Text = ""
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableCell
            Cella_HeaderRow.Width = Unit.Percentage(12)
            Cella_HeaderRow.HorizontalAlign = HorizontalAlign.Left
            Cella_HeaderRow.Text = ""
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Cella_HeaderRow = New TableCell
            Cella_HeaderRow.Width = Unit.Percentage(8)
            Cella_HeaderRow.HorizontalAlign = HorizontalAlign.Right
            Cella_HeaderRow.Text = Double.Parse(TotaleOre).ToString("N" & NumeroDecimali)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Tabella_HeaderRow.Rows.Add(Riga_HeaderRow)

            If ListaParametri.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaParametri("VISUALIZZACOSTI")) AndAlso ListaFunzioni.ContainsKey("VISUALIZZACOSTI") AndAlso CBool(ListaFunzioni("VISUALIZZACOSTI")) Then
                Cella_HeaderRow = New TableCell
                Cella_HeaderRow.Width = Unit.Percentage(8)
                Cella_HeaderRow.HorizontalAlign = HorizontalAlign.Right
                Cella_HeaderRow.Text = Double.Parse(TotaleCosti).ToString("N" & NumeroDecimali)
                Riga_HeaderRow.Cells.Add(Cella_HeaderRow)
            End If

            Cella_HeaderRow = New TableCell
            Cella_HeaderRow.Width = Unit.Percentage(2)
            Riga_HeaderRow.Cells.Add(Cella_HeaderRow)

            Tabella_HeaderRow.Rows.Add(Riga_HeaderRow)

            Return Tabella_HeaderRow

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Appends to Url by reference: the three container ids, the department type, and then, by
    ''' flag, the tab, the three popup filters with the sort pair, and the two dates from the
    ''' selectors. Filters and dates are read in the browser when the script runs. A sort pair is
    ''' added only with Cerca and a non-empty column; an empty direction is still sent and is read
    ''' as ascending.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Tab As Boolean, ByVal Cerca As Boolean, ByVal UsaData As Boolean, ByVal ValoreCampoOrdinamento As String, ByVal ValoreVersoCampoOrdinamento As String)
        Try
            Url = Url & "&container1=" & CodificaValoreUrl(Request("container1"))
            Url = Url & "&container2=" & CodificaValoreUrl(Request("container2"))
            Url = Url & "&container3=" & CodificaValoreUrl(Request("container3"))
            Url = Url & "&tipireparto=" & FunzioniAnagrafiche.TipoReparto.Montaggio

            If Tab Then
                Url = Url & "&tab=" & CodificaValoreUrl(Request("tab"))
            End If

            If Cerca Then
                Url = Url & "&cercacodicecommessa='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaCodiceCommessa_Hidden').value)+'"
                Url = Url & "&cercadipendente='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaDipendente_Hidden').value)+'"
                Url = Url & "&cercastazione='+encodeURIComponent($('" & Me.ClientID & "_RicercaCercaStazione_Hidden').value)+'"
                If ValoreCampoOrdinamento <> "" Then
                    Url = Url & "&ordinamento=" & CodificaValoreUrl(ValoreCampoOrdinamento)
                    Url = Url & "&versoordinamento=" & CodificaValoreUrl(ValoreVersoCampoOrdinamento)
                End If
            End If

            ' Both dates are rebuilt from the year, month and day selectors, padded to 4, 2 and 2
            ' digits, to give the yyyyMMdd form that StampaTabella_Dati parses with ParseExact.
            If UsaData Then
                Url = Url & "&cercadatada='+ PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Anno" & "').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Mese" & "').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataDa_Giorno" & "').value, 2) +'"
                Url = Url & "&cercadataa='+ PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Anno" & "').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Mese" & "').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelCercaDataA_Giorno" & "').value, 2) +'"
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes a value for use inside a URL that sits in a single-quoted JavaScript string: first
    ''' Uri.EscapeDataString, then JavaScriptStringEncode. A Nothing value becomes an empty string
    ''' through the concatenation.
    ''' </summary>
    Private Function CodificaValoreUrl(ByVal Valore As String) As String
        Return HttpUtility.JavaScriptStringEncode(Uri.EscapeDataString(Valore & ""))
    End Function

    ''' <summary>
    ''' JavaScript-escapes a value that is placed in a script literal as an element id and is not
    ''' part of a URL, such as the target container of AjaxExecute.
    ''' </summary>
    Private Function CodificaTestoScript(ByVal Valore As String) As String
        Return HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function

End Class
