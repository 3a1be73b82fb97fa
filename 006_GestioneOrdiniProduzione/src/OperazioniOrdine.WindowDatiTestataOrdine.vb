' Builds the production-order header dialog for this user control, plus a small one-row total
' table. GeneraWindowDatiTestataOrdine sets up a web window whose title, height and close
' behaviour depend on the request's azione value (inserisciordine, modificaordine or copiaordine),
' then registers keyboard lists for it. It calls GeneraWindowDatiTestataOrdine_Tabella, which
' opens an ODBC connection and, for modify and copy, loads the existing order. That method then
' builds an update query string that mixes server-encoded request values with JavaScript fragments
' read from the form when the button is clicked. The same string feeds the body builder and the
' confirm button, whose AJAX post targets the container named by container2.
Option Explicit On
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports TelnoVan
Imports PWKernel
Imports ExcelMaker

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    'Variabile di utilita e classe di utilità comuni

    'Variabili per la lingua


    Private Shared Function CodificaParametro(ByVal Valore As String) As String
        ' A null input gives an empty string, so callers can append absent request values
        ' directly. Otherwise the value is percent-encoded, e.g. "a b&c" becomes "a%20b%26c", so
        ' it cannot add extra query parameters.
        If Valore Is Nothing Then Return ""
        Return Uri.EscapeDataString(Valore)
    End Function

    ''' <summary>
    ''' Builds a full-width, one-row table with the localized "totale" label at 80% and the amount
    ''' at 20%, right aligned. Any exception is logged and Nothing is returned, so callers must
    ''' check for it before adding the table.
    ''' </summary>
    Private Function GeneraWindowVisualizzaDifettosita_Tabella_Totale(ByVal Totale As Decimal) As Table
        Try
            Dim TableAppoggio As New Table
            TableAppoggio.Width = Unit.Percentage(100)
            TableAppoggio.CellPadding = 0
            TableAppoggio.CellSpacing = 0
            Dim RowAppoggio As New TableRow
            Dim CellAppoggio As New TableCell

            CellAppoggio.Width = Unit.Percentage(80)
            CellAppoggio.CssClass = "BoldBlueCell"
            ' Follows the pattern used throughout: when the language dictionary has no entry, the
            ' key itself is shown.
            If Language.ContainsKey("totale") Then
                CellAppoggio.Text = Language.Item("totale")
            Else
                CellAppoggio.Text = "totale"
            End If
            RowAppoggio.Cells.Add(CellAppoggio)

            CellAppoggio = New TableCell
            CellAppoggio.Width = Unit.Percentage(20)
            CellAppoggio.CssClass = "BoldCell"
            CellAppoggio.HorizontalAlign = HorizontalAlign.Right
            ' "N0" rounds to no decimals and adds the current culture's group separators, e.g.
            ' 1234.6 shows as 1,235 under an English culture.
            CellAppoggio.Text = Totale.ToString("N0")
            RowAppoggio.Cells.Add(CellAppoggio)

            TableAppoggio.Rows.Add(RowAppoggio)
            Return TableAppoggio

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '''''Gestione della Window per l'inserimento dei dati per l'ordine e del congiunto pannello di controllo nella parte bassa
    Private Sub GeneraWindowDatiTestataOrdine()
        ' Two empty placeholder divs are added before the window. If azione is missing or not one
        ' of the three known values, the window title stays unset.
        Try
            Dim DivAppoggio As HtmlControls.HtmlGenericControl
            DivAppoggio = New HtmlControls.HtmlGenericControl("DIV")
            DivAppoggio.ID = "Container4"
            Me.Controls.Add(DivAppoggio)

            DivAppoggio = New HtmlControls.HtmlGenericControl("DIV")
            DivAppoggio.ID = "Container5"
            Me.Controls.Add(DivAppoggio)

            ' The window is bound to the container named by container2 and is identified as
            ' "windowdatitestataordine", the same name the key lists and both click handlers use.
            Dim Window As New WebWindow.WebWindow(Login, "windowdatitestataordine", True, Request.Item("container2"))
            If (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "inserisciordine") Then
                If Language.ContainsKey("inserisciordine") Then
                    Window.Title = Language.Item("inserisciordine")
                Else
                    Window.Title = "inserisciordine"
                End If
            ElseIf (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "modificaordine") Then
                If Language.ContainsKey("modificaordine") Then
                    Window.Title = Language.Item("modificaordine")
                Else
                    Window.Title = "modificaordine"
                End If
            ElseIf (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "copiaordine") Then
                If Language.ContainsKey("copiaordine") Then
                    Window.Title = Language.Item("copiaordine")
                Else
                    Window.Title = "copiaordine"
                End If
            End If
            Window.Width = 700
            Window.Height = 235
            ' Copy shows extra checkboxes for choosing what to copy, so the base height of 235
            ' grows to 315.
            If (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "copiaordine") Then
                Window.Height += 80
            End If

            ' Only insert and copy get a close handler. Closing the window posts the
            ' sbloccacontatoreordine action for the same app and page into container2, after
            ' deactivating both key lists registered below.
            If (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "inserisciordine") OrElse
                (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "copiaordine") Then

                Dim UrlUpdate As String = "app=" & CodificaParametro(Request.Item("app"))
                UrlUpdate &= "&page=" & CodificaParametro(Request.Item("page"))
                UrlUpdate &= "&azione=sbloccacontatoreordine"
                GeneraUrl(UrlUpdate, False, False, False)

                ' container2 is JavaScript-escaped because it is embedded in a single-quoted
                ' string literal inside the handler.
                Window.OnCloseWindow = "DeActivateActionKeyList('windowdatitestataordine');" &
                    "DeActivateFunctionKeyList('toolwindowdatitestataordine');" &
                    "AjaxExecute('" & [UrlUpdate] & "','" &
                            HttpUtility.JavaScriptStringEncode(Request.Item("container2")) &
                            "','POST');"
            End If

            GeneraWindowDatiTestataOrdine_Tabella(Window)
            Me.Controls.Add(Window)

            ' Enter is bound to this control's ClientID plus "_ButtonConferma", which is built
            ' from the ID given to the confirm button below. Renaming either one breaks the
            ' shortcut.
            Dim KeyboardActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            KeyboardActionList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardList As New ControlliGrafici.KeyboardManager(Login, KeyboardActionList, "windowdatitestataordine")
            Me.Controls.Add(KeyboardList)

            ' Registers an empty function-key list under "toolwindowdatitestataordine", the name
            ' the close and confirm handlers deactivate.
            Dim KeyboardFunctionList As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowdatitestataordine")
            Me.Controls.Add(KeyboardFunctionList)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Opens its own ODBC connection to the company database for the body builder, and the Finally
    ''' block closes it on every path. On any failure, including a non-numeric chiaveordine or an
    ''' order that cannot be found, the error is only logged and the window is left without content.
    ''' </summary>
    Private Sub GeneraWindowDatiTestataOrdine_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim oConn As New OdbcConnection
        Try
            oConn.ConnectionString = Login.DBAziendaString
            oConn.Open()

            ' For insert the order stays a fresh object. Modify and copy replace it with the
            ' stored row, and a key of zero or less means the row was not found.
            Dim OrdineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            If (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "modificaordine") OrElse
                (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "copiaordine") Then
                OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(CInt(Request.Item("chiaveordine")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                If OrdineProduzione.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineProduzione")
                End If
            End If
            ' Server-side values are percent-encoded here. The finished string is later placed
            ' inside a single-quoted JavaScript literal, so each "'+ expr +'" fragment closes the
            ' literal, appends a value read from the page at click time, and reopens it.
            Dim UrlUpdate As String = "app=" & CodificaParametro(Request.Item("app"))
            UrlUpdate &= "&page=" & CodificaParametro(Request.Item("page"))
            UrlUpdate &= "&azione=" & CodificaParametro(Request.Item("azione"))
            UrlUpdate &= "&chiaveordine=" & CodificaParametro(Request.Item("chiaveordine"))
            UrlUpdate = UrlUpdate & "&chiavecomponente=" & CodificaParametro(Request.Item("chiavecomponente"))

            ' The production line stays editable for insert, for copy, and for modify only while
            ' QuantitaProdotta is 0. Otherwise the stored line and job are sent as fixed,
            ' validated values. Commessa is included only when MOSTRA_COMMESSA is set.
            If (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "inserisciordine") OrElse
                (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "copiaordine") OrElse
                (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "modificaordine" AndAlso OrdineProduzione.Chiave > 0 AndAlso OrdineProduzione.QuantitaProdotta = 0) Then
                UrlUpdate &= "&lineaproduzione='+ encodeURIComponent($('" & Me.ClientID() & "_RicercaLineaProduzione_Hidden').value)+'"
                If MOSTRA_COMMESSA Then
                    UrlUpdate &= "&commessa='+ encodeURIComponent($('" & Me.ClientID() & "_RicercaCommessa_Hidden').value)+'"
                End If
            Else
                UrlUpdate &= "&lineaproduzione=" & Utility.ValidateString(OrdineProduzione.LineaProduzione, TelnoVan.TelnoVan.MatchType.Codice)
                If MOSTRA_COMMESSA Then
                    UrlUpdate &= "&commessa=" & Utility.ValidateString(OrdineProduzione.CodiceCommessa, TelnoVan.TelnoVan.MatchType.Codice)
                End If
            End If

            ' Order number, date, product and warehouse are read from the form only on insert and
            ' copy. On modify, the warehouse is sent only while QuantitaVersata is 0 and is
            ' otherwise left out.
            If (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "inserisciordine") OrElse
                (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "copiaordine") Then
                UrlUpdate &= "&numeroordine='+ encodeURIComponent($('" & Me.ClientID() & "_TextNumeroOrdine').value)+'"
                ' The date is assembled client side as year, month and day padded to 4, 2 and 2
                ' digits. For example, month "3" and day "7" become "03" and "07", giving an
                ' eight-digit year-month-day value.
                UrlUpdate &= "&dataordine=' + PadLeftNumber($('" & Me.ClientID() & "_SelDataOrdine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID() & "_SelDataOrdine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID() & "_SelDataOrdine_Giorno').value, 2) +'"
                UrlUpdate &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID() & "_RicercaProdotto_Hidden').value)+'"
                UrlUpdate &= "&magazzino='+ encodeURIComponent($('" & Me.ClientID() & "_RicercaMagazzino_Hidden').value)+'"
            ElseIf OrdineProduzione.QuantitaVersata = 0 Then
                UrlUpdate &= "&magazzino='+ encodeURIComponent($('" & Me.ClientID() & "_RicercaMagazzino_Hidden').value)+'"
            End If

            UrlUpdate = UrlUpdate & "&quantita='+ encodeURIComponent($('" & Me.ClientID() & "_TextQuantita').value)+'"

            ' Each copy flag sends the checkbox's checked state, which encodes as the text true or
            ' false.
            If (Request.Item("azione") IsNot Nothing AndAlso Request.Item("azione").Trim = "copiaordine") Then
                UrlUpdate &= "&copiareferenza='+ encodeURIComponent($('" & Me.ClientID() & "_CheckCopiaRef').checked)+'"
                UrlUpdate &= "&copiaimballi='+ encodeURIComponent($('" & Me.ClientID() & "_CheckCopiaImb').checked)+'"
                UrlUpdate &= "&copianote='+ encodeURIComponent($('" & Me.ClientID() & "_CheckCopiaNote').checked)+'"
                UrlUpdate &= "&copiaallegati='+ encodeURIComponent($('" & Me.ClientID() & "_CheckCopiaAllegati').checked)+'"
                UrlUpdate &= "&copiafasi='+ encodeURIComponent($('" & Me.ClientID() & "_CheckCopiaFasi').checked)+'"
                UrlUpdate &= "&copiadistinta='+ encodeURIComponent($('" & Me.ClientID() & "_CheckCopiaDistinta').checked)+'"
            End If

            ' ordineorigine is forwarded only when it is non-blank.
            If (Request.Item("ordineorigine") IsNot Nothing AndAlso Request.Item("ordineorigine").Trim <> "") Then
                UrlUpdate &= "&ordineorigine=" & CodificaParametro(Request.Item("ordineorigine"))
            End If
            ' The requested delivery date is sent for every action and is built the same way as
            ' the order date.
            UrlUpdate = UrlUpdate & "&dataconsegnarichiesta='+ PadLeftNumber($('" & Me.ClientID() & "_SelDataConsegnaRichiesta_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID() & "_SelDataConsegnaRichiesta_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID() & "_SelDataConsegnaRichiesta_Giorno').value, 2) +'"


            GeneraUrl(UrlUpdate, True, False, False)

            GeneraWindowDatiTestataOrdine_Tabella_Intestazione(Window)

            'Creiamo la tabella generale
            Dim TableGenerale As New Table
            TableGenerale.CssClass = "PadTable"
            TableGenerale.Width = Unit.Percentage(100)

            Dim RowAppoggio As New TableRow
            Dim CellAppoggio As New TableCell
            CellAppoggio.CssClass = "PadCell"
            ' The body builder receives the open connection, the loaded or empty order, and the
            ' composed URL. It must return a table, because the button row is appended to it
            ' directly.
            Dim TableBody As Table = GeneraWindowDatiTestataOrdine_Tabella_Body(oConn, OrdineProduzione, UrlUpdate)

            Dim RowActionButtons As New TableRow
            Dim CellActionButtons As New TableCell
            ' The button cell spans four columns to match the body table's layout.
            CellActionButtons.ColumnSpan = 4
            CellActionButtons.HorizontalAlign = HorizontalAlign.Right

            '''''''BOTTONE Conferma''''''''''''BOTTONE PER L'INSERIMENTO O LA MODIFICA DELL'ORDINE''''''''''''
            Dim ButtonInserisci As New HtmlControls.HtmlInputButton()
            ButtonInserisci.ID = "ButtonConferma"
            ButtonInserisci.Attributes.Add("class", "ButtonBlue")
            ' Confirm deactivates both key lists and posts the composed URL with confermato=true
            ' added. Unlike the close handler, it also passes the window name to AjaxExecute.
            ButtonInserisci.Attributes.Add("onclick", "DeActivateActionKeyList('windowdatitestataordine');" &
                                            "DeActivateFunctionKeyList('toolwindowdatitestataordine');" &
                                                    "AjaxExecute('" & UrlUpdate & "&confermato=true','" &
                                                        HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowdatitestataordine');")
            If Language.ContainsKey("conferma") Then
                ButtonInserisci.Value = Language.Item("conferma")
            Else
                ButtonInserisci.Value = "conferma"
            End If
            CellActionButtons.Controls.Add(ButtonInserisci)
            RowActionButtons.Cells.Add(CellActionButtons)
            TableBody.Rows.Add(RowActionButtons)

            CellAppoggio.Controls.Add(TableBody)
            RowAppoggio.Cells.Add(CellAppoggio)
            TableGenerale.Rows.Add(RowAppoggio)
            Window.Controls.Add(TableGenerale)

            ' This closes the connection on the normal path. The Finally block handles exceptions
            ' and closes the connection only if it is still open.
            oConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If oConn.State <> ConnectionState.Closed Then
                oConn.Close()
            End If
        End Try
    End Sub

End Class
