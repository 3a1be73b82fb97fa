' Builds and handles order-operation windows in this user control: a dialog for re-entering the
' deposited quantity of an hours record, the save routine that rewrites that record inside a
' transaction, an update of one order bill-of-materials component, and the shell of an
' add-component window. Before the dialog shows anything beyond its header, the phase from
' chiavefase and its order must exist, and exactly one deposit must be linked to the record. For
' traceable products the output lot and its stock must also exist. Its confirm button posts
' through AjaxExecute, and the typed quantity is appended in the browser. Each routine opens its
' own ODBC connection from Login.DBAziendaString, logs exceptions through Utility.LogRecord, and
' closes connections in Finally.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ControlliGrafici
Imports System.Web

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione Variabili"

#End Region

#Region "Window Modifica Movimenta Quantita"

    ''' <summary>
    ''' Builds the quantity-edit dialog body into Window. The header strip is added first, so when
    ''' any lookup below throws, the Catch only logs and the window keeps just that header, with no
    ''' input box or confirm button.
    ''' </summary>
    Private Sub GeneraWindowModificaMovimentaQuantita_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Connessione As New OdbcConnection

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            GeneraWindowModificaMovimentaQuantita_Tabella_Intestazione(Window)

            Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Connessione, Request.Item("chiaverilevazione"))
            ' The hours record counts as found only if it carries a positive phase key. Throwing
            ' here skips straight to the Catch, so no controls table is added.
            If Not RilevazioneOre.ChiaveFase > 0 Then Throw New Exception("er_RecuperaRilevazioneOre")
            ' The phase is looked up from the chiavefase request item, separately from the hours
            ' record's own phase key.
            Dim FaseProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione, Request.Item("chiavefase"))
            If Not FaseProduzione.Chiave > 0 Then Throw New Exception("er_RecuperaFasediProduzione")
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, FaseProduzione.ChiaveOrdine)
            If Not OrdineProduzione.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
            ' Quality parameters are read by the phase's product code. When none exist or
            ' traceability is off, the lot checks are skipped and both lot objects stay as new
            ' empty instances.
            Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Connessione, FaseProduzione.CodiceProdotto)
            Dim TestaLotto As New PWKernel.FunzioniControlloQualita.TestataLotto
            Dim GiacenzaLotto As New PWKernel.FunzioniControlloQualita.GiacenzaLotto

            If ParametriControlloQualita.Chiave > 0 AndAlso ParametriControlloQualita.Tracciabilita = True Then

                ' For traceable products the output lot is found by the order's product code and
                ' order number. Its stock row must exist in the phase's MagazzinoVersamento
                ' warehouse; otherwise the dialog is not built.
                TestaLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(Connessione, OrdineProduzione.CodiceProdotto, PWKernel.FunzioniControlloQualita.TipoLotto.InUscita, OrdineProduzione.NumeroOrdine)
                If TestaLotto.Chiave <= 0 Then Throw New Exception("er_TestatLottoProduz")

                GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(Connessione, TestaLotto.Chiave, FaseProduzione.MagazzinoVersamento)
                If GiacenzaLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino")

            End If

            ' Exactly one deposit must be linked to the hours record. Zero or several both abort,
            ' because the dialog shows a single deposited quantity taken from item 0.
            Dim Versamenti As ArrayList = FunzioniOrdiniProduzione.RecuperaVersamentiRilevazioneOre(Connessione, RilevazioneOre.Chiave)
            If Versamenti.Count <> 1 Then Throw New Exception("er_RecuperaVersamentiRilevazioneOre")
            Dim VersamentoProduzione As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione = DirectCast(Versamenti.Item(0), PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione)
            If Not VersamentoProduzione.Chiave > 0 Then Throw New Exception("er_VersamentoProduzione")

            'Creazione Tabella Controlli
            Dim TableControlli As New Table
            ' The layout has four columns, so every full-width row below uses ColumnSpan 4 to line
            ' up with the label, caption, value and filler cells.
            TableControlli.CssClass = "InTable"
            TableControlli.Width = Unit.Percentage(100)
            TableControlli.CellPadding = 1
            TableControlli.CellSpacing = 0

            Dim RowResult As TableRow

            'Riga Intestazione
            RowResult = New TableRow
            RowResult.CssClass = "HeaderRow"

            Dim CellResult As New TableHeaderCell
            CellResult.ColumnSpan = 4
            ' Like every label in these windows, a missing translation key falls back to showing
            ' the key itself.
            If Language.ContainsKey("datiordine") Then
                CellResult.Text = Language.Item("datiordine")
            Else
                CellResult.Text = "datiordine"
            End If
            RowResult.Cells.Add(CellResult)
            TableControlli.Rows.Add(RowResult)

            'Versamenti Fatti prima
            RowResult = New TableRow

            CellResult = New TableCell
            CellResult.ColumnSpan = 4
            CellResult.CssClass = "BlueCell"
            If Language.ContainsKey("versamentieffettuati") Then
                CellResult.Text = Language.Item("versamentieffettuati")
            Else
                CellResult.Text = "versamentieffettuati"
            End If
            RowResult.Cells.Add(CellResult)
            TableControlli.Rows.Add(RowResult)

            RowResult = New TableRow

            CellResult = New TableCell
            CellResult.Width = Unit.Pixel(200)
            RowResult.Cells.Add(CellResult)

            CellResult = New TableCell
            CellResult.Width = Unit.Pixel(100)
            CellResult.CssClass = "BlueCell"
            If Language.ContainsKey("qtaversata") Then
                CellResult.Text = Language.Item("qtaversata")
            Else
                CellResult.Text = "qtaversata"
            End If
            RowResult.Cells.Add(CellResult)

            CellResult = New TableCell
            CellResult.Width = Unit.Pixel(100)
            'Recupera le quantita di movimenti sull'ordine magazzino
            CellResult.Text = VersamentoProduzione.Quantita.ToString("N0")
            RowResult.Cells.Add(CellResult)

            CellResult = New TableCell
            RowResult.Cells.Add(CellResult)

            TableControlli.Rows.Add(RowResult)

            'Riga Versamenti Fatti
            RowResult = New TableRow

            CellResult = New TableCell
            CellResult.ColumnSpan = 4
            CellResult.HorizontalAlign = HorizontalAlign.Right
            CellResult.Text &= "&nbsp;"
            CellResult.CssClass = "CellaBordataInferiore"
            RowResult.Cells.Add(CellResult)

            TableControlli.Rows.Add(RowResult)

            'Movimenta la quantità specifica
            RowResult = New TableRow

            CellResult = New TableCell
            CellResult.CssClass = "BlueCell"
            CellResult.Width = Unit.Pixel(200)
            If Language.ContainsKey("nuovoversamento") Then
                CellResult.Text = Language.Item("nuovoversamento")
            Else
                CellResult.Text = "nuovoversamento"
            End If
            RowResult.Cells.Add(CellResult)

            CellResult = New TableCell
            CellResult.Width = Unit.Pixel(100)
            CellResult.CssClass = "BlueCell"
            If Language.ContainsKey("qtasaversare") Then
                CellResult.Text = Language.Item("qtasaversare")
            Else
                CellResult.Text = "qtasaversare"
            End If
            RowResult.Cells.Add(CellResult)

            CellResult = New TableCell
            CellResult.Width = Unit.Pixel(100)
            CellResult.HorizontalAlign = HorizontalAlign.Center

            'Casella di testo dove si inserisce la movimentazion in quantità specifica
            Dim TextQuantitaSpecifica As New TextBox
            ' The ID is fixed because the confirm button's script reads the element as ClientID
            ' followed by _TextQuantita. Changing either part breaks the quantity sent on confirm.
            TextQuantitaSpecifica.ID = "TextQuantita"
            TextQuantitaSpecifica.CssClass = "InputRedRight"
            TextQuantitaSpecifica.Width = Unit.Pixel(60)
            CellResult.Controls.Add(TextQuantitaSpecifica)
            RowResult.Cells.Add(CellResult)

            CellResult = New TableCell
            CellResult.Width = Unit.Pixel(200)
            RowResult.Cells.Add(CellResult)

            TableControlli.Rows.Add(RowResult)

            RowResult = New TableRow

            CellResult = New TableCell
            CellResult.ColumnSpan = 4
            CellResult.HorizontalAlign = HorizontalAlign.Right
            CellResult.Text &= "&nbsp;"
            RowResult.Cells.Add(CellResult)

            TableControlli.Rows.Add(RowResult)

            'Bottone conferma
            RowResult = New TableRow
            CellResult = New TableCell
            CellResult.ColumnSpan = 4
            CellResult.HorizontalAlign = HorizontalAlign.Right
            Dim InputConferma As New HtmlInputButton
            InputConferma.ID = "ButtonConferma"
            InputConferma.Attributes.Add("class", "ButtonBlue")
            ' Each request value is URL-escaped, and a missing one becomes an empty string,
            ' because Uri.EscapeDataString throws on Nothing.
            Dim Url As String = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
            Url &= "&page=" & Uri.EscapeDataString(If(Request("page"), ""))
            Url &= "&azione=inseriscimovimentaquantita"
            Url &= "&chiaveordine=" & Uri.EscapeDataString(If(Request("chiaveordine"), ""))
            Url &= "&chiavefase=" & Uri.EscapeDataString(If(Request("chiavefase"), ""))
            ' This fragment closes the JavaScript string literal, concatenates the textbox value
            ' encoded at click time, and reopens the literal. It works only because Url is later
            ' embedded inside single quotes in the AjaxExecute call.
            Url &= "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita').value)+'"
            GeneraUrl(Url, True, True, False)
            ' On click, the keyboard lists of the window and its toolbar are deactivated, and then
            ' the URL plus confirmato=true is posted. The target container comes from container2,
            ' JavaScript-string-encoded so that quotes in it cannot end the literal.
            InputConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowmovimentaquantita');DeActivateFunctionKeyList('toolwindowmovimentaquantita');AjaxExecute('" & Url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowmovimentaquantita');")
            If Language.ContainsKey("conferma") Then
                InputConferma.Value = Language.Item("conferma")
            Else
                InputConferma.Value = "conferma"
            End If
            CellResult.Controls.Add(InputConferma)
            RowResult.Cells.Add(CellResult)

            TableControlli.Rows.Add(RowResult)

            Window.Controls.Add(TableControlli)
            ' The explicit close handles the success path, and the Finally covers every failure
            ' path.
            Connessione.Close()

        Catch ex As Exception

            ' Failures are only logged and no message is shown, so the user sees a window with the
            ' header alone.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header strip: a 60-pixel icon cell whose DIV gets the classes IconDiv plus
    ''' Login.Icona, the translated explanation, and an empty blue cell. Errors are logged and the
    ''' strip is omitted.
    ''' </summary>
    Private Sub GeneraWindowModificaMovimentaQuantita_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TableIntestazione As New Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 3

            Dim RowIntestazione As TableRow = New TableRow
            Dim CellIntestazione As TableCell = New TableCell

            CellIntestazione.Width = Unit.Pixel(60)
            Dim IconeTabella As HtmlGenericControl = New HtmlGenericControl("DIV")
            IconeTabella.Attributes.Add("Class", "IconDiv " & Login.Icona)
            CellIntestazione.Controls.Add(IconeTabella)
            RowIntestazione.Cells.Add(CellIntestazione)

            CellIntestazione = New TableCell
            If Language.ContainsKey("spiegazionemodificaversamento") Then
                CellIntestazione.Text = Language.Item("spiegazionemodificaversamento")
            Else
                CellIntestazione.Text = "spiegazionemodificaversamento"
            End If
            RowIntestazione.Cells.Add(CellIntestazione)

            CellIntestazione = New TableCell
            CellIntestazione.CssClass = "BlueCell"
            RowIntestazione.Cells.Add(CellIntestazione)

            TableIntestazione.Rows.Add(RowIntestazione)

            Window.Controls.Add(TableIntestazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Modifica Movimentazione Quantita"

    ''' <summary>
    ''' Saves the edited quantity using two connections. Connessione carries the transaction for the
    ''' reads and the update, while ConnessioneRO is opened separately and passed as the first
    ''' argument of the modify call. On success the routine commits and calls VaiSchedaOrdine with
    ''' an empty message; on failure it rolls back, logs and does not navigate.
    ''' </summary>
    Private Sub ModificaMovimentazioneQuantita()
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Dim ConnessioneRO As New OdbcConnection()

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction()
            ConnessioneRO.ConnectionString = Login.DBAziendaString
            ConnessioneRO.Open()

            ' The hours record is read inside the transaction. Its own phase key, not a request
            ' value, selects the phase, and a missing phase aborts with a rollback.
            Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Connessione, Transazione, Request.Item("chiaverilevazione"))
            If Not RilevazioneOre.Chiave > 0 Then Throw New Exception("er_RecuperaRilevazioneOre")
            Dim Faseproduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione, Transazione, RilevazioneOre.ChiaveFase)
            If Not Faseproduzione.Chiave > 0 Then Throw New Exception("er_RecuperaFasediProduzione")

            Dim QuantitaVersamento As Decimal = 0
            ' A missing or blank quantita means 0. Commas are turned into dots before parsing with
            ' FormatoDecimali, so "12,5" becomes "12.5"; a value that still fails to parse throws,
            ' and the transaction rolls back.
            If If(Request.Item("quantita"), "").Trim <> "" Then
                QuantitaVersamento = Decimal.Parse(Request.Item("quantita").Replace(",", "."), FormatoDecimali)
            End If
            ' Weight and specific quantity are rescaled in proportion to the new quantity. For
            ' example, with Quantita 10, Peso 50 and QuantitaSpecifica 25, a new quantity of 4
            ' gives Peso 20 and QuantitaSpecifica 10. A stored Quantita of 0 makes the Decimal
            ' division throw DivideByZeroException, which rolls everything back.
            Dim Peso As Decimal = (RilevazioneOre.Peso / RilevazioneOre.Quantita) * QuantitaVersamento
            Dim QuantitaSpecifica As Decimal = (QuantitaVersamento / RilevazioneOre.Quantita) * RilevazioneOre.QuantitaSpecifica
            ' Start, end, employee count, employee code and machine count are passed back as
            ' stored, alongside the new quantity, specific quantity and weight. A False result is
            ' treated like an exception.
            Dim Esito As Boolean = FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(ConnessioneRO, Connessione, Transazione, RilevazioneOre.Chiave, RilevazioneOre.DataOraInizio, RilevazioneOre.DataOraFine, RilevazioneOre.NumDipendenti, RilevazioneOre.CodiceDipendente, QuantitaVersamento, QuantitaSpecifica, 0, "", RilevazioneOre.NumeroMacchine, True, True, True, Peso)
            If Not Esito Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")

            ' The commit comes before the connections close and before navigating, so the order
            ' sheet opens only after the change is durable.
            Transazione.Commit()
            Connessione.Close()
            ConnessioneRO.Close()
            VaiSchedaOrdine("")

        Catch ex As Exception
            ' The Nothing check covers failures that happen before the transaction was started.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
            If ConnessioneRO.State <> ConnectionState.Closed Then ConnessioneRO.Close()
        End Try
    End Sub

