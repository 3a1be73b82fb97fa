' Builds an AJAX popup window for assigning a standard account, a cost center and a cost item to
' each line of one sales invoice, either line by line or in bulk from a header row.
' GeneraWindowSistemaContabilita opens the company database connection and loads the invoice
' lines. It then assembles a shared Url and passes the connection, the lines and the Url to the
' helpers that build the intro, header, body and footer tables. Every button posts back to that
' Url with its own flag, such as ricalcolatabellaconto, applicamodconta, reftabconto_<key> or
' confermato. The re-render reads those request values back to pick lookup tables and prefill
' fields, so the parameter names in the Url and the Request reads in the helpers must match.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWReport
Imports ControlliGrafici
Imports PopUpRicerca
Imports SelezionaData

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Builds the whole window and adds it to this control, with its keyboard handlers and the two
    ''' containers the lookup popups use. Any exception is logged and swallowed, so a failure leaves
    ''' the page without the window rather than raising an error.
    ''' </summary>
    Private Sub GeneraWindowSistemaContabilita()
        Dim odbcDBData As New Odbc.OdbcConnection
        Try
            ' Apre connessione al DB Aziendale
            odbcDBData.ConnectionString = Me.Login.DBAziendaString
            odbcDBData.Open()
            ' The window id "windowsistconta" is the same name the DeActivateActionKeyList calls
            ' and the action KeyboardManager use, so renaming it means changing every one of those
            ' strings. The target container comes from the posted container2 value.
            Dim Window As New WebWindow.WebWindow(Login, "windowsistconta", True, Request("container2"))
            ' Falls back to the raw key as the title when the language table has no entry, so the
            ' window always has a title.
            If Language.ContainsKey("gestiscicontabilita") Then
                Window.Title = Language("gestiscicontabilita")
            Else
                Window.Title = "gestiscicontabilita"
            End If
            Window.Width = 800
            Window.Height = 450

            ' The intro table is added to the window here, before the scroll table is added below,
            ' so it renders above the grid.
            Me.GeneraWindowSistemaContabilita_Tabella_Intestazione(Window)
            ' The Url is later placed inside a single-quoted JavaScript literal in
            ' AjaxExecute('...'). Request values are JS-encoded, and the & "" turns a missing app
            ' parameter into an empty string before Trim.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode((Request("app") & "").Trim)
            Url += "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url += "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' Each "'+ encodeURIComponent($('...').value)+'" fragment closes the JS literal,
            ' appends the hidden field's current value, and reopens it. The values are therefore
            ' read in the browser when a button is clicked, not when the page renders. These keys
            ' must match the Request names read in the header and body builders.
            Url += "&sistcentrodicosto='+ encodeURIComponent($('" & Me.ClientID & "_GestCentroDiCosto_Hidden').value)+'"
            Url += "&sistvocedicosto='+ encodeURIComponent($('" & Me.ClientID & "_GestVoceDiCosto_Hidden').value)+'"
            Url += "&sitcontostd='+ encodeURIComponent($('" & Me.ClientID & "_GestContoStandard_Hidden').value)+'"

            ' Comma-separated list of the four line types to load; the body's Select Case labels
            ' each of these types.
            Dim IdTipoRiga As String = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoEditoFuoriOfferta & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Obsoleta & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento
            ' A non-numeric chiavefattura makes CInt throw, so the catch below logs it and no
            ' window is added. The same ListaRighe is reused for the body, so the per-line Url
            ' keys and the rendered rows come from one list.
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(odbcDBData, CInt(Request("chiavefattura")), "", False, FunzioniCommenti.ModalitaRestituzioneNota.soloindice, IdTipoRiga, "")
            ' Adds three parameters per line, suffixed with Riga.Chiave. The element ids are built
            ' from ClientID plus the same names the body gives each row's popups, so every row's
            ' current choices travel with any button click.
            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                Url += "&sistccost_" & Riga.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_GestCentroDiCosto_" & Riga.Chiave & "_Hidden').value)+'"
                Url += "&sistvcost_" & Riga.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_GestVoceDiCosto_" & Riga.Chiave & "_Hidden').value)+'"
                Url += "&sitcontostd_" & Riga.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_GestContoStandard_" & Riga.Chiave & "_Hidden').value)+'"
            Next
            ' The tables below receive Url only after this call, so the buttons embed whatever Url
            ' holds at that point.
            Me.GeneraUrl(Url, False, False, True)

            ' The grid is added to the window before its parts are assigned. Each builder returns
            ' Nothing on error, which leaves that part of the grid unset.
            Dim TabellaDati As New ScrollTable(Me.Login, Me.ClientID, "scrollsistemacontabilita", 300, True, 750, True, True)
            Window.Controls.Add(TabellaDati)
            TabellaDati.Body = Me.GeneraWindowSistemaContabilita_Tabella_Body(odbcDBData, ListaRighe, Url)
            TabellaDati.Header = Me.GeneraWindowSistemaContabilita_Tabella_Header(odbcDBData, Url)
            TabellaDati.Footer = Me.GeneraWindowSistemaContabilita_Tabella_Footer(Url)

            ' Closing the window switches off the two key lists registered below under the same
            ' names.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowsistconta');DeActivateFunctionKeyList('toolwindowsistconta');"

            Me.Controls.Add(Window)
            ' Maps the Enter key to the footer's ButtonConferma, whose client id gets the same
            ' ClientID prefix.
            Dim ShorCutTastiera As KeyboardManager.KeyboardButtonsListAction = Nothing
            ShorCutTastiera.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManagerButtons As New KeyboardManager(Login, ShorCutTastiera, "windowsistconta")
            Me.Controls.Add(KeyboardManagerButtons)
            Dim KeyboardManagerFunction As New KeyboardManager(Login, CType(Nothing, KeyboardManager.KeyboardButtonsListFunction), "toolwindowsistconta")
            Me.Controls.Add(KeyboardManagerFunction)
            ' The lookup popups are told to use ClientID & "_Container4" and "_Container5". These
            ' child DIVs of the user control get those client ids, so they must exist on the page
            ' alongside the window.
            Me.Controls.Add(New HtmlGenericControl("DIV") With {.ID = "Container4"})
            Me.Controls.Add(New HtmlGenericControl("DIV") With {.ID = "Container5"})
            ' Closes on the success path; the Finally block covers the path where an exception was
            ' logged.
            odbcDBData.Close()
        Catch Errore As Exception
            Me.Utility.LogRecord(Errore, Me.Login.Utente)
        Finally
            If odbcDBData.State <> ConnectionState.Closed Then
                odbcDBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a small table with the invoice icon and the translated explanation text directly to the
    ''' window. An error is only logged, and the window is still built without this table.
    ''' </summary>
    Private Sub GeneraWindowSistemaContabilita_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table()
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3
            Dim TableIconaTitolo As New TableRow
            Dim TableHeaderCell As New TableCell
            TableHeaderCell.Width = Unit.Pixel(60)
            Dim DivIcona As New HtmlGenericControl("DIV")
            DivIcona.Attributes.Add("Class", "IconDivMedium FattureVendita")
            TableHeaderCell.Controls.Add(DivIcona)
            TableIconaTitolo.Cells.Add(TableHeaderCell)
            TableHeaderCell = New TableCell
            TableHeaderCell.CssClass = "BlueCell"
            TableHeaderCell.Width = Unit.Pixel(300)
            TableHeaderCell.Text = Me.Language.Translate("spiegazionesistemacontabilita")
            TableIconaTitolo.Cells.Add(TableHeaderCell)
            Tabella.Rows.Add(TableIconaTitolo)
            Window.Controls.Add(Tabella)
        Catch Errore As Exception
            Me.Utility.LogRecord(Errore, Me.Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a two-row header: the column titles, then the bulk-edit fields whose popup ids
    ''' (GestContoStandard, GestCentroDiCosto, GestVoceDiCosto) are the ones the Url reads for its
    ''' header parameters. Returns Nothing if anything throws.
    ''' </summary>
    Private Function GeneraWindowSistemaContabilita_Tabella_Header(ByRef DBdata As Odbc.OdbcConnection, ByRef Url As String) As Table
        Try
            Dim ValueField As PopUpRicerca.PopupRicerca = Nothing
            Dim ButtonRefresh As HtmlInputButton = Nothing
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGrid"
            Dim TableRow As New TableRow
            TableRow.CssClass = "HeaderRow"
            Dim TableHeaderCell As New TableHeaderCell()
            TableHeaderCell.Width = Unit.Percentage(20)
            TableHeaderCell.Text = Me.Language.Translate("prodotto")
            TableRow.Cells.Add(TableHeaderCell)
            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(25)
            ' The empty Then branch leaves the column shown only when the parameter exists and
            ' parses as true. Boolean.Parse throws on any other text, which makes the whole header
            ' Nothing. Title cells use Visible = False, which drops them from the output.
            If Me.ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(Me.ListaParametri("ABILITACONTOSTANDARD")) Then
            Else
                TableHeaderCell.Visible = False
            End If
            TableHeaderCell.Text = Me.Language.Translate("contostd")
            TableRow.Cells.Add(TableHeaderCell)
            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(25)
            ' Cost center and cost item are both governed by the single ABILITAVOCE_CENTRODICOSTO
            ' flag.
            If Me.ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(Me.ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                TableHeaderCell.Visible = False
            End If
            TableHeaderCell.Text = Me.Language.Translate("centrodicosto")
            TableRow.Cells.Add(TableHeaderCell)
            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(25)
            If Me.ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(Me.ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                TableHeaderCell.Visible = False
            End If
            TableHeaderCell.Text = Me.Language.Translate("vocedicosto")
            TableRow.Cells.Add(TableHeaderCell)
            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(5)
            TableHeaderCell.Text = " "
            TableRow.Cells.Add(TableHeaderCell)
            Tabella.Rows.Add(TableRow)

            TableRow = New TableRow()
            TableRow.CssClass = "HeaderRow"
            TableHeaderCell = New TableHeaderCell()
            TableHeaderCell.Width = Unit.Percentage(20)
            TableHeaderCell.Text = " "
            TableRow.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(25)
            If Me.ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(Me.ListaParametri("ABILITACONTOSTANDARD")) Then
            Else
                ' Field cells are hidden with display:none instead of Visible = False. The popups
                ' are therefore still rendered, and the Url's $('..._Hidden') lookups still find
                ' their elements when a column is disabled.
                TableHeaderCell.Attributes.Add("style", "display:none")
            End If
            ' Chooses the account lookup table. The default is an_contige. It becomes
            ' vl_conti_coge when this header's refresh button posted ricalcolatabellaconto=true,
            ' or when the posted header account is not found in an_contige. For example, posted
            ' "X" with no matching CODICE gives an empty result, and the popup opens on
            ' vl_conti_coge.
            Dim TabellaRef As String = "an_contige"
            If (Request("ricalcolatabellaconto") & "").Trim <> "" AndAlso (Request("ricalcolatabellaconto") & "").Trim = "true" Then
                TabellaRef = "vl_conti_coge"
            Else
                If (Request("sitcontostd") & "").Trim <> "" Then
                    Dim SottoConto As String = Utility.GetCodeValue(DBdata, "an_contige", (Request("sitcontostd") & "").Trim, "CODICE", "CODICE", True, Nothing, "", -1) & ""
                    If (SottoConto & "").Trim = "" Then
                        TabellaRef = "vl_conti_coge"
                    End If
                End If
            End If
            ValueField = New PopUpRicerca.PopupRicerca(Me.Login, "GestContoStandard", TabellaRef, Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
            ValueField.ClassiAggiuntive = "left"
            ValueField.CodeField = "CODICE"
            ValueField.DescriptionField = "DESCRIZIONE"
            ValueField.Width = Unit.Percentage(90)

            ' Prefills from the posted value, so the header choice survives each AJAX re-render.
            If (Request("sitcontostd") & "").Trim <> "" Then
                ValueField.Value = (Request("sitcontostd") & "").Trim
            End If
            TableHeaderCell.Controls.Add(ValueField)
            ButtonRefresh = New HtmlInputButton()
            ButtonRefresh.Attributes.Add("class", "ButtonRefresh")
            ButtonRefresh.Attributes.Add("title", Me.Language.Translate("visualizzatutticonti"))
            ' Re-posts the window with ricalcolatabellaconto=true. That flag is not part of Url,
            ' so the next click of any other button drops it and the table choice falls back to
            ' the lookup above.
            ButtonRefresh.Attributes.Add("onclick", "DeActivateActionKeyList('windowsistconta');DeActivateFunctionKeyList('toolwindowsistconta');AjaxExecute('" & Url & "&ricalcolatabellaconto=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowsistconta');")
            TableHeaderCell.Controls.Add(ButtonRefresh)
            TableRow.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(25)
            If Me.ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(Me.ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                TableHeaderCell.Attributes.Add("style", "display:none")
            End If
            ' Unlike the account field, cost center and cost item always use a fixed lookup table.
            ValueField = New PopUpRicerca.PopupRicerca(Me.Login, "GestCentroDiCosto", "an_coan_ccost", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
            ValueField.CodeField = "CODICE"
            ValueField.DescriptionField = "DESCRIZIONE"
            ValueField.Width = Unit.Percentage(90)
            If (Request("sistcentrodicosto") & "").Trim <> "" Then
                ValueField.Value = (Request("sistcentrodicosto") & "").Trim
            End If
            TableHeaderCell.Controls.Add(ValueField)
            TableRow.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(25)
            If Me.ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(Me.ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                TableHeaderCell.Attributes.Add("style", "display:none")
            End If
            ValueField = New PopUpRicerca.PopupRicerca(Me.Login, "GestVoceDiCosto", "an_coan_vcost", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
            ValueField.CodeField = "CODICE"
            ValueField.DescriptionField = "DESCRIZIONE"
            ValueField.Width = Unit.Percentage(90)
            If (Request("sistvocedicosto") & "").Trim <> "" Then
                ValueField.Value = (Request("sistvocedicosto") & "").Trim
            End If
            TableHeaderCell.Controls.Add(ValueField)
            TableRow.Cells.Add(TableHeaderCell)

            TableHeaderCell = New TableHeaderCell
            TableHeaderCell.Width = Unit.Percentage(5)
            ButtonRefresh = New HtmlInputButton
            ' Bulk-edit button. Posting applicamodconta=true makes the body put non-empty header
            ' values ahead of each row's own values on that render.
            ButtonRefresh.Attributes.Add("onclick", "DeActivateActionKeyList('windowsistconta');DeActivateFunctionKeyList('toolwindowsistconta');AjaxExecute('" & Url & "&applicamodconta=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowsistconta');")
            ButtonRefresh.Attributes.Add("title", Me.Language.Translate("modificadatiinblocco"))
            ButtonRefresh.Attributes.Add("class", "ButtonTableEdit")
            TableHeaderCell.Controls.Add(ButtonRefresh)
            TableRow.Cells.Add(TableHeaderCell)
            Tabella.Rows.Add(TableRow)
            Return Tabella
        Catch Errore As Exception
            Me.Utility.LogRecord(Errore, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one grid row per invoice line, with the same column layout as the header. Each row's
    ''' popups are named with the Riga.Chiave suffix that the Url's per-line parameters read.
    ''' Returns Nothing if anything throws, including a bad parameter flag.
    ''' </summary>
    Private Function GeneraWindowSistemaContabilita_Tabella_Body(ByRef DBData As Odbc.OdbcConnection, ByVal ListaRighe As ArrayList, ByVal Url As String) As Table
        Try
            Dim ButtonRefresh As HtmlInputButton = Nothing
            Dim Tabella As New Table()
            Tabella.CssClass = "CoolGridSmall"
            Dim TableRow As TableRow = Nothing
            Dim TableCell As TableCell = Nothing
            Dim TabellaRef As String = ""
            Dim ValueField As PopUpRicerca.PopupRicerca = Nothing
            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                TableRow = New TableRow
                TableCell = New TableCell
                TableCell.CssClass = "BlueCell textTruncate"
                TableCell.Width = Unit.Percentage(20)
                ' Normal and obsolete lines show product code and description; comment lines show
                ' only the description. Any other type leaves the cell empty.
                Select Case Riga.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Obsoleta
                        TableCell.Text = Riga.Prodotto & " - " & Riga.DescrizioneProdotto
                        TableCell.ToolTip = Riga.Prodotto & " - " & Riga.DescrizioneProdotto
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.CommentoEditoFuoriOfferta
                        TableCell.Text = Riga.DescrizioneProdotto
                        TableCell.ToolTip = Riga.DescrizioneProdotto
                End Select
                TableRow.Cells.Add(TableCell)

                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(25)
                If Me.ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(Me.ListaParametri("ABILITACONTOSTANDARD")) Then
                Else
                    TableCell.Attributes.Add("style", "display:none")
                End If
                ' TabellaRef is shared across iterations, so it is reset for every row. Otherwise
                ' one row's switch to vl_conti_coge would carry over to the next.
                TabellaRef = "an_contige"
                ' This row's own refresh flag, reftabconto_<Chiave>, forces vl_conti_coge for this
                ' row only.
                If (Request("reftabconto_" & Riga.Chiave) & "").Trim <> "" AndAlso (Request("reftabconto_" & Riga.Chiave) & "").Trim = "true" Then
                    TabellaRef = "vl_conti_coge"
                Else
                    Dim SottoConto As String = ""
                    Dim Valore As String = ""
                    ' Priority is header value (on bulk apply only), then this row's posted value,
                    ' then the value stored on the line. Every action posts the header fields, so
                    ' only the bulk-apply flag lets a non-empty header value override all rows.
                    ' For example, header "CC1", row posted "CC2" and stored "CC3" shows "CC1" on
                    ' bulk apply and "CC2" on any other postback.
                    If (Request("applicamodconta") & "").Trim = "true" AndAlso (Request("sitcontostd") & "").Trim <> "" Then
                        Valore = (Request("sitcontostd") & "").Trim
                    ElseIf (Request("sitcontostd_" & Riga.Chiave) & "").Trim <> "" Then
                        Valore = (Request("sitcontostd_" & Riga.Chiave) & "").Trim
                    ElseIf (Riga.ContoProdotto & "").Trim <> "" Then
                        Valore = (Riga.ContoProdotto & "").Trim
                    End If
                    ' Looks up the chosen account in an_contige; an empty result switches this
                    ' row's popup to vl_conti_coge, as in the header.
                    If (Valore & "").Trim <> "" Then
                        SottoConto = Utility.GetCodeValue(DBData, "an_contige", (Valore & "").Trim, "CODICE", "CODICE", True, Nothing, "", -1) & ""
                        If (SottoConto & "").Trim = "" Then
                            TabellaRef = "vl_conti_coge"
                        End If
                    End If
                End If
                ValueField = New PopUpRicerca.PopupRicerca(Me.Login, "GestContoStandard_" & Riga.Chiave, TabellaRef, Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
                ValueField.ClassiAggiuntive = "left"
                ValueField.CodeField = "CODICE"
                ValueField.DescriptionField = "DESCRIZIONE"
                ValueField.Width = Unit.Percentage(90)
                ' Uses the same priority as the lookup above, so the prefilled value and the table
                ' chosen for it always agree.
                If (Request("applicamodconta") & "").Trim = "true" AndAlso (Request("sitcontostd") & "").Trim <> "" Then
                    ValueField.Value = (Request("sitcontostd") & "").Trim
                ElseIf (Request("sitcontostd_" & Riga.Chiave) & "").Trim <> "" Then
                    ValueField.Value = (Request("sitcontostd_" & Riga.Chiave) & "").Trim
                ElseIf (Riga.ContoProdotto & "").Trim <> "" Then
                    ValueField.Value = (Riga.ContoProdotto & "").Trim
                End If
                TableCell.Controls.Add(ValueField)
                ButtonRefresh = New HtmlInputButton()
                ButtonRefresh.Attributes.Add("class", "ButtonRefresh")
                ButtonRefresh.Attributes.Add("title", Me.Language.Translate("visualizzatutticonti"))
                ' Per-row refresh posts reftabconto_<Chiave>=true. Like the header flag, it is not
                ' kept in Url, so it lasts for one re-render only.
                ButtonRefresh.Attributes.Add("onclick", "DeActivateActionKeyList('windowsistconta');DeActivateFunctionKeyList('toolwindowsistconta');AjaxExecute('" & Url & "&reftabconto_" & Riga.Chiave & "=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowsistconta');")
                TableCell.Controls.Add(ButtonRefresh)
                TableRow.Cells.Add(TableCell)

                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(25)
                If Me.ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(Me.ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                Else
                    TableCell.Attributes.Add("style", "display:none")
                End If
                ValueField = New PopUpRicerca.PopupRicerca(Me.Login, "GestCentroDiCosto_" & Riga.Chiave, "an_coan_ccost", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
                ValueField.CodeField = "CODICE"
                ValueField.DescriptionField = "DESCRIZIONE"
                ValueField.Width = Unit.Percentage(90)
                ' Header cost center wins only on bulk apply and only when it is non-empty.
                ' Otherwise the posted row value wins, then the value stored on the line; if all
                ' are empty, the popup stays blank.
                If (Request("applicamodconta") & "").Trim = "true" AndAlso (Request("sistcentrodicosto") & "").Trim <> "" Then
                    ValueField.Value = (Request("sistcentrodicosto") & "").Trim
                ElseIf (Request("sistccost_" & Riga.Chiave) & "").Trim <> "" Then
                    ValueField.Value = (Request("sistccost_" & Riga.Chiave) & "").Trim
                ElseIf (Riga.CentroDiCosto & "").Trim <> "" Then
                    ValueField.Value = (Riga.CentroDiCosto & "").Trim
                End If
                TableCell.Controls.Add(ValueField)
                TableRow.Cells.Add(TableCell)

                TableCell = New TableHeaderCell
                TableCell.Width = Unit.Percentage(25)
                If Me.ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(Me.ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                Else
                    TableCell.Attributes.Add("style", "display:none")
                End If
                ValueField = New PopUpRicerca.PopupRicerca(Me.Login, "GestVoceDiCosto_" & Riga.Chiave, "an_coan_vcost", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
                ValueField.CodeField = "CODICE"
                ValueField.DescriptionField = "DESCRIZIONE"
                ValueField.Width = Unit.Percentage(90)
                ' Same three-level priority for the cost item, read from sistvocedicosto,
                ' sistvcost_<Chiave> and the line's stored value.
                If (Request("applicamodconta") & "").Trim = "true" AndAlso (Request("sistvocedicosto") & "").Trim <> "" Then
                    ValueField.Value = (Request("sistvocedicosto") & "").Trim
                ElseIf (Request("sistvcost_" & Riga.Chiave) & "").Trim <> "" Then
                    ValueField.Value = (Request("sistvcost_" & Riga.Chiave) & "").Trim
                ElseIf (Riga.VoceDiCosto & "").Trim <> "" Then
                    ValueField.Value = (Riga.VoceDiCosto & "").Trim
                End If
                TableCell.Controls.Add(ValueField)
                TableRow.Cells.Add(TableCell)

                ' Empty cell that keeps the row aligned with the header's 5% button column.
                TableCell = New TableCell
                TableCell.Width = Unit.Percentage(5)
                TableCell.Text = " "
                TableRow.Cells.Add(TableCell)

                Tabella.Rows.Add(TableRow)
            Next
            Return Tabella
        Catch Errore As Exception
            Me.Utility.LogRecord(Errore, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-cell table holding the confirm button, which posts the current selections with
    ''' confermato=true. Its ID, ButtonConferma, is the one the Enter key is mapped to, so renaming
    ''' it breaks that shortcut.
    ''' </summary>
    Private Function GeneraWindowSistemaContabilita_Tabella_Footer(ByRef Url As String) As Table
        Try
            Dim Tabella As New Table()
            Tabella.CssClass = "WhiteTable"
            Dim TableRow As New TableRow
            Dim TableCell As New TableCell
            TableCell.HorizontalAlign = HorizontalAlign.Right
            Dim PulsanteConferma As New HtmlInputButton
            PulsanteConferma.ID = "ButtonConferma"
            PulsanteConferma.Attributes.Add("class", "ButtonBlue")
            PulsanteConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowsistconta');DeActivateFunctionKeyList('toolwindowsistconta');" & _
                                            "AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowsistconta');")
            PulsanteConferma.Value = Me.Language.Translate("conferma")
            TableCell.Controls.Add(PulsanteConferma)
            TableRow.Cells.Add(TableCell)

            Tabella.Rows.Add(TableRow)

            Return Tabella
        Catch Errore As Exception
            Me.Utility.LogRecord(Errore, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
