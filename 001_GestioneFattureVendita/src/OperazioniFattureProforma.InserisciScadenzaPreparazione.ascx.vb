' Builds and handles the pop-up windows through which a proforma sales invoice gets new due-date
' entries, has entries removed, gets its preparation user and date set, and opens the
' row-reference window. Each window method adds a WebWindow to this control and fills it with a
' table of inputs. It then adds the KeyboardManager and the container DIVs whose client IDs the
' lookup and date controls were given. Confirm buttons post back through AjaxExecute with
' confermato=true plus the field values. The two Controlla methods check those request values and
' return an empty string or a message key, while InserisciScadenzaFat, EliminaScadenzaFat and
' PreparazioneFattura write through FunzioniFattureProforma and then reload a view, and every
' method logs exceptions through Utility.LogRecord instead of rethrowing.
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports SelezionaData
Imports System.Web.UI
Imports WebWindow
Imports PopUpRicerca
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region "Scadenze Fattura Proforma"
#Region "Inserimento"
    ''' <summary>
    ''' Builds the due-date insert window inside this control's Container4 div. It then adds the
    ''' Container6 and Container7 divs that the payment-type lookup and the date selector inside the
    ''' window were pointed at.
    ''' </summary>
    Private Sub GeneraWindowInserisciScadenzaFat()
        Try
            Dim WindowInserisciScadenzaFat As New WebWindow.WebWindow(Login, "windowinserisciscadenzafat", True, Me.ClientID & "_Container4")

            ' Every label in this file is looked up in the Language dictionary, and the key itself
            ' is used as the text when the key is absent, so a missing translation shows the raw
            ' key instead of failing.
            If Language.ContainsKey("inserisciscadenzafat") Then
                WindowInserisciScadenzaFat.Title = Language("inserisciscadenzafat")
            Else
                WindowInserisciScadenzaFat.Title = "inserisciscadenzafat"
            End If

            WindowInserisciScadenzaFat.Width = 600
            WindowInserisciScadenzaFat.Height = 250

            ' The table is built before the window is added to Controls, so all inputs exist as
            ' children of the window when it joins the page.
            GeneraWindowInserisciScadenzaFat_Tabella(WindowInserisciScadenzaFat)

            ' The names deactivated on close match the name given to the window and to the
            ' KeyboardManager below, so the key bindings are released when the window is closed.
            WindowInserisciScadenzaFat.OnCloseWindow = "DeActivateActionKeyList('windowinserisciscadenzafat');DeActivateFunctionKeyList('toolwindowinserisciscadenzafat');"

            Me.Controls.Add(WindowInserisciScadenzaFat)

            ' The action list is passed without an EnterKey, and the confirm button built for this
            ' window has no ID, so here the Enter key is not bound to confirmation.
            Dim KeyboardInserisciScadenzaFat As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListAction, "windowinserisciscadenzafat")

            Me.Controls.Add(KeyboardInserisciScadenzaFat)

            ' These divs are added after the window even though the window's controls already
            ' reference their client IDs. The IDs are fixed strings, so the lookup and date
            ' controls find them once the page is rendered.
            Dim Cont6 As New HtmlGenericControl("DIV")
            Cont6.ID = "Container6"
            Me.Controls.Add(Cont6)

            Dim Cont7 As New HtmlGenericControl("DIV")
            Cont7.ID = "Container7"
            Me.Controls.Add(Cont7)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the insert form as a header table followed by a padded table holding date, payment
    ''' type, amount and note rows. It then adds a confirm button whose script collects the four
    ''' values in the browser.
    ''' </summary>
    Private Sub GeneraWindowInserisciScadenzaFat_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowInserisciScadenzaFat_Tabella_Intestazione(Window)

            Dim Table As New Table
            Table.CssClass = "PadTable"

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.CssClass = "PadCell"

            Dim Table2 As New Table
            Table2.CssClass = "WhiteTable"
            Table2.Width = Unit.Percentage(100)
            Table2.CellSpacing = 5
            Table2.CellPadding = 0

            Dim Row2 As New TableRow

            Dim Cell2 As New TableCell
            Cell2.Width = Unit.Percentage(40)

            If Language.ContainsKey("data") Then
                Cell2.Text = Language("data")
            Else
                Cell2.Text = "data"
            End If

            Row2.Cells.Add(Cell2)

            Cell2 = New TableCell
            Cell2.Width = Unit.Percentage(60)

            ' The selector is named SelDataScadenza, so its year, month and day inputs render as
            ' ClientID_SelDataScadenza_Anno, _Mese and _Giorno, which the confirm script reads by
            ' exactly those IDs.
            Dim SelDataScadenza As SelezionaData.SelezionaData = New SelezionaData.SelezionaData(Login, "SelDataScadenza", Me.ClientID & "_Container7", False)
            SelDataScadenza.HighLight = True
            ' When the current request already carries a valid datascadenza, the selector is
            ' prefilled from it. The same pattern below refills payment type, amount and note, so
            ' a request that repeats the values renders them again.
            If Utility.IsDate(Request("datascadenza") & "") Then
                SelDataScadenza.Parse(Request("datascadenza"))
            End If
            Cell2.Controls.Add(SelDataScadenza)

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)


            Row2 = New TableRow

            Cell2 = New TableCell
            Cell2.Width = Unit.Percentage(40)

            If Language.ContainsKey("tipopagamento") Then
                Cell2.Text = Language("tipopagamento")
            Else
                Cell2.Text = "tipopagamento"
            End If

            Row2.Cells.Add(Cell2)

            Cell2 = New TableCell
            Cell2.Width = Unit.Percentage(60)

            ' The lookup receives Container6 and Container7 and the company database string from
            ' Login. Its selected code is read back by the confirm script from the
            ' ClientID_RicercaTipoPagamento_Hidden element.
            Dim PopUpRicercaTipoPagamento As New PopupRicerca.PopupRicerca(Login, "RicercaTipoPagamento", "an_modpag_tipo", Me.ClientID & "_Container6", Login.DBAziendaString, Application, Me.ClientID & "_Container7", False, Nothing)
            PopUpRicercaTipoPagamento.Width = Unit.Percentage(90)
            PopUpRicercaTipoPagamento.HighLight = True

            If (Request("tipopagamento") & "").Trim <> "" Then PopUpRicercaTipoPagamento.Value = Request("tipopagamento")

            Cell2.Controls.Add(PopUpRicercaTipoPagamento)

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)


            Row2 = New TableRow

            Cell2 = New TableCell

            If Language.ContainsKey("importo") Then
                Cell2.Text = Language("importo")
            Else
                Cell2.Text = "importo"
            End If

            Row2.Cells.Add(Cell2)

            Cell2 = New TableCell
            Dim TextImporto As New TextBox
            TextImporto.CssClass = "InputRedRight"
            TextImporto.Width = Unit.Pixel(110)
            ' The browser runs a decimal check on every key release. The server still parses the
            ' text itself, so anything that slips past this check fails later in Decimal.Parse.
            TextImporto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' Because this control is the naming container, the ID renders as
            ' ClientID_TextImporto, the form the confirm script uses. Renaming it requires
            ' changing the script too.
            TextImporto.ID = "TextImporto"
            If (Request("importo") & "").Trim <> "" Then TextImporto.Text = Request("importo")

            Cell2.Controls.Add(TextImporto)

            Row2.Cells.Add(Cell2)

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)

            Row2 = New TableRow

            Cell2 = New TableCell

            If Language.ContainsKey("note") Then
                Cell2.Text = Language("note")
            Else
                Cell2.Text = "note"
            End If

            Row2.Cells.Add(Cell2)

            Cell2 = New TableCell
            Dim TextNote As New TextBox
            TextNote.CssClass = "InputWhite"
            TextNote.Width = Unit.Percentage(90)
            TextNote.ID = "TextNote"
            ' Notes are capped at 8000 characters in the browser only; no server-side length check
            ' appears here.
            TextNote.MaxLength = 8000
            If (Request("note") & "").Trim <> "" Then TextNote.Text = Request("note")
            Cell2.Controls.Add(TextNote)

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)

            Row2 = New TableRow

            Cell2 = New TableCell
            Cell2.ColumnSpan = 2
            Cell2.Text = "&nbsp;"

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)

            Row2 = New TableRow

            Cell2 = New TableCell
            Cell2.ColumnSpan = 2
            Cell2.HorizontalAlign = HorizontalAlign.Right

            Dim Conferma As New HtmlControls.HtmlInputButton

            If Language.ContainsKey("conferma") Then
                Conferma.Value = Language("conferma")
            Else
                Conferma.Value = "conferma"
            End If

            Conferma.Attributes.Add("class", "ButtonBlue")

            ' Every piece of this URL ends up inside a single-quoted JavaScript string. That is
            ' why the request values app, page and azione are passed through
            ' JavaScriptStringEncode.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            Url += "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            Url += "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            ' confermato=true marks the follow-up request as the confirmation rather than the
            ' first opening of the window.
            Url += "&confermato=true"
            ' Each segment such as "'+ $('...').value +'" closes the JavaScript string,
            ' concatenates the live field value and reopens the string. The values are therefore
            ' taken at click time, not when the page is built.
            Url += "&importo='+ $('" & Me.ClientID & "_TextImporto').value +'"
            Url += "&tipopagamento='+ $('" & Me.ClientID & "_RicercaTipoPagamento_Hidden').value +'"
            ' The date is sent as one string of year, month and day passed through PadLeftNumber
            ' with widths 4, 2 and 2. For example, year 2024, month 3, day 5 become 20240305, the
            ' form that the later CInt and integer comparisons rely on.
            Url += "&datascadenza='+PadLeftNumber($('" & Me.ClientID & "_SelDataScadenza_Anno').value, 4)+PadLeftNumber($('" & Me.ClientID & "_SelDataScadenza_Mese').value, 2)+PadLeftNumber($('" & Me.ClientID & "_SelDataScadenza_Giorno').value, 2) +'"
            ' Only the free-text note is wrapped in encodeURIComponent, so characters such as & or
            ' = typed in the note do not split the query string.
            Url += "&note='+ encodeURIComponent($('" & Me.ClientID & "_TextNote').value) +'"
            GeneraUrl(Url, False, False, True)

            ' The final onclick first releases the window's key bindings and then posts the
            ' assembled query to this control's Container4. It passes the window name so
            ' AjaxExecute receives the same identifier used elsewhere for this window.
            Url = "DeActivateActionKeyList('windowinserisciscadenzafat');DeActivateFunctionKeyList('toolwindowinserisciscadenzafat');AjaxExecute('" & Url & "','" & Me.ClientID & "_Container4','POST','windowinserisciscadenzafat')"

            Conferma.Attributes.Add("onclick", Url)

            Cell2.Controls.Add(Conferma)

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)

            Cell.Controls.Add(Table2)
            Row.Controls.Add(Cell)
            Table.Controls.Add(Row)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header strip for the insert window: an icon cell on the left and a blue title cell using the
    ''' same Language key as the window title.
    ''' </summary>
    Private Sub GeneraWindowInserisciScadenzaFat_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.RowSpan = 4
            Cell.Width = Unit.Pixel(80)

            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv FattureVendita")

            Cell.Controls.Add(Div)

            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("inserisciscadenzafat") Then
                Cell.Text = Language("inserisciscadenzafat")
            Else
                Cell.Text = "inserisciscadenzafat"
            End If

            Row.Cells.Add(Cell)


            Table.Rows.Add(Row)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Validates a posted due date and returns "" when acceptable, an "at_" key naming the first
    ''' failing field, or "er_controlloinserisciscadenzafat" when anything throws. The checks run in
    ''' a fixed order, so an empty amount is reported before a missing payment type.
    ''' </summary>
    Private Function ControllaDatiInsScadenzaFat() As String
        Try
            Dim DataScadenza As Integer = 0
            ' A missing or invalid date leaves DataScadenza at 0, which then fails the comparison
            ' with the invoice date as long as that date is positive.
            If Utility.IsDate(Request("datascadenza") & "") Then
                DataScadenza = CInt(Request("datascadenza"))
            End If

            Dim Importo As Decimal = 0

            If (Request("importo") & "").Trim <> "" Then
                ' Commas are turned into dots before parsing with FormatoDecimali, so "12,50"
                ' reaches Decimal.Parse as "12.50". Text that still cannot be parsed throws and
                ' ends in the Catch.
                Importo = Decimal.Parse(Request("importo").Replace(",", "."), FormatoDecimali)
            Else
                Return "at_importo"
            End If

            If (Request("tipopagamento") & "").Trim = "" Then
                Return "at_tipopagamento"
            End If

            ' CInt on chiavefattura throws for a missing or non-numeric key, and a header with
            ' Chiave <= 0 is treated the same way. Either case returns the er_ key rather than an
            ' at_ key.
            Dim FatturaTest As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(CInt(Request("chiavefattura")))

            If FatturaTest.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma")
            End If

            ' Dates are compared as plain integers, which orders correctly only when both are
            ' yyyymmdd numbers. For example, 20240305 against an invoice date of 20240310 returns
            ' at_datascadenza.
            If DataScadenza < FatturaTest.DataFattura Then
                Return "at_datascadenza"
            End If

            ' The ceiling is Totale plus TotaleImposte minus TotaleImpSplit. For example, 1000 +
            ' 220 - 220 gives 1000, so 1000.00 passes and 1000.01 returns at_importo.
            If Importo > (FatturaTest.Totale + FatturaTest.TotaleImposte - FatturaTest.TotaleImpSplit) Then
                Return "at_importo"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloinserisciscadenzafat"
        End Try
    End Function

    ''' <summary>
    ''' Writes one due-date entry for the invoice in chiavefattura. On success it emits a script
    ''' that reloads the gestionescadenzefat view into the container named by container2.
    ''' </summary>
    Private Sub InserisciScadenzaFat()
        Try
            Dim FatturaTest As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(CInt(Request("chiavefattura")))

            If FatturaTest.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma")
            End If

            ' The sales causale of the invoice decides the sign. A causale with an empty Codice is
            ' treated as not found and aborts the insert.
            Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(FatturaTest.Causale)

            If (Causale.Codice & "").Trim = "" Then
                Throw New Exception("er_Causale_" & FatturaTest.Causale)
            End If

            Dim SegnoImporto As String = "+"

            ' For a Nota causale the entry is stored with sign "-" and a positive amount is
            ' negated, so 150 becomes -150. An amount typed as negative is kept as it is.
            If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Nota Then
                SegnoImporto = "-"
            End If

            Dim Importo As Decimal = 0

            ' Unlike the check method, an empty amount here is not rejected; it is inserted as 0.
            If (Request("importo") & "").Trim <> "" Then
                Importo = Decimal.Parse(Request("importo").Replace(",", "."), FormatoDecimali)
            End If

            If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Nota AndAlso Importo > 0 Then
                Importo = Importo * -1
            End If

            Dim DataScadenza As Integer = 0
            If Utility.IsDate(Request("datascadenza") & "") Then
                DataScadenza = CInt(Request("datascadenza"))
            End If

            Dim TipoPagamento As String = ""

            If (Request("tipopagamento") & "").Trim <> "" Then
                TipoPagamento = Request("tipopagamento")
            End If

            ' The empty string and ScadenzaPagata.Cliente are fixed arguments, and the note goes
            ' in unchanged. A return value of 0 or less counts as failure and skips the reload
            ' script.
            Dim RetInserisciScadenzaFat As Integer = FunzioniFattureProforma.InserisciScadenzaFatturaProforma(CInt(Request("chiavefattura")), TipoPagamento, Importo, DataScadenza, "", PWKernel.FunzioniFattureProforma.ScadenzaPagata.Cliente, Request("note") & "", SegnoImporto)

            If RetInserisciScadenzaFat <= 0 Then
                Throw New Exception("er_InserisciScadenzaFatturaProforma")
            End If

            ' The reload is sent as an inline SCRIPT element added to this control, so it runs
            ' when the returned markup is executed in the browser.
            Dim HTMLScript As New HtmlControls.HtmlGenericControl("SCRIPT")

            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            Url += "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            Url += "&azione=gestionescadenzefat"

            GeneraUrl(Url, False, False, True)

            ' container2 comes from the request and is JavaScript-encoded because it sits inside
            ' the quoted AjaxExecute argument. The action and function key lists of the due-date
            ' list window are released first.
            HTMLScript.InnerHtml = "DeActivateActionKeyList('windowscadenzefat');DeActivateFunctionKeyList('toolwindowscadenzefat');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowscadenzefat')"

            Me.Controls.Add(HTMLScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Eliminazione"
    ''' <summary>
    ''' Deletes the entry identified by chiavescadenza and reloads the due-date list exactly as the
    ''' insert does. A false result or a non-numeric key is only logged, and no reload script is
    ''' added.
    ''' </summary>
    Private Sub EliminaScadenzaFat()
        Try
            If Not FunzioniFattureProforma.EliminaScadenzaFatturaProforma(CInt(Request("chiavescadenza"))) Then
                Throw New Exception("er_EliminaScadenzaFatturaProforma_" & Request("chiavescadenza"))
            End If

            Dim HTMLScript As New HtmlControls.HtmlGenericControl("SCRIPT")

            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            Url += "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            Url += "&azione=gestionescadenzefat"

            GeneraUrl(Url, False, False, True)

            HTMLScript.InnerHtml = "DeActivateActionKeyList('windowscadenzefat');DeActivateFunctionKeyList('toolwindowscadenzefat');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowscadenzefat')"

            Me.Controls.Add(HTMLScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
#End Region

#Region "Preparazione Fattura Proforma"
    ''' <summary>
    ''' Checks the preparation request: a non-blank user first, then a non-blank date that
    ''' Utility.IsDate accepts. It returns "" when both pass and an "at_" or "er_" key otherwise.
    ''' </summary>
    Private Function ControllaDatiPreparazioneProforma() As String
        Try
            If (Request("utente") & "").Trim = "" Then
                Return "at_utente"
            End If

            If (Request("data") & "").Trim = "" OrElse Not Utility.IsDate(Request("data")) Then
                Return "at_data"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiPreparazioneProforma"
        End Try
    End Function

    ''' <summary>
    ''' Builds the preparation window inside the container named by container2. Unlike the insert
    ''' window, it binds Enter to ButtonConferma and also registers a function-key manager for the
    ''' tool window name.
    ''' </summary>
    Private Sub GeneraWindowPreparazioneProforma()
        Try
            Dim WindowPreparazione As New WebWindow.WebWindow(Login, "windowpreparazione", True, Request("container2"))
            WindowPreparazione.Width = 500
            WindowPreparazione.Height = 200

            If Language.ContainsKey("preparazioneproforma") Then
                WindowPreparazione.Title = Language("preparazioneproforma")
            Else
                WindowPreparazione.Title = "preparazioneproforma"
            End If

            GeneraWindowPreparazioneProforma_Tabella(WindowPreparazione)

            WindowPreparazione.OnCloseWindow = "DeActivateActionKeyList('windowpreparazione');DeActivateFunctionKeyList('toolwindowpreparazione');"

            Me.Controls.Add(WindowPreparazione)

            Dim KeyboardPreparazioneProforma As New KeyboardManager.KeyboardButtonsListAction
            ' EnterKey is set to the client ID the confirm button receives from ID ButtonConferma,
            ' so pressing Enter in the window triggers confirmation.
            KeyboardPreparazioneProforma.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim KeyboardPreparazione As New KeyboardManager(Login, KeyboardPreparazioneProforma, "windowpreparazione")

            Me.Controls.Add(KeyboardPreparazione)

            Dim KeyboardToolPreparazione As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowpreparazione")

            Me.Controls.Add(KeyboardToolPreparazione)

            ' Container4 and Container5 are the divs given to the user lookup and the date
            ' selector in the table. They are added after the window, as in the insert window.
            Dim Cont4 As New HtmlGenericControl("DIV")
            Cont4.ID = "Container4"
            Me.Controls.Add(Cont4)

            Dim Cont5 As New HtmlGenericControl("DIV")
            Cont5.ID = "Container5"
            Me.Controls.Add(Cont5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the invoice header first so the form can be prefilled, and throws if the header is not
    ''' found. The throw is then logged, so no table is added to the window.
    ''' </summary>
    Private Sub GeneraWindowPreparazioneProforma_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowPreparazioneProforma_Tabella_Intestazione(Window)

            Dim FatturaTest As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(CInt(Request("chiavefattura")))

            If FatturaTest.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request("chiavefattura"))
            End If

            Dim Table As New Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.CssClass = "PadCell"

            Dim Table2 As New Table
            Table2.CssClass = "WhiteTable"
            Table2.CellSpacing = 1
            Table2.CellPadding = 5
            Table2.Width = Unit.Percentage(100)

            Dim Row2 As New TableRow
            Dim Cell2 As New TableCell

            Row2 = New TableRow
            Cell2 = New TableCell
            Cell2.Width = Unit.Percentage(15)
            Cell2.CssClass = "BlueCell"

            If Language.ContainsKey("utente") Then
                Cell2.Text = Language("utente")
            Else
                Cell2.Text = "utente"
            End If

            Cell2.VerticalAlign = VerticalAlign.Top

            Row2.Cells.Add(Cell2)

            Cell2 = New TableCell
            Cell2.Width = Unit.Percentage(85)
            Cell2.ColumnSpan = 3

            ' This lookup uses Login.DBString rather than the company database. Its filter keeps
            ' only users whose TIPO equals the string value of TipologiaUtente.Utente, with
            ' FiltraDitta disabled.
            Dim PopUpRicercaDestinatario As New PopupRicerca.PopupRicerca(Login, "RicercaUtente", "an_utenti", Me.ClientID & "_Container4", Login.DBString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopUpRicercaDestinatario.CodeField = "CODICE"
            PopUpRicercaDestinatario.DescriptionField = "CONCAT(NOME,' ',COGNOME)"
            PopUpRicercaDestinatario.FiltraDitta = False
            PopUpRicercaDestinatario.Filter = "TIPO='" & TelnoVan.TelnoVan.TipologiaUtente.Utente.ToStrValue & "'"
            PopUpRicercaDestinatario.Width = Unit.Percentage(90)

            ' The request value wins over what is stored, so a value sent back is shown again.
            ' Otherwise the user already recorded as PreparatoUser on the invoice is shown.
            If (Request("utente") & "").Trim <> "" Then
                PopUpRicercaDestinatario.Value = Request("utente")
            ElseIf FatturaTest.PreparatoUser <> "" Then
                PopUpRicercaDestinatario.Value = FatturaTest.PreparatoUser
            End If

            Cell2.Controls.Add(PopUpRicercaDestinatario)

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)

            Row2 = New TableRow
            Cell2 = New TableCell
            Cell2.Width = Unit.Percentage(15)
            Cell2.CssClass = "BlueCell"

            If Language.ContainsKey("data") Then
                Cell2.Text = Language("data")
            Else
                Cell2.Text = "data"
            End If

            Row2.Cells.Add(Cell2)

            Cell2 = New TableCell


            Dim SelDataFatturaOrd As SelezionaData.SelezionaData = New SelezionaData.SelezionaData(Login, "SelData", Me.ClientID & "_Container5", False)
            Cell2.Width = Unit.Percentage(85)
            ' Same precedence for the date: a valid request date first, then PreparatoData
            ' converted to text, provided Utility.IsDate accepts that text.
            If (Request("data") & "").Trim <> "" AndAlso Utility.IsDate(Request("data")) Then
                SelDataFatturaOrd.Parse(Request("data"))
            ElseIf Utility.IsDate(CStr(FatturaTest.PreparatoData)) Then
                SelDataFatturaOrd.Parse(CStr(FatturaTest.PreparatoData))
            End If
            Cell2.Controls.Add(SelDataFatturaOrd)

            Row2.Cells.Add(Cell2)


            Table2.Rows.Add(Row2)

            Row2 = New TableRow
            Cell2 = New TableCell
            Cell2.ColumnSpan = 4
            Cell2.Text = "&nbsp;"

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)

            Row2 = New TableRow
            Cell2 = New TableCell
            Cell2.ColumnSpan = 4
            Cell2.HorizontalAlign = HorizontalAlign.Right

            Dim Conferma As New HtmlControls.HtmlInputButton
            Conferma.ID = "ButtonConferma"
            Conferma.Attributes.Add("class", "ButtonBlue")

            If Language.ContainsKey("conferma") Then
                Conferma.Value = Language("conferma")
            Else
                Conferma.Value = "Conferma"
            End If

            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            Url += "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            Url += "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            Url += "&confermato=true"
            ' Builds data as padded year, month and day from the SelData inputs, the same digits
            ' form that PreparazioneFattura later converts with CInt. The user code is
            ' URI-encoded.
            Url += "&data=' + PadLeftNumber($('" & Me.ClientID & "_SelData_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelData_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelData_Giorno').value, 2) +'"
            Url += "&utente='+ encodeURIComponent($('" & Me.ClientID & "_RicercaUtente_Hidden').value)+'"
            GeneraUrl(Url, True, True, True)


            ' Posts to container2 rather than to an inner container, and without releasing key
            ' lists first as the insert button does.
            Conferma.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowpreparazione');")

            Cell2.Controls.Add(Conferma)

            Row2.Cells.Add(Cell2)

            Table2.Rows.Add(Row2)

            Cell.Controls.Add(Table2)
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header strip for the preparation window: a 60-pixel icon cell and a blue cell with the
    ''' preparation heading text.
    ''' </summary>
    Private Sub GeneraWindowPreparazioneProforma_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table

            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(60)

            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv FattureVendita")

            Cell.Controls.Add(Div)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"

            If Language.ContainsKey("intestazionepreparazioneproforma") Then
                Cell.Text = Language("intestazionepreparazioneproforma")
            Else
                Cell.Text = "intestazionepreparazioneproforma"
            End If

            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Table.Rows.Add(Row)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the preparation user and the numeric date on the invoice, then returns to the invoice
    ''' sheet. An empty message is passed on success and "er_preparazioneproforma" on any failure,
    ''' including a non-numeric data value.
    ''' </summary>
    Private Sub PreparazioneFattura()
        Try
            If Not FunzioniFattureProforma.ModificaPreparazioneFatturaProforma(CInt(Request("chiavefattura")), Request("utente"), CInt(Request("data"))) Then
                Throw New Exception("Er_ModificaPreparazioneProformaVendita_" & Request("chiavefattura"))
            End If

            VaiSchedaFatturaProforma("", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_preparazioneproforma", "")
        End Try
    End Sub
#End Region

#Region "Operazioni su referenze"
    ''' <summary>
    ''' Opens the reference window for the row in chiaveriga. A found reference (Chiave &gt; 0)
    ''' gives the "modifica" title and anything else gives "inserisci", and the loaded reference is
    ''' handed to the table builder.
    ''' </summary>
    Private Sub GeneraWindowOperazioniReferenze()
        Try
            Dim Windowreferenze As New WebWindow.WebWindow(Login, "windowreferenze", True, Request("container2"))
            Windowreferenze.Width = 750
            Windowreferenze.Height = 225

            Dim RefRiga As New PWKernel.FunzioniFattureProforma.ReferenzaRiga

            RefRiga = FunzioniFattureProforma.RecuperaReferenzaRigaProforma(CInt(Request("chiaveriga")))

            If RefRiga.Chiave > 0 Then
                If Language.ContainsKey("modifica") Then
                    Windowreferenze.Title = Language("modifica")
                Else
                    Windowreferenze.Title = "modifica"
                End If
            Else
                If Language.ContainsKey("inserisci") Then
                    Windowreferenze.Title = Language("inserisci")
                Else
                    Windowreferenze.Title = "inserisci"
                End If
            End If

            GeneraWindowOperazioniReferenze_Tabella(Windowreferenze, RefRiga)

            Windowreferenze.OnCloseWindow = "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');"

            Me.Controls.Add(Windowreferenze)

            ' As in the preparation window, Enter is bound to the ButtonConferma client ID, and
            ' separate managers are registered for windowreferenze and toolwindowreferenze.
            Dim KeyboardInserisciReferenze As New KeyboardManager.KeyboardButtonsListAction
            KeyboardInserisciReferenze.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim KeyboardInserisciRef As New KeyboardManager(Login, KeyboardInserisciReferenze, "windowreferenze")

            Me.Controls.Add(KeyboardInserisciRef)

            Dim KeyboardToolInserisciRef As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowreferenze")

            Me.Controls.Add(KeyboardToolInserisciRef)

            Dim Cont4 As New HtmlGenericControl("DIV")
            Cont4.ID = "Container4"
            Me.Controls.Add(Cont4)

            Dim Cont5 As New HtmlGenericControl("DIV")
            Cont5.ID = "Container5"
            Me.Controls.Add(Cont5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
