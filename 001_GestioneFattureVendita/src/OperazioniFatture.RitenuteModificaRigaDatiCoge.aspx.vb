' Builds two pop-up windows and runs the database updates behind them, for invoice lines of a
' sales invoice. One path applies a withholding code to the lines chosen in the request and clears
' it from every other line of the same invoice, then updates the invoice header, all inside one
' transaction. The other path draws a form for one line's accounting fields (standard account,
' cost centre, cost item), checks the submitted values against the enabled parameters, and saves
' them in a transaction. All methods read their inputs from the request and use the shared Login,
' Language, ListaParametri and ListaFunzioni lookups, and each logs exceptions through
' Utility.LogRecord.
Imports System.Data.Odbc

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "SetPercentualeRitenuta"
    ''' <summary>
    ''' Adds the header strip of the withholding window: a 60-pixel icon cell and a title cell. Any
    ''' exception is logged and swallowed, so the window still opens, just without this header.
    ''' </summary>
    Private Sub GeneraWindowRitenute_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try
            Dim TableRiga As System.Web.UI.WebControls.Table
            Dim RowRiga As System.Web.UI.WebControls.TableRow
            Dim CellRiga As System.Web.UI.WebControls.TableCell
            Dim DivIcon As System.Web.UI.HtmlControls.HtmlGenericControl

            TableRiga = New System.Web.UI.WebControls.Table
            TableRiga.CssClass = "WhiteTable"
            TableRiga.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            TableRiga.CellPadding = 3
            TableRiga.CellSpacing = 0

            'RIGA 1

            RowRiga = New System.Web.UI.WebControls.TableRow

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Width = System.Web.UI.WebControls.Unit.Pixel(60)

            'Icona
            DivIcon = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv FattureVendita")
            CellRiga.Controls.Add(DivIcon)

            RowRiga.Cells.Add(CellRiga)

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.CssClass = "BlueCell"

            'DATI FATTURA
            If Language.ContainsKey("settaritenuta") Then
                CellRiga.Text = Language("settaritenuta")
            Else
                CellRiga.Text = "settaritenuta"
            End If

            RowRiga.Cells.Add(CellRiga)

            TableRiga.Rows.Add(RowRiga)
            Window.Controls.Add(TableRiga)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the withholding code from "codritenuta" to the lines listed in "chiavifatt" and
    ''' passes an empty code to every other line of the invoice in "chiavefattura". Then it updates
    ''' the invoice header and commits, and finally reports the result through VaiSchedaFattura with
    ''' an ok_ or er_ message key.
    ''' </summary>
    Private Sub SettaRitenutaSuRighe()
        Dim pDBConn As Odbc.OdbcConnection = New Odbc.OdbcConnection
        ' Two connections are opened: pDBConn only reads lines, while pDBConnTrans carries the
        ' transaction that every write goes through.
        Dim pDBConnTrans As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing

        Try
            pDBConn.ConnectionString = Login.DBAziendaString
            pDBConn.Open()

            pDBConnTrans.ConnectionString = Login.DBAziendaString
            pDBConnTrans.Open()

            ' Once the transaction is open, any exception below reaches the Catch with myTrans
            ' set, so all line and header writes are rolled back together.
            myTrans = pDBConnTrans.BeginTransaction

            Dim RigheAValorizzate As New ArrayList
            ' Appending "" turns a missing request value into an empty string before Trim. A
            ' non-numeric or empty key still makes CInt throw, and that ends in the error path.
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(pDBConn, CInt((Request("chiavefattura") & "").Trim), "")

            ' Without "chiavifatt", no line receives the code, and the loop below clears the
            ' withholding on every line of the invoice.
            If (Request("chiavifatt") & "").Trim <> "" Then
                ' Example: "12,15," splits into "12", "15" and "", and the empty piece is skipped
                ' by the next check.
                Dim ArrFatt() As String = Request("chiavifatt").Split(",")

                For Each ChiaveFatt As String In ArrFatt
                    If (ChiaveFatt & "").Trim <> "" Then
                        Dim DettaglioFattura As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(pDBConn, CInt(ChiaveFatt))
                        ' A non-positive Chiave means the line could not be loaded. The thrown
                        ' text carries the requested key so the log shows which line failed.
                        If DettaglioFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_" & ChiaveFatt)
                        ' The same trimmed "codritenuta" value is applied to every selected line.
                        If Not FunzioniFattureVendita.ImpostaRitenutaSuRigaFatt(pDBConnTrans, myTrans, DettaglioFattura, (Request("codritenuta") & "").Trim) Then Throw New Exception("er_ImpostaRitenutaSuRigaFatt_" & DettaglioFattura.Chiave)

                        ' Records the key that was just set so the clearing loop leaves this line
                        ' alone.
                        RigheAValorizzate.Add(DettaglioFattura.Chiave)
                    End If
                Next
            End If

            For Each singolariga As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                If Not RigheAValorizzate.Contains(singolariga.Chiave) Then
                    If Not FunzioniFattureVendita.ImpostaRitenutaSuRigaFatt(pDBConnTrans, myTrans, singolariga, "") Then Throw New Exception("er_ImpostaRitenutaSuRigaFatt_" & singolariga.Chiave)
                End If
            Next

            ' The header update runs last so that it sees every line change already made in the
            ' same transaction. It receives both the transactional and the reading connection.
            If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(pDBConnTrans, myTrans, pDBConn, CInt((Request("chiavefattura") & "").Trim), , "settaritenuta", True, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & (Request("chiavefattura") & "").Trim)

            ' Commit happens only after every line and the header have succeeded. A single failure
            ' throws before this point and nothing is kept.
            myTrans.Commit()

            pDBConnTrans.Close()

            pDBConn.Close()

            VaiSchedaFattura("ok_modificarigafattura")
        Catch ex As Exception
            ' If the failure happened before BeginTransaction (for example, a connection that
            ' would not open), myTrans is still Nothing and no rollback is attempted.
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then
                myTrans.Rollback()
            End If

            VaiSchedaFattura("er_modificarigafattura")
        Finally
            ' Closes whichever connection is still open after an early failure; the success path
            ' has already closed both.
            If pDBConnTrans.State <> ConnectionState.Closed Then pDBConnTrans.Close()
            If pDBConn.State <> ConnectionState.Closed Then pDBConn.Close()
        End Try
    End Sub
#End Region

#Region "Modifica dati coge riga fattura"
    ''' <summary>
    ''' Builds the accounting-data window in the container named by "container2". It fills the
    ''' window with the form and adds keyboard handlers plus the two DIVs that the search pop-ups
    ''' render into.
    ''' </summary>
    Private Sub GeneraWindowModificaRigaDatiCoge()
        Try
            ' The window name "windowdaticoge" must match the name used by the key lists, the
            ' close script and the AjaxExecute calls built in the form, so that they all address
            ' this window.
            Dim Window As New WebWindow.WebWindow(Login, "windowdaticoge", True, Request("container2"))

            If (Language.ContainsKey("modificadaticoge")) Then
                Window.Title = Language("modificadaticoge")
            Else
                Window.Title = "modificadaticoge"
            End If

            Window.Width = 430
            Window.Height = 240

            GeneraWindowModificaRigaDatiCoge_Tabella(Window)

            ' On close, the script switches off the two key lists that the KeyboardManagers below
            ' register under the same names.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowdaticoge');DeActivateFunctionKeyList('toolwindowdaticoge');"

            Me.Controls.Add(Window)

            Dim KeyboardListAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Enter key targets the control's ClientID plus "_ButtonConferma", the id given to
            ' the confirm button in the form. Renaming either one breaks Enter-to-confirm.
            KeyboardListAction.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim Keyboard1 As New ControlliGrafici.KeyboardManager(Login, KeyboardListAction, "windowdaticoge")
            Me.Controls.Add(Keyboard1)

            ' The second manager registers an empty function-key list under "toolwindowdaticoge",
            ' the name the close and button scripts deactivate.
            Dim Keyboard2 As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowdaticoge")
            Me.Controls.Add(Keyboard2)

            ' The search pop-ups receive Me.ClientID & "_Container4" and "_Container5" as their
            ' target ids, so these IDs must stay in step with the ones passed to each
            ' PopupRicerca.
            Dim ContainerPopupRicerca1 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerPopupRicerca1.ID = "Container4"
            Me.Controls.Add(ContainerPopupRicerca1)

            Dim ContainerPopupRicerca2 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerPopupRicerca2.ID = "Container5"
            Me.Controls.Add(ContainerPopupRicerca2)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the explanatory header above the accounting form: an icon cell and a translated
    ''' description cell.
    ''' </summary>
    Private Sub GeneraWindowModificaRigaDatiCoge_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try
            Dim TableRiga As System.Web.UI.WebControls.Table
            Dim RowRiga As System.Web.UI.WebControls.TableRow
            Dim CellRiga As System.Web.UI.WebControls.TableCell
            Dim DivIcon As System.Web.UI.HtmlControls.HtmlGenericControl

            TableRiga = New System.Web.UI.WebControls.Table
            TableRiga.CssClass = "WhiteTable"
            TableRiga.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            TableRiga.CellPadding = 3
            TableRiga.CellSpacing = 3

            'RIGA 1

            RowRiga = New System.Web.UI.WebControls.TableRow

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Width = System.Web.UI.WebControls.Unit.Pixel(60)

            'Icona
            DivIcon = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv FattureVendita")
            CellRiga.Controls.Add(DivIcon)

            RowRiga.Cells.Add(CellRiga)

            CellRiga = New System.Web.UI.WebControls.TableCell

            'DATI FATTURA
            If Language.ContainsKey("spiegazionemodificadaticoge") Then
                CellRiga.Text = Language("spiegazionemodificadaticoge")
            Else
                CellRiga.Text = "spiegazionemodificadaticoge"
            End If

            RowRiga.Cells.Add(CellRiga)

            TableRiga.Rows.Add(RowRiga)
            Window.Controls.Add(TableRiga)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
    ''' <summary>
    ''' Builds the form for the line given by "chiaveriga". Each search field shows the value from
    ''' the request when one was posted back, or otherwise the value stored on the line. Two buttons
    ''' re-post the same Url: one lists all accounts, the other confirms. Errors are logged and
    ''' leave the window without the form body.
    ''' </summary>
    Private Sub GeneraWindowModificaRigaDatiCoge_Tabella(ByRef Window As WebWindow.WebWindow)

        Dim pDBConn As OdbcConnection = New OdbcConnection

        Try
            Dim ButtonRefresh As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
            Dim PopupRicerca As PopUpRicerca.PopupRicerca = Nothing
            Dim TextRicerca As System.Web.UI.WebControls.TextBox = Nothing

            pDBConn.ConnectionString = Login.DBAziendaString
            pDBConn.Open()

            GeneraWindowModificaRigaDatiCoge_Tabella_Intestazione(Window)

            ' Loading the line comes before any value is used, because a failed load throws and
            ' stops the form from being built at all.
            Dim DettaglioFattura As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(pDBConn, CInt((Request("chiaveriga") & "").Trim))
            If DettaglioFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_" & (Request("chiaveriga") & "").Trim)

            'Recupero i dati da visualizzare e le chiavi dei campi valorizzate elle precedenti chiamate
            'per cui, se non vengono passati, i dati della ricerca rimangono quelli precedenti
            Dim ValoreRichiestoCDCosto As String = ""
            Dim ValoreRichiestoVoceCosto As String = ""
            Dim ValoreRichiestoContoStandard As String = ""

            ' Example: on the first opening the request has no "centrodicosto", so the line's
            ' stored CentroDiCosto is shown. After a refresh, the posted value wins even if it
            ' differs from the stored one.
            If (Request("centrodicosto") & "").Trim <> "" Then
                ValoreRichiestoCDCosto = (Request("centrodicosto") & "").Trim
            Else
                ValoreRichiestoCDCosto = (DettaglioFattura.CentroDiCosto & "").Trim
            End If

            If (Request("vocedicosto") & "").Trim <> "" Then
                ValoreRichiestoVoceCosto = (Request("vocedicosto") & "").Trim
            Else
                ValoreRichiestoVoceCosto = (DettaglioFattura.VoceDiCosto & "").Trim
            End If

            If (Request("contostandard") & "").Trim <> "" Then
                ValoreRichiestoContoStandard = (Request("contostandard") & "").Trim
            Else
                ValoreRichiestoContoStandard = (DettaglioFattura.ContoProdotto & "").Trim
            End If

            ' Values from the request are made safe for embedding inside the single-quoted
            ' JavaScript string that AjaxExecute receives.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&chiaveriga=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
            ' These fragments close the JavaScript string, append the current hidden value of each
            ' search pop-up when the button is clicked, and then reopen the string. The ids are
            ' the pop-up IDs below plus "_Hidden".
            Url &= "&centrodicosto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCentroDiCosto_Hidden').value)+'"
            Url &= "&vocedicosto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaVoceDiCosto_Hidden').value)+'"
            Url &= "&contostandard='+ encodeURIComponent($('" & Me.ClientID & "_RicercaContoStandard_Hidden').value)+'"

            'Non devono essere eseguiti né l'OnChange associato al campo, né la funzione javascript associata al campo
            GeneraUrl(Url, False, False, True)

            Dim TablePadRiga As System.Web.UI.WebControls.Table
            Dim RowPadRiga As System.Web.UI.WebControls.TableRow
            Dim CellPadRiga As System.Web.UI.WebControls.TableCell

            TablePadRiga = New System.Web.UI.WebControls.Table
            TablePadRiga.CssClass = "PadTable"
            TablePadRiga.Width = System.Web.UI.WebControls.Unit.Percentage(100)

            RowPadRiga = New System.Web.UI.WebControls.TableRow
            CellPadRiga = New System.Web.UI.WebControls.TableCell
            CellPadRiga.CssClass = "PadCell"

            'TABELLA RIGA
            Dim TableRiga As System.Web.UI.WebControls.Table
            Dim RowRiga As System.Web.UI.WebControls.TableRow
            Dim CellRiga As System.Web.UI.WebControls.TableCell

            TableRiga = New System.Web.UI.WebControls.Table
            TableRiga.CssClass = "WhiteTable"
            TableRiga.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            TableRiga.CellPadding = 1
            TableRiga.CellSpacing = 1


            ''RIGA DESCRIZIONE PRODOTTO
            RowRiga = New System.Web.UI.WebControls.TableRow

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Width = System.Web.UI.WebControls.Unit.Percentage(25)

            CellRiga.CssClass = "BlueCell"

            If Language.ContainsKey("prodotto") Then
                CellRiga.Text = Language("prodotto")
            Else
                CellRiga.Text = "prodotto"
            End If

            RowRiga.Cells.Add(CellRiga)

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Width = System.Web.UI.WebControls.Unit.Percentage(75)
            ' Product lines show code and description. Free-text lines show only the description.
            ' Any other line type leaves the cell empty.
            If DettaglioFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotti_cliente OrElse DettaglioFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotti_generico Then
                CellRiga.Text = DettaglioFattura.Prodotto & " - " & DettaglioFattura.DescrizioneProdotto
            ElseIf DettaglioFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Voci_libere_senza_totale OrElse DettaglioFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Voci_libere_senza_totale_e_riferimentoinoradavanzamento Then
                CellRiga.Text = DettaglioFattura.DescrizioneProdotto
            End If
            RowRiga.Cells.Add(CellRiga)

            TableRiga.Rows.Add(RowRiga)


            'RIGA RICERCA CONTO STANDARD
            RowRiga = New System.Web.UI.WebControls.TableRow

            ' Empty full-width row used as spacing before the search fields.
            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            CellRiga.Text = "&nbsp;"
            CellRiga.ColumnSpan = 2
            RowRiga.Cells.Add(CellRiga)

            TableRiga.Rows.Add(RowRiga)

            RowRiga = New System.Web.UI.WebControls.TableRow

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Width = System.Web.UI.WebControls.Unit.Percentage(25)

            CellRiga.CssClass = "BlueCell"
            ' The empty Then branch is deliberate: only a false or missing parameter hides the
            ' label. Boolean.Parse throws on text that is not True or False, which sends control
            ' to the Catch and leaves the form unbuilt.
            If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
            Else
                CellRiga.Visible = False
            End If

            If Language.ContainsKey("contostandard") Then
                CellRiga.ToolTip = Language("contostandard")
            Else
                CellRiga.ToolTip = "contostandard"
            End If

            If Language.ContainsKey("contostd") Then
                CellRiga.Text = Language("contostd")
            Else
                CellRiga.Text = "contostd"
            End If

            RowRiga.Cells.Add(CellRiga)

            CellRiga = New System.Web.UI.WebControls.TableCell
            ' The value cell is hidden with display:none rather than Visible=False. This keeps the
            ' pop-up's hidden field in the page, so the Url expressions that read it still find an
            ' element.
            If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
            Else
                CellRiga.Attributes.Add("style", "display:none")
            End If

            ' By default the account search uses "an_contige"; it switches to "vl_conti_coge" in
            ' the two cases below.
            Dim IdTabellaRicercaContoStd As String = "an_contige"
            ' Only the exact lowercase text "true", as sent by the refresh button, switches the
            ' table.
            If (Request("ricalcolatabellaconto") & "").Trim <> "" AndAlso (Request("ricalcolatabellaconto") & "").Trim = "true" Then
                IdTabellaRicercaContoStd = "vl_conti_coge"
            Else
                ' Example: the line holds an account code that GetCodeValue does not find in
                ' "an_contige". The search then uses "vl_conti_coge", so the current value can
                ' still be shown.
                If (ValoreRichiestoContoStandard & "").Trim <> "" Then
                    Dim StringCodeValue As String = Utility.GetCodeValue(pDBConn, "an_contige", (ValoreRichiestoContoStandard & "").Trim) & ""
                    If (StringCodeValue & "").Trim = "" Then
                        IdTabellaRicercaContoStd = "vl_conti_coge"
                    End If
                End If
            End If

            ' The pop-up ID "RicercaContoStandard" defines the hidden field id that the Url reads.
            PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaContoStandard", IdTabellaRicercaContoStd, Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False)
            PopupRicerca.ClassiAggiuntive = "left"
            PopupRicerca.CodeField = "CODICE"
            PopupRicerca.DescriptionField = "DESCRIZIONE"
            PopupRicerca.Width = Web.UI.WebControls.Unit.Percentage(98)
            ' An empty value leaves the pop-up with its own default rather than setting an empty
            ' string.
            If (ValoreRichiestoContoStandard & "").Trim <> "" Then
                PopupRicerca.Value = ValoreRichiestoContoStandard
            End If

            ' Editing is allowed only when the MODIFICACOGERIGA function is present and parses as
            ' true; otherwise the fields are shown read-only.
            If ListaFunzioni.ContainsKey("MODIFICACOGERIGA") AndAlso Boolean.Parse(ListaFunzioni("MODIFICACOGERIGA")) Then
                PopupRicerca.Enable = True
            Else
                PopupRicerca.Enable = False
            End If

            CellRiga.Controls.Add(PopupRicerca)

            ButtonRefresh = New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonRefresh.Attributes.Add("class", "ButtonRefresh")
            If Language.ContainsKey("visualizzatutticonti") Then
                ButtonRefresh.Attributes.Add("title", Language("visualizzatutticonti"))
            Else
                ButtonRefresh.Attributes.Add("title", "visualizzatutticonti")
            End If
            ' Here the Url does not yet contain "confermato=true", so this button reloads the
            ' window with the current selections and "ricalcolatabellaconto=true" without
            ' confirming anything.
            ButtonRefresh.Attributes.Add("onclick", "DeActivateActionKeyList('windowdaticoge');DeActivateFunctionKeyList('toolwindowdaticoge');AjaxExecute('" & Url & "&ricalcolatabellaconto=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowdaticoge');")
            CellRiga.Controls.Add(ButtonRefresh)

            RowRiga.Cells.Add(CellRiga)

            TableRiga.Rows.Add(RowRiga)


            'RIGA RICERCA CENTRO DI COSTO
            RowRiga = New System.Web.UI.WebControls.TableRow

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Width = System.Web.UI.WebControls.Unit.Percentage(25)
            ' Cost centre and cost item share the ABILITAVOCE_CENTRODICOSTO parameter, so both are
            ' shown or hidden together.
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                CellRiga.Visible = False
            End If

            If Language.ContainsKey("centrodicosto") Then
                CellRiga.ToolTip = Language("centrodicosto")
            Else
                CellRiga.ToolTip = "centrodicosto"
            End If

            If Language.ContainsKey("cdicosto") Then
                CellRiga.Text = Language("cdicosto")
            Else
                CellRiga.Text = "cdicosto"
            End If

            CellRiga.CssClass = "BlueCell"
            CellRiga.VerticalAlign = Web.UI.WebControls.VerticalAlign.Bottom
            RowRiga.Cells.Add(CellRiga)

            CellRiga = New System.Web.UI.WebControls.TableCell
            ' display:none is used here for the same reason as for the account: the hidden field
            ' read by the Url must stay in the page.
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                CellRiga.Attributes.Add("style", "display:none")
            End If

            ' The table names for the cost centre and cost item searches are fixed, unlike the
            ' account search.
            PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaCentroDiCosto", "an_coan_ccost", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False)
            PopupRicerca.CodeField = "CODICE"
            PopupRicerca.DescriptionField = "DESCRIZIONE"
            PopupRicerca.Width = Web.UI.WebControls.Unit.Percentage(98)
            If (ValoreRichiestoCDCosto & "").Trim <> "" Then
                PopupRicerca.Value = ValoreRichiestoCDCosto
            End If

            If ListaFunzioni.ContainsKey("MODIFICACOGERIGA") AndAlso Boolean.Parse(ListaFunzioni("MODIFICACOGERIGA")) Then
                PopupRicerca.Enable = True
            Else
                PopupRicerca.Enable = False
            End If

            CellRiga.Controls.Add(PopupRicerca)

            RowRiga.Cells.Add(CellRiga)

            TableRiga.Rows.Add(RowRiga)

            'RIGA RICERCA VOCE DI COSTO
            RowRiga = New System.Web.UI.WebControls.TableRow

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Width = System.Web.UI.WebControls.Unit.Percentage(25)
            If Language.ContainsKey("vocedicosto") Then
                CellRiga.Text = Language("vocedicosto")
            Else
                CellRiga.Text = "vocedicosto"
            End If

            ' Visibility of the label is decided after its text is set, so the text is assigned
            ' even when the cell will not render.
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                CellRiga.Visible = False
            End If

            CellRiga.CssClass = "BlueCell"
            RowRiga.Cells.Add(CellRiga)

            CellRiga = New System.Web.UI.WebControls.TableCell
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
            Else
                CellRiga.Attributes.Add("style", "display:none")
            End If

            PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaVoceDiCosto", "an_coan_vcost", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False)
            PopupRicerca.CodeField = "CODICE"
            PopupRicerca.DescriptionField = "DESCRIZIONE"
            PopupRicerca.Width = Web.UI.WebControls.Unit.Percentage(98)
            PopupRicerca.FiltraDitta = False
            If (ValoreRichiestoVoceCosto & "").Trim <> "" Then
                PopupRicerca.Value = ValoreRichiestoVoceCosto
            End If

            If ListaFunzioni.ContainsKey("MODIFICACOGERIGA") AndAlso Boolean.Parse(ListaFunzioni("MODIFICACOGERIGA")) Then
                PopupRicerca.Enable = True
            Else
                PopupRicerca.Enable = False
            End If

            CellRiga.Controls.Add(PopupRicerca)

            RowRiga.Cells.Add(CellRiga)

            TableRiga.Rows.Add(RowRiga)


            'ACCAPO
            RowRiga = New System.Web.UI.WebControls.TableRow
            ' Empty spacer row before the confirm button.
            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.Text = ""
            CellRiga.ColumnSpan = 2
            RowRiga.Cells.Add(CellRiga)
            TableRiga.Rows.Add(RowRiga)

            'CONFERMA
            RowRiga = New System.Web.UI.WebControls.TableRow

            CellRiga = New System.Web.UI.WebControls.TableCell
            CellRiga.ColumnSpan = 2
            CellRiga.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right

            ButtonRefresh = New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonRefresh.ID = "ButtonConferma"
            ButtonRefresh.Attributes.Add("class", "ButtonBlue")
            ' Appended only after the refresh button has already captured the Url, so only the
            ' confirm button sends "confermato=true".
            Url &= "&confermato=true"
            ' The confirm button re-posts the pending values with "confermato=true" into the same
            ' container and window. Its ID is the target of the Enter key.
            ButtonRefresh.Attributes.Add("onclick", "DeActivateActionKeyList('windowdaticoge');DeActivateFunctionKeyList('toolwindowdaticoge');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowdaticoge');")
            If (Language.ContainsKey("conferma")) Then
                ButtonRefresh.Value = Language("conferma")
            Else
                ButtonRefresh.Value = "conferma"
            End If
            CellRiga.Controls.Add(ButtonRefresh)

            RowRiga.Cells.Add(CellRiga)
            TableRiga.Rows.Add(RowRiga)

            CellPadRiga.Controls.Add(TableRiga)
            RowPadRiga.Cells.Add(CellPadRiga)
            TablePadRiga.Rows.Add(RowPadRiga)
            Window.Controls.Add(TablePadRiga)

            ' The connection is needed only while the line and the account lookup are read. The
            ' Finally block covers the exits caused by exceptions.
            pDBConn.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If pDBConn.State <> ConnectionState.Closed Then pDBConn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty string when the posted values are acceptable; otherwise it returns a
    ''' message key for the first missing field. Example: with both parameters enabled and every
    ''' field empty, the result is "at_centrodicosto", because the cost centre is checked first.
    ''' </summary>
    Private Function ControllaDatiModificaRigaDatiCoge() As String
        Try
            ' A field is required only when its parameter is present and true. With both
            ' parameters missing or false, any input passes.
            If ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                If (Request("centrodicosto") & "").Trim = "" Then
                    Return "at_centrodicosto"
                End If
                If (Request("vocedicosto") & "").Trim = "" Then
                    Return "at_vocedicosto"
                End If
            End If
            ' The standard account is checked after the cost centre and cost item, so its message
            ' appears only once those two are filled.
            If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
                If (Request("contostandard") & "").Trim = "" Then
                    Return "at_contostandard"
                End If
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A parameter that Boolean.Parse cannot read ends here, and the caller receives an
            ' error key instead of a missing-field key.
            Return "er_ControllaDatiInserisciRigaFattura"
        End Try
    End Function
    ''' <summary>
    ''' Saves the posted account, cost centre and cost item for the line in "chiaveriga" in a single
    ''' transaction. It then reports ok_modificacogeriga or er_modificacogeriga through
    ''' VaiSchedaFattura.
    ''' </summary>
    Private Sub ModificaRigaDatiCoge()

        Dim pDBConn As OdbcConnection = New Odbc.OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing

        Try
            pDBConn.ConnectionString = Login.DBAziendaString
            pDBConn.Open()

            ' Unlike SettaRitenutaSuRighe, there is only one write and no separate reads, so one
            ' connection holds the transaction.
            myTrans = pDBConn.BeginTransaction

            ' Values are passed trimmed and as posted, so a field that was not sent arrives as an
            ' empty string.
            If Not FunzioniFattureVendita.ModificaRigaFatturaVenditaDatiCoge(pDBConn, myTrans, CInt(Request("chiaveriga")), (Request("contostandard") & "").Trim, (Request("centrodicosto") & "").Trim, (Request("vocedicosto") & "").Trim) Then Throw New Exception("er_ModificaRigaFatturaVenditaCoge_" & Request("chiaveriga"))

            ' The connection is closed only after the commit. The Finally block closes it when an
            ' exception skips this path.
            myTrans.Commit()

            pDBConn.Close()

            VaiSchedaFattura("ok_modificacogeriga")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then
                myTrans.Rollback()
            End If
            ' The rollback runs only if BeginTransaction was reached; an earlier failure goes
            ' straight to the error message.
            VaiSchedaFattura("er_modificacogeriga")
        Finally
            If pDBConn.State <> ConnectionState.Closed Then pDBConn.Close()
        End Try

    End Sub
#End Region

End Class