#End Region

#Region "Modifica Componenti Distinta Ordine"

    ''' <summary>
    ''' Updates one bill-of-materials component of an order inside a transaction, passing the
    ''' chiavecomponente, componente, coefficiente, recupero, fase, magazzino and chiaveordine
    ''' request values to ModificaComponenteDistitaOrdineProd. On success the order sheet reopens
    ''' with ok_modificacomponentedistinta. A False return or any exception is logged, and the sheet
    ''' reopens with er_modificacomponentedistinta.
    ''' </summary>
    Private Sub ModificaComponenteDistintaOrdine()

        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Transazione = Connessione.BeginTransaction()

            'Aggiorno la riga del componente
            If FunzioniOrdiniProduzione.ModificaComponenteDistitaOrdineProd(Connessione, Transazione, Request.Item("chiavecomponente"), Request.Item("componente"), Request.Item("coefficiente"), Request.Item("recupero"), Request.Item("fase"), Request.Item("magazzino"), Request.Item("chiaveordine")) = False Then
                Throw New Exception("er_ModificaComponenteDistintaOrdine")
            End If

            Transazione.Commit()
            Connessione.Close()


            VaiSchedaOrdine("ok_modificacomponentedistinta")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_modificacomponentedistinta")
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

#End Region

#Region "Window Aggiungi Componente Distinta Produzione"

    ''' <summary>
    ''' Creates the add-component window with id windowaggiungicomponentedistinta, size 800 by 260
    ''' and the container2 request value, and fills it through
    ''' GeneraWindowAggiungiComponenteDistintaOrdine_Tabella. Exceptions are logged and nothing
    ''' further is added.
    ''' </summary>
    Private Sub GeneraWindowAggiungiComponenteDistintaOrdine()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowaggiungicomponentedistinta", True, Request.Item("container2"))
            Window.Width = 800
            Window.Height = 260

            GeneraWindowAggiungiComponenteDistintaOrdine_Tabella(Window)

            ' Closing the window deactivates the two keyboard lists registered below. These ids
            ' must stay identical to those passed to the KeyboardManager instances.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowaggiungicomponentedistinta');DeActivateFunctionKeyList('toolwindowaggiungicomponentedistinta');"
            Me.Controls.Add(Window)

            Dim KeyboardButtonsListAction As New KeyboardManager.KeyboardButtonsListAction()
            ' Enter is bound to this control's client id plus _ButtonConferma, so the confirm
            ' control must be created with ID ButtonConferma inside this control.
            KeyboardButtonsListAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardAction As New KeyboardManager(Login, KeyboardButtonsListAction, "windowaggiungicomponentedistinta")
            Me.Controls.Add(KeyboardAction)

            ' The toolbar list is registered with an empty function-key set.
            Dim KeyboardTool As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowaggiungicomponentedistinta")
            Me.Controls.Add(KeyboardTool)

            ' Two empty DIVs with IDs Container4 and Container5 are added after the window, and
            ' each receives a client id prefixed by this control.
            Dim ContainerLetter As New HtmlGenericControl("DIV")
            ContainerLetter.ID = "Container4"
            Me.Controls.Add(ContainerLetter)

            Dim ContainerArrow As New HtmlGenericControl("DIV")
            ContainerArrow.ID = "Container5"
            Me.Controls.Add(ContainerArrow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
