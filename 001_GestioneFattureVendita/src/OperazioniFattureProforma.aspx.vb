' Builds the pop-up window for inserting or editing one line of a proforma invoice, inside a user
' control. GeneraWindowRigaFatturaProforma opens an ODBC connection and takes the line type from
' the stored row when editing or from the request when inserting. It then hands the window to one
' of three table builders. GeneraWindowRigaFatturaProforma_Tabella_Intestazione renders the header
' with the line-type selector. Request values flow back into client-side AjaxExecute calls, so
' each goes through ParametroJs before being placed inside a single-quoted JavaScript string.
' Errors in either method are logged and swallowed.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns the request value encoded for a JavaScript string literal; appending an empty string
    ''' turns a missing parameter (Nothing) into "".
    ''' </summary>
    Private Function ParametroJs(ByVal nome As String) As String
        Return HttpUtility.JavaScriptStringEncode(Request(nome) & "")
    End Function

    ''' <summary>
    ''' Adds the line window, its keyboard managers, two placeholder DIVs and, when needed, the
    ''' price-list question to this control. One connection serves the row lookup and the table
    ''' builders, and it is closed both at the end and in Finally.
    ''' </summary>
    Private Sub GeneraWindowRigaFatturaProforma()
        Dim Connessione As New Odbc.OdbcConnection

        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()


            ' The id "windowrigafatturaproforma" is reused by the key-list calls, the keyboard
            ' manager and the AjaxExecute targets below, so they must stay in step.
            Dim Window As New WebWindow.WebWindow(Login, "windowrigafatturaproforma", True, Request("container2"))
            ' Only "inseriscirigaliberaproforma" gives the insert caption; any other action,
            ' including a missing one, shows the edit caption. Each Language lookup falls back to
            ' the key itself when no translation exists.
            If (Request("azione") & "") = "inseriscirigaliberaproforma" Then
                If Language.ContainsKey("inserisciriga") Then
                    Window.Title = Language.Item("inserisciriga")
                Else
                    Window.Title = "inserisciriga"
                End If
            Else
                If Language.ContainsKey("modificariga") Then
                    Window.Title = Language.Item("modificariga")
                Else
                    Window.Title = "modificariga"
                End If
            End If
            Window.Width = 1040
            Window.Height = 425

            ' Both flags start False and are handed to the classic builder; the question at the
            ' end of this method reads them afterwards.
            Dim MantieniPrezzoStorico As Boolean = False
            Dim MantieniQuantitaStorica As Boolean = False

            ' On insert this empty row is what the builders receive.
            Dim Rowfatturaproforma As New PWKernel.FunzioniFattureProforma.RigaFatturaProforma
            If (Request("azione") & "") = "modificarigaproforma" Then
                Rowfatturaproforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(Connessione, Request("chiaveriga"))
                ' A key of zero or less means the row was not found. The throw jumps to the Catch,
                ' so the window is never added and the logged message carries the requested key.
                If Rowfatturaproforma.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request("chiaveriga"))
                ' Types 1 and 5 share the classic layout, 2 and 3 the value-only layout, and 4 the
                ' descriptive one. Any other stored type adds no table, but the window is still
                ' shown.
                Select Case Rowfatturaproforma.TipoRiga
                    Case "1" : GeneraWindowRigaFatturaProformaClassica_Tabella(Connessione, Rowfatturaproforma, Window, MantieniPrezzoStorico, MantieniQuantitaStorica)
                    Case "5" : GeneraWindowRigaFatturaProformaClassica_Tabella(Connessione, Rowfatturaproforma, Window, MantieniPrezzoStorico, MantieniQuantitaStorica)
                    Case "2" : GeneraWindowRigaFatturaProformaSoloValore_Tabella(Connessione, Rowfatturaproforma, Window)
                    Case "3" : GeneraWindowRigaFatturaProformaSoloValore_Tabella(Connessione, Rowfatturaproforma, Window)
                    Case "4" : GeneraWindowRigaFatturaProformaDescrittiva_Tabella(Connessione, Rowfatturaproforma, Window)
                End Select
            Else
                ' On insert the type comes from the request, which the header dropdown's onchange
                ' supplies. With no type given, the classic layout is used, matching the
                ' dropdown's default "1".
                If (Request("tiporiga") & "") <> "" Then
                    Select Case Request("tiporiga")
                        Case 1 : GeneraWindowRigaFatturaProformaClassica_Tabella(Connessione, Rowfatturaproforma, Window, MantieniPrezzoStorico, MantieniQuantitaStorica)
                        Case 5 : GeneraWindowRigaFatturaProformaClassica_Tabella(Connessione, Rowfatturaproforma, Window, MantieniPrezzoStorico, MantieniQuantitaStorica)
                        Case 2 : GeneraWindowRigaFatturaProformaSoloValore_Tabella(Connessione, Rowfatturaproforma, Window)
                        Case 3 : GeneraWindowRigaFatturaProformaSoloValore_Tabella(Connessione, Rowfatturaproforma, Window)
                        Case 4 : GeneraWindowRigaFatturaProformaDescrittiva_Tabella(Connessione, Rowfatturaproforma, Window)
                    End Select
                Else
                    GeneraWindowRigaFatturaProformaClassica_Tabella(Connessione, Rowfatturaproforma, Window, MantieniPrezzoStorico, MantieniQuantitaStorica)
                End If
            End If

            Window.OnCloseWindow = "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');"
            ' Focus goes to the product search field, whose client id is built from this control's
            ' ClientID.
            Window.AttivaFocus = Me.ClientID & "_RicercaProdotto_Text"

            Me.Controls.Add(Window)


            'Keyboard manager
            Dim KeyboardActionWindow As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the confirm button. The action list is tied to the window and the
            ' function list to "toolwindowrigafatturaproforma", the two names OnCloseWindow
            ' deactivates.
            KeyboardActionWindow.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManagerActionWindow As New ControlliGrafici.KeyboardManager(Login, KeyboardActionWindow, "windowrigafatturaproforma")

            Me.Controls.Add(KeyboardManagerActionWindow)

            Dim KeyboardManagerToolWindow As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowrigafatturaproforma")
            Me.Controls.Add(KeyboardManagerToolWindow)

            Dim ContainerRigaFatturaProforma4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerRigaFatturaProforma4.ID = "Container4"
            Me.Controls.Add(ContainerRigaFatturaProforma4)

            Dim ContainerRigaFatturaProforma5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerRigaFatturaProforma5.ID = "Container5"
            Me.Controls.Add(ContainerRigaFatturaProforma5)

            ' Shown only on the "cambioqt" round trip when the historical price is kept but the
            ' historical quantity is not. For example, price True and quantity False shows it,
            ' while both True does not.
            If Request("confermato") = "cambioqt" AndAlso (MantieniPrezzoStorico AndAlso Not MantieniQuantitaStorica) Then
                'Mostriamo il question piazzazione
                Dim QuestionWindow As New WebWindow.QuestionWindow(Login, "WindowChiediRispettoListino")
                QuestionWindow.Width = 300
                QuestionWindow.Height = 200
                If Language.ContainsKey("riconducialistino") Then
                    QuestionWindow.Message = Language.Item("riconducialistino")
                Else
                    QuestionWindow.Message = "riconducialistino"
                End If
                ' Rebuilds the current submission as a query string; each value is
                ' JavaScript-encoded because the whole string ends up inside single quotes in
                ' ActionOnYes.
                Dim url1 As String = "app=" & ParametroJs("app")
                url1 &= "&page=" & ParametroJs("page")
                url1 &= "&azione=" & ParametroJs("azione")
                ' Answering Yes resends the same data marked cambioqtusalist, so the next request
                ' applies the price list instead of asking again.
                url1 &= "&confermato=cambioqtusalist"
                url1 &= "&chiaveriga=" & ParametroJs("chiaveriga")
                url1 &= "&quantita=" & ParametroJs("quantita")
                url1 &= "&dataconsegna=" & ParametroJs("dataconsegna")
                url1 &= "&prezzo=" & ParametroJs("prezzo")
                url1 &= "&sconto1=" & ParametroJs("sconto1")
                url1 &= "&sconto2=" & ParametroJs("sconto2")
                url1 &= "&sconto3=" & ParametroJs("sconto3")
                url1 &= "&sconto4=" & ParametroJs("sconto4")
                url1 &= "&sconto5=" & ParametroJs("sconto5")
                url1 &= "&sconto6=" & ParametroJs("sconto6")
                url1 &= "&sconto7=" & ParametroJs("sconto7")
                url1 &= "&sconto8=" & ParametroJs("sconto8")
                url1 &= "&sconto9=" & ParametroJs("sconto9")
                url1 &= "&scontonc=" & ParametroJs("scontonc")
                ' The literal is closed here so the browser runs encodeURIComponent on the
                ' references text, keeping characters such as & or = from splitting the query
                ' string. The trailing +' reopens the literal.
                url1 &= "&riferimenti='+encodeURIComponent('" & ParametroJs("riferimenti") & "')+'"
                url1 &= "&datariferimenti=" & ParametroJs("datariferimenti")
                url1 &= "&prodottoobsoleto=" & ParametroJs("prodottoobsoleto")

                ' & binds tighter than =, so the concatenation happens before the comparison. Note
                ' and its flag are resent only on insert, and the note is encoded twice on the
                ' client.
                If Request("azione") & "" = "inseriscirigaliberaproforma" Then
                    url1 &= "&riportanotasufattura=" & ParametroJs("riportanotasufattura")
                    url1 &= "&nota='+ escape(encodeURIComponent('" & ParametroJs("nota") & "')) +'"
                End If
                ' GeneraUrl is called the same way in both branches; the product key is appended
                ' only on insert, after GeneraUrl has processed the string.
                If (Request("azione") & "") = "modificarigaproforma" Then
                    GeneraUrl(url1, True, False, True)
                Else
                    GeneraUrl(url1, True, False, True)
                    url1 &= "&prodotto=" & ParametroJs("prodotto")
                End If
                ' Yes sends the rebuilt url by POST through AjaxExecute, with container2 and the
                ' line window id as targets.
                QuestionWindow.ActionOnYes = "AjaxExecute('" & url1 & "','" & ParametroJs("container2") & "','POST','windowrigafatturaproforma');"


                Me.Controls.Add(QuestionWindow)

            End If

            Connessione.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Covers the exception path, where the Close above was skipped and the connection may
            ' still be open.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Builds the top table of the line window: an icon and explanatory text, then the line type,
    ''' read-only when editing and a dropdown when inserting. Any exception is logged and the table
    ''' is not added, since it is attached only at the end.
    ''' </summary>
    Private Sub GeneraWindowRigaFatturaProforma_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef RigaFatturaProforma As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)

        Try

            Dim table As New System.Web.UI.WebControls.Table()
            table.CssClass = "WhiteTable"
            table.Width = Unit.Percentage(100)
            table.CellPadding = 3
            table.CellSpacing = 3


            '**********************************************************************************************************
            '*** Riga 1: Spiegazione
            '**********************************************************************************************************
            Dim riga As New System.Web.UI.WebControls.TableRow

            Dim cella As New System.Web.UI.WebControls.TableCell
            ' The icon cell spans both rows, so the second row needs a single cell, which sits
            ' under the explanation.
            cella.RowSpan = 2
            cella.Width = Unit.Pixel(60)
            Dim FattureVenditaIconDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            FattureVenditaIconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            cella.Controls.Add(FattureVenditaIconDiv)
            riga.Cells.Add(cella)


            cella = New System.Web.UI.WebControls.TableCell
            cella.CssClass = "BlueCell"
            cella.VerticalAlign = VerticalAlign.Top
            If Language.ContainsKey("spiegalistinoinmodifica") Then
                cella.Text = Language.Item("spiegalistinoinmodifica")
            Else
                cella.Text = "spiegalistinoinmodifica"
            End If
            riga.Cells.Add(cella)


            table.Rows.Add(riga)


            '**********************************************************************************************************
            '*** Riga 2: Tipo riga
            '**********************************************************************************************************
            riga = New System.Web.UI.WebControls.TableRow


            cella = New System.Web.UI.WebControls.TableCell
            cella.CssClass = "BlueCell"

            Dim tipolabel As New Label
            If Language.ContainsKey("tiporiga") Then
                tipolabel.Text = Language.Item("tiporiga")
            Else
                tipolabel.Text = "tiporiga"
            End If
            tipolabel.Text &= ": "
            cella.Controls.Add(tipolabel)

            tipolabel = New Label
            ' Trim tolerates surrounding spaces, unlike the untrimmed action comparisons in the
            ' caller.
            If (Request("azione") & "").Trim = "modificarigaproforma" Then

                ' Same type-to-label mapping as the caller's dispatch; an unknown type leaves the
                ' label empty.
                Select Case RigaFatturaProforma.TipoRiga

                    Case 1 : tipolabel.Text &= If(Language.ContainsKey("classica"), Language.Item("classica"), "classica")
                    Case 5 : tipolabel.Text &= If(Language.ContainsKey("classicalibera"), Language.Item("classicalibera"), "classicalibera")

                    Case 2 : tipolabel.Text &= If(Language.ContainsKey("solovalore"), Language.Item("solovalore"), "solovalore")
                    Case 3 : tipolabel.Text &= If(Language.ContainsKey("solovalorelibera"), Language.Item("solovalorelibera"), "solovalorelibera")
                    Case 4 : tipolabel.Text &= If(Language.ContainsKey("descrittiva"), Language.Item("descrittiva"), "descrittiva")

                End Select

            Else
                Dim drop As New System.Web.UI.WebControls.DropDownList()
                drop.ID = "DropTipoRiga"
                drop.CssClass = "InputWhite"
                drop.Items.Add(New System.Web.UI.WebControls.ListItem(If(Language.ContainsKey("classica"), Language.Item("classica"), "classica"), "1"))
                ' Types 5 and 3 are offered only when RIGHELIBERE exists and parses as True.
                ' Boolean.Parse throws on text other than true/false, ending the method through
                ' the Catch. E.g. "False" gives the list 1, 2, 4.
                If ListaParametri.ContainsKey("RIGHELIBERE") AndAlso Boolean.Parse(ListaParametri.Item("RIGHELIBERE")) Then
                    drop.Items.Add(New System.Web.UI.WebControls.ListItem(If(Language.ContainsKey("classicalibera"), Language.Item("classicalibera"), "classicalibera"), "5"))
                End If
                drop.Items.Add(New System.Web.UI.WebControls.ListItem(If(Language.ContainsKey("solovalore"), Language.Item("solovalore"), "solovalore"), "2"))
                If ListaParametri.ContainsKey("RIGHELIBERE") AndAlso Boolean.Parse(ListaParametri.Item("RIGHELIBERE")) Then
                    drop.Items.Add(New System.Web.UI.WebControls.ListItem(If(Language.ContainsKey("solovalorelibera"), Language.Item("solovalorelibera"), "solovalorelibera"), "3"))
                End If
                drop.Items.Add(New System.Web.UI.WebControls.ListItem(If(Language.ContainsKey("descrittiva"), Language.Item("descrittiva"), "descrittiva"), "4"))
                ' Reselects the requested type after the dropdown's own reload; the value must
                ' match one of the items added above.
                If (Request("tiporiga") & "") <> "" Then
                    drop.SelectedValue = (Request("tiporiga") & "")
                Else
                    drop.SelectedValue = "1"
                End If

                Dim url As String = "app=" & ParametroJs("app")
                url &= "&page=" & ParametroJs("page")
                url &= "&azione=" & ParametroJs("azione")
                ' The literal is closed so the browser inserts the dropdown's current value at the
                ' moment of change, then reopened.
                url &= "&tiporiga='+ $('" & Me.ClientID & "_DropTipoRiga').value +'"

                GeneraUrl(url, False, False, True)

                ' On change, the key lists are deactivated as on close, then the window is
                ' requested again with the new tiporiga, which the caller uses to pick the layout.
                drop.Attributes.Add("onchange", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');" &
                            "AjaxExecute('" & url & "','" & ParametroJs("container2") & "','POST','windowrigafatturaproforma');")
                tipolabel.Controls.Add(drop)
            End If

            cella.Controls.Add(tipolabel)


            riga.Cells.Add(cella)
            table.Rows.Add(riga)

            ' Added last, so a failure anywhere above leaves the window without this header.
            Window.Controls.Add(table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
