' Renders the top part of the production-scheduling user control for one plant: the command
' toolbar, the header with the visible date range and time span, and the left header with the
' plant picker and the StatoAttrImpianto warning. Every button and control gets a client handler
' that calls AjaxExecute with a query string built from app, page, the popup and date-selector
' request fragments and values read live in the browser, so the server action named by azione
' receives the current screen state. The builders read the shared fields below, which must be
' filled before any of them runs. Each builder logs any exception with Login.Utente and returns
' Nothing instead of a control.
Imports ControlliGrafici
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports PWKernel.FunzioniAnagrafiche
Imports ControlliGrafici.KeyboardManager
Imports System.Data.Odbc
Imports ExcelMaker
Imports PWKernel.FunzioniSisteme
Imports PWKernel.FunzioniConfigurazioni
Imports PWReport
Imports PopUpRicerca
Imports SelezionaData
Imports System.Web.UI.HtmlControls
Imports OnBarcode.Barcode.WinForms
Partial Public Class SchedulazioneProduzione
    Inherits System.Web.UI.UserControl
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translated UI texts by key; every lookup here falls back to showing the key itself when the
    ''' key is absent.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)

    ''' <summary>
    ''' Text-valued function flags; LINEEAUTORIZZATETUTTE and LINEEAUTORIZZATE decide which plants
    ''' the picker in StampaTabella_HeaderSX may list.
    ''' </summary>
    Dim ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' L'impianto della schedulazione che si sta visualizzando
    ''' </summary>
    ''' <remarks></remarks>
    Dim ImpiantoSel As ImpiantoProduzione
    ''' <summary>
    ''' Data iniziale visualizzata
    ''' </summary>
    ''' <remarks></remarks>
    Dim VisSchedDataDa As Date
    ''' <summary>
    ''' Data finale visualizzata
    ''' </summary>
    ''' <remarks></remarks>
    Dim VisSchedDataA As Date
    ''' <summary>
    ''' Numero di ore visualizzate nella schermata
    ''' </summary>
    ''' <remarks></remarks>
    Dim OrePerSchermata As Integer
    ''' <summary>
    ''' Initial checked state of CheckVisSoloLav; the browser sends the current state back as
    ''' vissettlav on each reload.
    ''' </summary>
    Dim VisualizzaSoloLavorativi As Boolean
    ''' <summary>
    ''' In Modifica the toolbar offers the back-to-view, confirm, cancel and pick-list buttons; in
    ''' any other mode it offers only the switch to edit mode, when editing is allowed.
    ''' </summary>
    Dim ModalitaScheda As ModalitaScheda
    ''' <summary>
    ''' Lock on the schedule; the edit button is offered only when it is free or its UserCode equals
    ''' Login.SessionID.
    ''' </summary>
    Dim RecordLock As TelnoVan.TelnoVan.RecordLock

    ''' <summary>
    ''' Builds the toolbar whose buttons depend on whether a plant is selected, on ModalitaScheda,
    ''' on AbilitaModifica and on RecordLock. Without a selected plant only the legend and
    ''' back-to-desktop buttons are added. Returns Nothing if anything throws, so callers must
    ''' handle a missing toolbar.
    ''' </summary>
    Private Function StampaTabella_ToolBar() As Controlligrafici.Toolbar
        Try
            Dim dynToolbar As New ControlliGrafici.ToolBar(Me.Login, "toolschedprod", False) With {.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard}
            Dim strTooltip As String = ""
            Dim strUrl As String = ""

            ' Base query shared by the plant-specific buttons; the desktop button later rebuilds
            ' its own query from scratch.
            strUrl = "app=" & HttpUtility.UrlEncode(Request("app"))
            strUrl += "&page=" & HttpUtility.UrlEncode(Request("page"))
            GeneraUrl(strUrl, True, False)

            ''Aggiungo Request per Ricerca impianto
            strUrl += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaImpiantoProd", "cercaimpianto")
            ''Aggiungo Request per la Linea di produzione
            strUrl += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaLineeProd", "cercalineeprod")

            'VisSchedDataDa
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedInizio", "visdataprogda")
            'VisSchedDataA
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedFine", "visdataproga")

            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedInizioOrd", "cercadataprodda")
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedFineOrd", "cercadataproda")

            'Ore visualizzate per schermata
            strUrl += "&vissettlav='+encodeURIComponent($('" & ClientID & "_CheckVisSoloLav').checked)+'"
            ' These fragments close the JavaScript string literal, concatenate a value read from
            ' the page when the click happens, and reopen the literal. strUrl is therefore only
            ' valid inside a single-quoted JavaScript string argument, which is how every
            ' AddButton call below embeds it.
            strUrl += "&visspantemp='+encodeURIComponent($('" & ClientID & "_DropSpan').value)+'"
            strUrl += "&textfiltro='+encodeURIComponent($('" & ClientID & "_TextFiltro').value)+'"

            Dim funzione As String

            ''Se il controllo è visualizzato
            If ImpiantoSel.Codice.IsNotEmpty Then
                ' In Modifica the refresh-style button leaves edit mode; otherwise the edit button
                ' or a lock warning is shown.
                If ModalitaScheda = ModalitaScheda.Modifica Then
                    If Language.ContainsKey("passaamodalitavisualizza") Then
                        strTooltip = Language.Item("passaamodalitavisualizza")
                    Else
                        strTooltip = "passaamodalitavisualizza"
                    End If
                    ' Receives two queries: passamodalitavisualizza, aimed at container1, and
                    ' controllamodifica, aimed at container2. The client function decides how to
                    ' combine the check and the switch.
                    dynToolbar.AddButton("ProdSchedControllaEPassaVisualizza('" & ClientID & "', '" & strUrl & "&azione=passamodalitavisualizza', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', '" & strUrl & "&azione=controllamodifica', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "')", "ButtonRefresh", strTooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)
                Else
                    If AbilitaModifica Then
                        ' Also true when this same session already holds the lock, so a user can
                        ' re-enter edit mode on a schedule they locked.
                        If Not RecordLock.isLock OrElse (RecordLock.isLock AndAlso RecordLock.UserCode = Login.SessionID) Then
                            If Language.ContainsKey("passaamodalitamodifica") Then
                                strTooltip = Language.Item("passaamodalitamodifica")
                            Else
                                strTooltip = "passaamodalitamodifica"
                            End If
                            dynToolbar.AddButton("AjaxExecute('" & strUrl & "&azione=passamodalitamodifica','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');", "ButtonModify", strTooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)
                        Else
                            Dim appoggio As String
                            'è in modifica!
                            appoggio = "app=" & HttpUtility.UrlEncode(Request("app"))
                            appoggio += "&page=2"
                            appoggio += "&azione=informazionirecordlock"
                            ' The lock holder's code is encrypted with the current session id
                            ' before going into the URL; concatenating "" turns a Nothing UserCode
                            ' into an empty string instead of failing.
                            appoggio += "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RecordLock.UserCode & ""))

                            GeneraUrl(appoggio, True, False)

                            If Language.ContainsKey("elementoinuso") Then
                                strTooltip = Language.Item("elementoinuso")
                            Else
                                strTooltip = "elementoinuso"
                            End If
                            ' Clicking the red "in use" button opens the lock details for that
                            ' holder in container2 instead of entering edit mode.
                            dynToolbar.AddButton("AjaxExecute('" & appoggio & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonError", "<font class='RedCell'>" & strTooltip & "</font>", ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None)
                        End If
                    End If
                End If
            End If

            Dim strAppoggio As String

            strAppoggio = "app=" & HttpUtility.UrlEncode(Request("app"))
            strAppoggio += "&page=2"
            strAppoggio += "&azione=legendaschedulazione"

            GeneraUrl(strAppoggio, True, False)

            ' The legend button is added whether or not a plant is selected, and is bound to F4.
            dynToolbar.AddButton("AjaxExecute('" & strAppoggio & "', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');", "ButtonBook", If(Language.ContainsKey("legenda"), Language.Item("legenda"), "legenda"), KeyboardButtonsFunction.F4Key)

            If ImpiantoSel.Codice.IsNotEmpty Then
                funzione = strUrl

                ' Sends the schedule object kept on the ContSched element, serialized with
                ' JSONStringProdReplacer, so the server reloads from the client's current state.
                funzione += "&infosched='+ encodeURIComponent(RealJSONStringify($('" & ClientID & "_ContSched').infoSched,JSONStringProdReplacer)) + '"
                If Language.ContainsKey("ricarica") Then
                    strTooltip = Language.Item("ricarica")
                Else
                    strTooltip = "ricarica"
                End If
                ' The reload replaces container1 with the table rebuilt by the caricatabella
                ' action; bound to F6.
                dynToolbar.AddButton("AjaxExecute('" & funzione & "&azione=caricatabella', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', 'POST');", "ButtonRefresh", strTooltip, KeyboardButtonsFunction.F6Key)

                If ModalitaScheda = ModalitaScheda.Modifica Then
                    If Language.ContainsKey("conferma") Then
                        strTooltip = Language.Item("conferma")
                    Else
                        strTooltip = "conferma"
                    End If
                    funzione = strUrl

                    ' The confirm payload comes from finalizzaDati() rather than the raw
                    ' infoSched, so confirming sends the finalized data.
                    funzione += "&infosched='+ encodeURIComponent(RealJSONStringify(finalizzaDati(),JSONStringProdReplacer)) + '"

                    dynToolbar.AddButton("AjaxExecute('" & funzione & "&azione=confermasched', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', 'POST');", "ButtonTick", strTooltip, KeyboardButtonsFunction.F8Key)

                    funzione = strUrl

                    funzione += "&infosched='+ encodeURIComponent(RealJSONStringify($('" & ClientID & "_ContSched').infoSched,JSONStringProdReplacer)) + '"
                    If Language.ContainsKey("annulla") Then
                        strTooltip = Language.Item("annulla")
                    Else
                        strTooltip = "annulla"
                    End If
                    ' Cancel sends the current infoSched and targets container2, unlike confirm,
                    ' which targets container1.
                    dynToolbar.AddButton("AjaxExecute('" & funzione & "&azione=annullasched', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');", "ButtonRestore", strTooltip, KeyboardButtonsFunction.F10Key)

                    Dim moduli As Dictionary(Of String, String)
                    'se il controllo movimentazioni è abilitato, permetto la generazione di una lista prelievi
                    moduli = Utility.GetUserModules("GestioneMagazzino")
                    ' The pick-list button appears only when the GestioneMagazzino module entry
                    ' LISTEMOVIMENTAZIONI is non-empty and parses as True. Any other text makes
                    ' Boolean.Parse throw, and the whole toolbar then comes back as Nothing.
                    If moduli.ContainsKey("LISTEMOVIMENTAZIONI") AndAlso moduli("LISTEMOVIMENTAZIONI") <> "" Then
                        If Boolean.Parse(moduli("LISTEMOVIMENTAZIONI")) Then
                            funzione = strUrl

                            funzione += "&infosched='+ encodeURIComponent(RealJSONStringify(finalizzaDati(),JSONStringProdReplacer)) + '"

                            If Language.ContainsKey("crealistaprelievo") Then
                                strTooltip = Language.Item("crealistaprelievo")
                            Else
                                strTooltip = "crealistaprelievo"
                            End If
                            ' Posts salvacrealistaprelievo with the finalizzaDati() payload held
                            ' in funzione; bound to F11.
                            dynToolbar.AddButton("let info = JSON.parse(RealJSONStringify($('" & ClientID & "_ContSched').infoSched,JSONStringProdReplacer)); info.Programmati.forEach(e=>{ e.Durata = ProdSchedCalcolaDurataEffettiva(info,e.Inizio,e.Durata, false).totale;}); AjaxExecute('" & funzione & "&azione=salvacrealistaprelievo', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', 'POST');", "ButtonPackageDown", strTooltip, KeyboardButtonsFunction.F11Key)
                        End If
                    End If
                End If
            End If

            ' Fresh query with no schedule or filter state, since leaving for the desktop needs
            ' none.
            strUrl = "app=" & HttpUtility.UrlEncode(Request("app"))
            strUrl += "&page=" & HttpUtility.UrlEncode(Request("page"))
            strUrl += "&azione=tornaadesktop"

            ' This call passes True as the third argument, unlike the False used for the other
            ' queries in this file.
            GeneraUrl(strUrl, True, True)

            If Language.ContainsKey("tornaadesktop") Then
                strTooltip = Language.Item("tornaadesktop")
            Else
                strTooltip = "tornaadesktop"
            End If

            dynToolbar.AddButton("AjaxExecute('" & strUrl & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');", "ButtonDesktop", strTooltip, KeyboardButtonsFunction.F12Key)

            Return dynToolbar
        Catch ex As Exception
            ' Logs under the current user and drops the toolbar entirely rather than returning a
            ' partial one.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the header row with three parts. The first holds the from/to date selectors with
    ''' shift arrows and the working-days checkbox. The second holds the hours-per-screen slider.
    ''' The third holds the search button. The arrows, the checkbox and the search button all
    ''' trigger caricatabella into container1.
    ''' </summary>
    Private Function StampaTabella_Intestazione_SelRangeSched(ByRef DBData As OdbcConnection) As WebControl
        Try
            Dim panelContDate As New Panel With {.CssClass = "ProdContIntestDate", .ID = "ProdContIntestDate"}
            Dim tab As New Table
            Dim tr As TableRow
            Dim th As TableCell
            Dim strUrl As String
            Dim btn As System.Web.UI.HtmlControls.HtmlInputButton
            Dim DateSelector As SelezionaData.SelezionaData

            tab.CssClass = "WhiteTable"
            tab.Width = Unit.Percentage(100)
            tab.CellPadding = 3
            tab.CellSpacing = 0

            strUrl = "app=" & HttpUtility.UrlEncode(Request("app"))
            strUrl += "&page=" & HttpUtility.UrlEncode(Request("page"))
            GeneraUrl(strUrl, True, False)
            ' Unlike the toolbar query, this one carries infosched, so every reload from the
            ' header keeps the client's schedule state.
            strUrl += "&infosched='+ encodeURIComponent(RealJSONStringify($('" & ClientID & "_ContSched').infoSched,JSONStringProdReplacer)) + '"

            ''Aggiungo Request per la Linea di produzione
            strUrl += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaLineeProd", "cercalineeprod")

            ''Aggiungo Request per Ricerca impianto
            strUrl += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaImpiantoProd", "cercaimpianto")
            'VisSchedDataDa
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedInizio", "visdataprogda")
            'VisSchedDataA
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedFine", "visdataproga")

            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedInizioOrd", "cercadataprodda")
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedFineOrd", "cercadataproda")

            'Ore visualizzate per schermata
            strUrl += "&vissettlav='+encodeURIComponent($('" & ClientID & "_CheckVisSoloLav').checked)+'"
            strUrl += "&visspantemp='+encodeURIComponent($('" & ClientID & "_DropSpan').value)+'"
            strUrl += "&textfiltro='+encodeURIComponent($('" & ClientID & "_TextFiltro').value)+'"

            tr = New TableRow
            th = New TableCell
            th.Width = Unit.Percentage(70)
            th.Controls.Add(New Web.UI.WebControls.Literal With {.Text = (If(Language.ContainsKey("giornida"), Language.Item("giornida"), "giornida")) & "&nbsp;"})
            btn = New System.Web.UI.HtmlControls.HtmlInputButton
            btn.Attributes.Add("class", "ButtonLeft ButtonInline")
            ' Moves only the start date back by the span rounded up to whole days, widening the
            ' range before reloading. For example, a span of 36 gives ceil(36/24)=2 days, which is
            ' 2*24*60*60*1000 = 172800000 ms earlier.
            btn.Attributes.Add("onclick", "SetSelDataDate('" & ClientID & "_SelDataSchedInizio',new Date(+GetSelDataDate('" & ClientID & "_SelDataSchedInizio') - (Math.ceil($('" & ClientID & "_DropSpan').value / 24) * 24 * 60 * 60 * 1000)));AjaxExecute('" & strUrl & "&azione=caricatabella', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', 'POST');")
            th.Controls.Add(btn)
            tr.Cells.Add(th)

            ' Both selectors share Container5 as their popup container and are preset from
            ' VisSchedDataDa and VisSchedDataA.
            DateSelector = New SelezionaData.SelezionaData(Login, "SelDataSchedInizio", Me.ClientID & "_Container5")
            DateSelector.CssClass = "SelezionaDataInLine TextBottomAlign"
            DateSelector.Parse(VisSchedDataDa.ToIntStr)
            th.Controls.Add(DateSelector)

            th.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "&nbsp;&nbsp;" & (If(Language.ContainsKey("a"), Language.Item("a"), "a")) & "&nbsp;&nbsp;"})

            DateSelector = New SelezionaData.SelezionaData(Login, "SelDataSchedFine", Me.ClientID & "_Container5")
            DateSelector.CssClass = "SelezionaDataInLine TextBottomAlign"
            DateSelector.Parse(VisSchedDataA.ToIntStr)
            th.Controls.Add(DateSelector)

            btn = New System.Web.UI.HtmlControls.HtmlInputButton
            btn.Attributes.Add("class", "ButtonRight ButtonInline")
            ' Mirror of the left arrow: only the end date moves forward by the same whole-day
            ' amount, so the range grows to the right.
            btn.Attributes.Add("onclick", "SetSelDataDate('" & ClientID & "_SelDataSchedFine',new Date(+GetSelDataDate('" & ClientID & "_SelDataSchedFine') + (Math.ceil($('" & ClientID & "_DropSpan').value / 24) * 24 * 60 * 60 * 1000)));AjaxExecute('" & strUrl & "&azione=caricatabella', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', 'POST');")
            th.Controls.Add(btn)

            tr.Cells.Add(th)

            th.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "&nbsp;&nbsp;"})
            ' Toggling the checkbox reloads immediately; its state reaches the server through the
            ' vissettlav fragment.
            Dim check As New CheckBox With {.ID = "CheckVisSoloLav", .Text = If(Language.ContainsKey("vissololavorativi"), Language.Item("vissololavorativi"), "vissololavorativi"),
                .Checked = VisualizzaSoloLavorativi}
            check.InputAttributes("style") = "vertical-align: bottom;"
            check.Attributes.Add("onchange", "AjaxExecute('" & strUrl & "&azione=caricatabella', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', 'POST');")
            th.Controls.Add(check)
            tr.Cells.Add(th)


            th = New TableCell
            th.HorizontalAlign = HorizontalAlign.Right

            ' Tick marks the slider snaps to, from 12 hours to 4 days; the labels shown beside the
            ' slider come from these options.
            Dim strMarks As New System.Web.UI.HtmlControls.HtmlGenericControl("datalist") With {.ID = "AvanzMarks", .InnerHtml = "<option value=""12"">12 h</option> <option value=""24"">1 gg</option> <option value=""48"">2 gg</option>" &
                "<option value=""72"">3 gg</option><option value=""96"">4 gg</option>"}
            th.Controls.Add(strMarks)
            Dim DropSpan As System.Web.UI.HtmlControls.HtmlInputText
            DropSpan = New System.Web.UI.HtmlControls.HtmlInputText("range")
            DropSpan.ID = "DropSpan"
            DropSpan.Style("width") = "200px"
            DropSpan.Style("vertical-align") = "bottom"
            ' The range is limited to 12–96 hours with free stepping; snapping to the marks
            ' happens in the oninput handler, not through the step attribute.
            DropSpan.Attributes("min") = "12"
            DropSpan.Attributes("max") = "96"
            DropSpan.Attributes("step") = "any"
            ' Assumes the datalist renders with client id ClientID_AvanzMarks, the same
            ' ClientID_ID convention the $('..._DropSpan') lookups rely on.
            DropSpan.Attributes("list") = ClientID & "_" & strMarks.ID
            DropSpan.Value = OrePerSchermata
            ' While dragging, the slider snaps to the nearest mark and rewrites the DispOre label
            ' with that mark's description.
            DropSpan.Attributes("oninput") = "snapRangeToClosestValue(this);$('" & Me.ClientID & "_DispOre').innerHTML = GetRangeClosestValueDesc(this);"
            ' Releasing the slider only resizes the schedule and its two scroll containers on the
            ' client; the new span is sent to the server with the next request through
            ' visspantemp.
            DropSpan.Attributes("onchange") = "ProdRicalcolaDimensioni('" & Me.ClientID & "_ContSched','" &
            Me.ClientID & "_ProdScrollContCalend','" & Me.ClientID & "_ProdScrollContDaProg', this.value);"
            th.Controls.Add(DropSpan)

            Dim TestoOre As String = ""
            ' Initial label for the span. For example, 12 gives "12 h", 48 gives "2 gg", and 36
            ' gives "1 gg 12 h": the floor of 36/24 is 1, and the remainder 12 is appended only
            ' when it is non-zero.
            If OrePerSchermata < 24 Then
                TestoOre = OrePerSchermata & " h"
            Else
                TestoOre = Math.Floor(OrePerSchermata / 24).ToString("0") & " gg"
                If OrePerSchermata Mod 24 <> 0 Then
                    TestoOre &= " " & OrePerSchermata Mod 24 & " h"
                End If
            End If

            th.Controls.Add(New Web.UI.WebControls.Label With {.ID = "DispOre", .Text = TestoOre})
            tr.Cells.Add(th)

            th = New TableCell
            th.Width = Unit.Pixel(30)
            th.HorizontalAlign = HorizontalAlign.Center
            th.VerticalAlign = VerticalAlign.Middle
            btn = New System.Web.UI.HtmlControls.HtmlInputButton
            btn.ID = "ButtonCerca"
            btn.Attributes.Add("class", "ButtonSearch")
            ' Reloads with whatever dates, span, filter and checkbox state are on screen.
            btn.Attributes.Add("onclick", "AjaxExecute('" & strUrl & "&azione=caricatabella', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', 'POST');")
            th.Controls.Add(btn)
            tr.Cells.Add(th)

            tab.Rows.Add(tr)

            panelContDate.Controls.Add(tab)

            Return panelContDate
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the left header: the "programmati" title, a warning label driven by
    ''' InfoSched.StatoAttrImpianto, and the plant picker. The picker is filtered by the lines the
    ''' user may see and preset to the current plant.
    ''' </summary>
    Private Function StampaTabella_HeaderSX(ByRef DBData As OdbcConnection) As WebControl
        Try
            Dim panelContHead As New Panel With {.CssClass = "ProdContHeaderSX", .ID = "ProdContHeaderSX"}
            Dim tab As Table
            Dim tr As TableRow
            Dim th As TableCell
            Dim strUrl As String
            Dim testoimpianto As HtmlGenericControl
            Dim avvisoattr As Label
            Dim Panelcheck As Panel

            testoimpianto = New HtmlGenericControl("div")
            testoimpianto.Attributes("class") = "TestoProdContHeaderSX"
            testoimpianto.InnerText = If(Language.ContainsKey("programmati"), Language.Item("programmati"), "programmati")
            panelContHead.Controls.Add(testoimpianto)

            avvisoattr = New Label With {.CssClass = "TextAvvisoAttr"}

            ' Disponibile leaves the label empty. The other two states add a blinking asterisk and
            ' a translated message, orange for NecessitaVerifica and red for NonDisponibile.
            Select Case InfoSched.StatoAttrImpianto
                Case StatoAttr.Disponibile
                Case StatoAttr.NecessitaVerifica
                    avvisoattr.CssClass = "OrangeCell"
                    Panelcheck = New Panel
                    Panelcheck.CssClass = "ButtonOrangeAsteriskBlink ProdIcona"
                    avvisoattr.Controls.Add(Panelcheck)
                    avvisoattr.Controls.Add(New Web.UI.WebControls.Literal With {.Text = " " & Language.Translate("attrezzonecessverificaimpianto")})
                Case StatoAttr.NonDisponibile
                    avvisoattr.CssClass = "RedCell"
                    Panelcheck = New Panel
                    Panelcheck.CssClass = "ButtonRedAsteriskBlink ProdIcona"
                    avvisoattr.Controls.Add(Panelcheck)
                    avvisoattr.Controls.Add(New Web.UI.WebControls.Literal With {.Text = " " & Language.Translate("attrezzobloccatoimpianto")})
            End Select

            Dim strAppoggio As String

            strAppoggio = "app=" & HttpUtility.UrlEncode(Request("app"))
            strAppoggio += "&page=2"
            strAppoggio += "&azione=infoattrinpianto"
            ' The plant code is URL-encoded so that any code can travel as a query value.
            strAppoggio += "&impianto=" & HttpUtility.UrlEncode(ImpiantoSel.Codice)

            GeneraUrl(strAppoggio, True, False)

            ' The label is added and wired for double-click in every state, including when it
            ' shows no text.
            avvisoattr.Attributes.Add("ondblclick", "AjaxExecute('" & strAppoggio & "', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST');")

            panelContHead.Controls.Add(avvisoattr)

            tab = New Table
            tr = New TableRow
            tab.CssClass = "WhiteTable"
            tab.Width = Unit.Percentage(100)
            tab.CellPadding = 3
            tab.CellSpacing = 0

            strUrl = "app=" & HttpUtility.UrlEncode(Request("app"))
            strUrl += "&page=" & HttpUtility.UrlEncode(Request("page"))
            GeneraUrl(strUrl, True, False)
            strUrl += "&infosched='+ encodeURIComponent(RealJSONStringify($('" & ClientID & "_ContSched').infoSched,JSONStringProdReplacer)) + '"

            ''Aggiungo Request per la Linea di produzione
            strUrl += PopUpRicerca.PopupRicerca.GetRequest(ClientID, "RicercaLineeProd", "cercalineeprod")

            ''Aggiungo Request per Ricerca impianto
            strUrl += PopUpRicerca.PopupRicerca.GetRequest(Me.ClientID, "RicercaImpiantoProd", "cercaimpianto")

            'VisSchedDataDa
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedInizio", "visdataprogda")
            'VisSchedDataA
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedFine", "visdataproga")

            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedInizioOrd", "cercadataprodda")
            strUrl += SelezionaData.SelezionaData.GetRequest(ClientID, "SelDataSchedFineOrd", "cercadataproda")

            'Ore visualizzate per schermata
            strUrl += "&vissettlav='+encodeURIComponent($('" & ClientID & "_CheckVisSoloLav').checked)+'"
            strUrl += "&visspantemp='+encodeURIComponent($('" & ClientID & "_DropSpan').value)+'"
            strUrl += "&textfiltro='+encodeURIComponent($('" & ClientID & "_TextFiltro').value)+'"

            ' The plant shown now travels as oldimpianto, so the server actions triggered by
            ' choosing a plant receive both the new and the previous code.
            strUrl += "&oldimpianto=" + HttpUtility.UrlEncode(ImpiantoSel.Codice)
            th = New TableCell
            th.Text = If(Language.ContainsKey("selimpianto"), Language.Item("selimpianto"), "selimpianto")
            tr.Cells.Add(th)
            tab.Rows.Add(tr)
            tr = New TableRow
            th = New TableCell
            ' Search popup over an_prz_impianti, with container2 and container3 taken from the
            ' request and no initial filter set here.
            Dim caricaFiltriLinea As PopUpRicerca.PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaImpiantoProd", "an_prz_impianti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False)
            caricaFiltriLinea.HighLight = True
            caricaFiltriLinea.Width = Unit.Percentage(90)

            ' The filter applies unless LINEEAUTORIZZATETUTTE exists and parses as True; a
            ' non-boolean value throws and the header comes back as Nothing.
            If Not ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") OrElse Not Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) Then
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso (If(ListaFunzioni("LINEEAUTORIZZATE"), "")).Trim <> "" Then
                    caricaFiltriLinea.Filter += "("
                    For Each linea As String In ListaFunzioni("LINEEAUTORIZZATE").ToString.Split(","c)
                        If caricaFiltriLinea.Filter <> "(" Then caricaFiltriLinea.Filter += " OR "
                        ' Each authorised line becomes a LIKE term with quotes doubled. For
                        ' example, "L1,L2" yields (LINEAPRODUZIONE LIKE'%L1%' OR LINEAPRODUZIONE
                        ' LIKE'%L2%'). Items are not trimmed, so "L1, L2" searches for " L2" with
                        ' a leading space.
                        caricaFiltriLinea.Filter += "LINEAPRODUZIONE LIKE'%" & linea.Replace("'", "''") & "%'"
                    Next
                    caricaFiltriLinea.Filter += ")"
                Else
                    ' With no authorised lines listed, only plants whose LINEAPRODUZIONE is empty
                    ' remain selectable.
                    caricaFiltriLinea.Filter = "LINEAPRODUZIONE=''"
                End If
            End If

            ' Picking a plant runs caricatabella into container1 and controllaimpianto into
            ' container2, both through ProdSchedControllaEAggiorna.
            caricaFiltriLinea.OnChangeValue = "ProdSchedControllaEAggiorna('" & Me.ClientID & "', '" & strUrl & "&azione=caricatabella', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', '" & strUrl & "&azione=controllaimpianto', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "')"

            ' Preset only when a plant is selected, so an empty picker means no plant is shown
            ' yet.
            If ImpiantoSel.Codice.IsNotEmpty Then
                caricaFiltriLinea.Value = ImpiantoSel.Codice
            End If

            th.Controls.Add(caricaFiltriLinea)
            tr.Cells.Add(th)
            tab.Rows.Add(tr)
            panelContHead.Controls.Add(tab)

            Return panelContHead
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
