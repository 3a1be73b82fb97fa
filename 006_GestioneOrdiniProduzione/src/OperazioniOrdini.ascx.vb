' Builds the pop-up forms and runs the server-side actions for production orders: setting the
' hours and pauses of a production programme, recalculating packaging from a sales request, and
' inserting, editing and deleting order header notes. Each window builder renders ASP.NET tables
' into a WebWindow, and its confirm button posts back through AjaxExecute with the same query
' parameters plus confermato=true and the values typed by the user. The action methods read those
' same Request keys and report an ok_ or er_ code through VaiSchedaOrdine. Database work goes
' through FunzioniOrdiniProduzione, and the hours update runs inside one ODBC transaction.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Operazioni"
#Region "Imposta le ore di una di programma"
#Region "Window"
    'Tabella che contiene le informazioni che si vogliono inserire
    Private Sub GeneraWindowImpostaOreProgramma_Tabella(ByRef Window As WebWindow.WebWindow)
        ' Builds the hours form for one programme: the header table, then three rows (ordinary
        ' pause, extra pause and total hours), each with an input and an HH:mm cell, and then a
        ' confirm button. The connection is needed only for RecuperaProgrammaProduzione and is
        ' opened first, so a connection failure ends in the Catch before any control is built.
        Dim Connessione As New Odbc.OdbcConnection

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' The header is added before the programme lookup, so if the lookup fails the window
            ' shows only this header and the exception is logged.
            GeneraWindowImpostaOreProgramma_Tabella_Intestazione(Window)

            ' Carries the current app, page, action, programme and order into the confirm request;
            ' each value is JavaScript-escaped because the whole string ends up inside a
            ' single-quoted script literal.
            Dim GeneraUrl As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            GeneraUrl &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            GeneraUrl &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            GeneraUrl &= "&chiaveprogramma=" & HttpUtility.JavaScriptStringEncode(Request("chiaveprogramma"))
            GeneraUrl &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            ' These three values are not server data: the "'+ ... +'" fragments close and reopen
            ' the surrounding JavaScript string, so the browser reads the textboxes at click time.
            ' The ids are Me.ClientID plus "_TextTotOre", "_TextPausaOrd" and "_TextPausaSt",
            ' which must match the TextBox IDs set below or the script finds no element.
            GeneraUrl &= "&totore='+ encodeURIComponent($('" & Me.ClientID & "_TextTotOre').value) +'"
            GeneraUrl &= "&pausaord='+ encodeURIComponent($('" & Me.ClientID & "_TextPausaOrd').value) +'"
            GeneraUrl &= "&pausast='+ encodeURIComponent($('" & Me.ClientID & "_TextPausaSt').value) +'"

            Me.GeneraUrl(GeneraUrl, True, True, False)

            Dim Programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(Connessione, Request("chiaveprogramma"))
            ' A key of zero or less counts as "not found"; the message carries the requested key
            ' and reaches the Catch, which only logs it.
            If Not Programma.Chiave > 0 Then
                Throw New Exception("er_RecuperaProgrammaProduzione_" & Request("chiaveprogramma"))
            End If

            Dim TableContainer As New Table
            TableContainer.CssClass = "PadTable"
            TableContainer.Width = Unit.Percentage(100)
            Dim RowContainer As New TableRow
            Dim CellContainer As New TableCell
            CellContainer.CssClass = "PadCell"
            Dim TableData As New Table
            TableData.CssClass = "WhiteTable"
            TableData.CellSpacing = 0
            TableData.CellPadding = 3
            TableData.Width = Unit.Percentage(100)

            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.CssClass = "BlueCell"
            ' When Language lacks a key, the key itself is shown, so a missing translation appears
            ' as its raw code instead of stopping the render.
            If Language.ContainsKey("orepausaord") Then Cell.Text = Language("orepausaord") Else Cell.Text = "orepausaord"
            If Language.ContainsKey("totaleorepausaordinaria") Then Cell.ToolTip = Language("totaleorepausaordinaria") Else Cell.ToolTip = "totaleorepausaordinaria"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Dim Textbox As New TextBox
            Textbox.ID = "TextPausaOrd"
            Textbox.Width = Unit.Percentage(90)
            Textbox.CssClass = "InputWhiteRight"
            ' On each key press the input is checked as a decimal and the HH:mm cell named in the
            ' last argument is refreshed on the client; that name must stay equal to the Cell.ID
            ' of the result cell in the same row.
            Textbox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal'); calcHHmmFromHour('" & Me.ClientID & "', '" & Textbox.ID & "', 'TotOrePausaOrdRisultato');")
            ' A posted value takes priority over the stored one, so a form shown again after a
            ' round trip keeps what the user typed; a missing or blank parameter falls back to the
            ' programme's saved ordinary pause.
            If Not (Request("pausaord") & "").Trim = "" Then
                Textbox.Text = Request("pausaord")
            Else
                Textbox.Text = Programma.TotOrePausaOr
            End If
            Cell.Controls.Add(Textbox)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.ID = "TotOrePausaOrdRisultato"
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' Converts decimal hours to HH:mm: whole hours from Math.Truncate and minutes from the
            ' hours times 60, Mod 60. For 7.75 this gives 7 and 465 Mod 60 = 45, shown as "07:45";
            ' PadLeft only pads, so 125.5 shows as "125:30". The cell always starts from the
            ' stored value, even when the textbox shows a posted one.
            Cell.Text = Math.Truncate(Programma.TotOrePausaOr).ToString.PadLeft(2, "0") & ":" & Math.Floor((Programma.TotOrePausaOr * 60) Mod 60).ToString.PadLeft(2, "0")
            Row.Cells.Add(Cell)
            TableData.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("orepausastr") Then Cell.Text = Language("orepausastr") Else Cell.Text = "orepausastr"
            If Language.ContainsKey("orepausastraordinaria") Then Cell.ToolTip = Language("orepausastraordinaria") Else Cell.ToolTip = "orepausastraordinaria"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Textbox = New TextBox
            Textbox.ID = "TextPausaSt"
            Textbox.Width = Unit.Percentage(90)
            Textbox.CssClass = "InputWhiteRight"
            Textbox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal'); calcHHmmFromHour('" & Me.ClientID & "', '" & Textbox.ID & "', 'TotOrePausaStdRisultato');")
            ' Same precedence as for the ordinary pause: posted pausast first, stored value
            ' otherwise.
            If Not (Request("pausast") & "").Trim = "" Then
                Textbox.Text = Request("pausast")
            Else
                Textbox.Text = Programma.TotOrePausaSt
            End If
            Cell.Controls.Add(Textbox)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.ID = "TotOrePausaStdRisultato"
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' Same HH:mm conversion, applied to the stored extra pause hours.
            Cell.Text = Math.Truncate(Programma.TotOrePausaSt).ToString.PadLeft(2, "0") & ":" & Math.Floor((Programma.TotOrePausaSt * 60) Mod 60).ToString.PadLeft(2, "0")
            Row.Cells.Add(Cell)
            TableData.Rows.Add(Row)

            Row = New TableRow

            Cell = New TableCell
            Cell.Width = Unit.Percentage(30)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("totaleoredesc") Then Cell.Text = Language("totaleoredesc") Else Cell.Text = "totaleoredesc"
            If Language.ContainsKey("totaleoredesc") Then Cell.ToolTip = Language("totaleoredesc") Else Cell.ToolTip = "totaleoredesc"
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(50)
            Textbox = New TextBox
            Textbox.ID = "TextTotOre"
            Textbox.Width = Unit.Percentage(90)
            Textbox.CssClass = "InputWhiteRight"
            Textbox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal'); calcHHmmFromHour('" & Me.ClientID & "', '" & Textbox.ID & "', 'TotOreRisultato');")
            ' Same precedence for total hours: posted totore first, stored TotaleOre otherwise.
            If Not (Request("totore") & "").Trim = "" Then
                Textbox.Text = Request("totore")
            Else
                Textbox.Text = Programma.TotaleOre
            End If
            Cell.Controls.Add(Textbox)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.ID = "TotOreRisultato"
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' HH:mm of the stored total; for example, 8.5 becomes "08:30".
            Cell.Text = Math.Truncate(Programma.TotaleOre).ToString.PadLeft(2, "0") & ":" & Math.Floor((Programma.TotaleOre * 60) Mod 60).ToString.PadLeft(2, "0")
            Row.Cells.Add(Cell)

            TableData.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.ColumnSpan = 3
            Dim Button As New HtmlInputButton
            Button = New HtmlInputButton
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonGreen")
            If Language.ContainsKey("conferma") Then Button.Value = Language("conferma") Else Button.Value = "conferma"
            ' Before posting, the keyboard lists registered for this window are switched off; the
            ' request reuses GeneraUrl plus confermato=true and is sent by POST into container2,
            ' with "windoworeprogramma" as the last argument.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windoworeprogramma');DeActivateFunctionKeyList('toolwindoworeprogramma');AjaxExecute('" & GeneraUrl & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windoworeprogramma');")
            Cell.Controls.Add(Button)
            Row.Cells.Add(Cell)
            TableData.Rows.Add(Row)

            CellContainer.Controls.Add(TableData)
            RowContainer.Cells.Add(CellContainer)
            TableContainer.Rows.Add(RowContainer)
            Window.Controls.Add(TableContainer)

            ' Closing here and again in Finally does no harm, because the Finally closes only a
            ' connection whose state is not Closed.
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not Connessione.State = ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

    'Tabella che contiene l'intestazione dell'inserimento
    Private Sub GeneraWindowImpostaOreProgramma_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Header strip: a 60-pixel icon cell whose CSS class comes from Login.Icona, next to the
        ' localized title. Errors are logged and leave the window without a header.
        Try
            Dim TableTitle As New Table
            TableTitle.CssClass = "WhiteTable"
            TableTitle.Width = Unit.Percentage(100)
            TableTitle.CellPadding = 3
            TableTitle.CellSpacing = 0

            Dim RowTitle As New TableRow
            Dim CellTitle As New TableCell
            CellTitle.Width = Unit.Pixel(60)
            Dim IconDiv As New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            CellTitle.Controls.Add(IconDiv)
            RowTitle.Cells.Add(CellTitle)

            CellTitle = New TableCell
            CellTitle.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneimpostaore") Then CellTitle.Text = Language("intestazioneimpostaore") Else CellTitle.Text = "intestazioneimpostaore"
            RowTitle.Cells.Add(CellTitle)
            TableTitle.Rows.Add(RowTitle)

            Window.Controls.Add(TableTitle)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Funzioni"
    'Funzione che imposta le ore del programma
    Private Sub ImpostaOreProgramma()
        ' Saves the posted hours in one transaction on Connessione, then recalculates progress
        ' from programme to phase to order. Any False result or exception rolls everything back
        ' and reports er_forzaore; only a complete run commits and reports ok_forzaore.
        Dim Connessione As New Odbc.OdbcConnection
        ' A second connection with no transaction; only the order-progress update receives it,
        ' alongside the transactional connection.
        Dim ConnessioneRicalcoloAvanzamento As New Odbc.OdbcConnection
        ' Starts as Nothing so the Catch can tell whether a transaction was begun before it calls
        ' Rollback.
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            ConnessioneRicalcoloAvanzamento.ConnectionString = Login.DBAziendaString
            ConnessioneRicalcoloAvanzamento.Open()

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Transazione = Connessione.BeginTransaction

            ' The programme is loaded through the transactional overload; its Chiave, ChiaveFase
            ' and ChiaveOrdine drive every later update.
            Dim Programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(Connessione, Transazione, Request("chiaveprogramma"))
            If Not Programma.Chiave > 0 Then
                Throw New Exception("er_RecuperaProgrammaProduzione_" & Request("chiaveprogramma"))
            End If

            'Corregge eventuali sfasature dell'avanzamento tra programma/fase/ordine
            FunzioniOrdiniProduzione.VerificaAllineamentoAvanzamentoProgrammaFaseOrdine(Connessione, Transazione, Programma)

            ' Each value defaults to 0 when its parameter is missing or blank. Otherwise a decimal
            ' comma is replaced by a point before parsing with FormatoDecimali, so "7,5" is parsed
            ' as "7.5". A value that cannot be parsed throws and rolls the transaction back.
            Dim TotOre As Decimal = 0
            If Not (Request("totore") & "").Trim = "" Then
                TotOre = Decimal.Parse(Request("totore").Replace(",", "."), FormatoDecimali)
            End If

            Dim Pausaord As Decimal = 0
            If Not (Request("pausaord") & "").Trim = "" Then
                Pausaord = Decimal.Parse(Request("pausaord").Replace(",", "."), FormatoDecimali)
            End If

            Dim Pausast As Decimal = 0
            If Not (Request("pausast") & "").Trim = "" Then
                Pausast = Decimal.Parse(Request("pausast").Replace(",", "."), FormatoDecimali)
            End If

            ' Hours are written first, and the progress updates follow in the order programme,
            ' phase, order; a failure at any step skips the rest.
            If Not FunzioniOrdiniProduzione.ImpostaOreProgramma(Connessione, Transazione, Programma.Chiave, TotOre, Pausaord, Pausast) Then
                Throw New Exception("er_ImpostaOreProgramma_" & Request("chiaveprogramma"))
            End If

            If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoProgrammaProduzione(Connessione, Transazione, Programma.Chiave) Then
                Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_" & Programma.Chiave)
            End If

            If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoFaseDiProduzione(Connessione, Transazione, Programma.ChiaveFase) Then
                Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_" & Programma.ChiaveFase)
            End If

            ' The order update takes both connections plus the transaction, with the last argument
            ' passed as False.
            If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoOrdineProduzione(ConnessioneRicalcoloAvanzamento, Connessione, Transazione, Programma.ChiaveOrdine, False) Then
                Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_" & Programma.ChiaveOrdine)
            End If

            ' Reached only after all four updates returned True.
            Transazione.Commit()

            Connessione.Close()
            ConnessioneRicalcoloAvanzamento.Close()

            ' Runs only after the commit and after both connections are closed.
            VaiSchedaOrdine("ok_forzaore")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Guarded because an exception before BeginTransaction, such as a failed Open, leaves
            ' Transazione as Nothing.
            If Transazione IsNot Nothing Then Transazione.Rollback()

            VaiSchedaOrdine("er_forzaore")
        Finally
            ' Closes whatever is still open after an error, since the Catch does not close
            ' connections itself.
            If Not Connessione.State = ConnectionState.Closed Then Connessione.Close()
            If Not ConnessioneRicalcoloAvanzamento.State = ConnectionState.Closed Then ConnessioneRicalcoloAvanzamento.Close()
        End Try
    End Sub

    'Funzione che controlla che tutti i campi siano corretti
    Private Function ControllaDatiImpostaOre() As String
        ' Returns an empty string, the value this file uses for "no validation message"; the error
        ' code comes back only if an exception occurs.
        Try
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "Er_ControllaDatiReportLineaProd"
        End Try
    End Function

#End Region
#End Region

#Region "Ricalcola Imballi da richiesta di vendita"
#Region "Funzioni"
    'Funzione che ricalcola gli imballi
    Private Sub RicalcolaImballiDaRichiestaVendita()
        ' Recalculates packaging for the order named by chiaveordine with one library call. A
        ' False result is turned into an exception so that success and failure share the same
        ' reporting path, and success passes an empty code to VaiSchedaOrdine.
        Try
            Dim Ok As Boolean = FunzioniOrdiniProduzione.RicalcolaImballiDaRichiestaVendita(Request("chiaveordine"))

            If Not Ok Then
                Throw New Exception("er_RicalcolaImballiDaRichiestaVendita")
            End If

            VaiSchedaOrdine("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_ricalcolaimballidarichiestavendita")
        End Try
    End Sub
#End Region
#End Region
#End Region

#Region "Note testata"
#Region "Inserisci e modifica"
#Region "Window"
    'Finestra che contiene la textarea per l'inserimento/modifica della nota di testata
    Private Sub GeneraWindowOperazioniNoteTestata()
        ' Builds one note window for both insert and edit. The title depends on azione, and any
        ' other action leaves it unset. The ids "windownotetestata" and "toolwindownotetestata"
        ' are shared with the keyboard managers below, the close handler and the confirm button
        ' script.
        Try
            'Definisco la window
            Dim Window As New WebWindow.WebWindow(Login, "windownotetestata", True, Request("container2"))

            If (Request("azione") & "") = "inseriscinotatestata" Then
                If Language.ContainsKey("inseriscinota") Then Window.Title = Language("inseriscinota") Else Window.Title = "inseriscinota"
            ElseIf (Request("azione") & "") = "modificanotatestata" Then
                If Language.ContainsKey("modificanota") Then Window.Title = Language("modificanota") Else Window.Title = "modificanota"
            End If

            Window.Width = 900
            Window.Height = 300

            GeneraWindowOperazioniNoteTestata_Tabella(Window)

            Window.OnCloseWindow = "DeActivateActionKeyList('windownotetestata');DeActivateFunctionKeyList('toolwindownotetestata');"

            Me.Controls.Add(Window)

            ' Keyboard managers with no button lists, registered under the same ids that the close
            ' and confirm scripts deactivate.
            Dim KeyList As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windownotetestata")
            Me.Controls.Add(KeyList)

            Dim KeyFunctionList As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindownotetestata")
            Me.Controls.Add(KeyFunctionList)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'Tabella che contiene la textarea della nota
    Private Sub GeneraWindowOperazioniNoteTestata_Tabella(ByRef Window As WebWindow.WebWindow)
        ' The header goes first, then the note text area and a confirm button. Dato stays an empty
        ' Nota unless the action is modificanotatestata, when the stored header note named by
        ' chiavenota is loaded.
        Try
            GeneraWindowOperazioniNoteTestata_Tabella_Intestazione(Window)

            Dim Dato As New PWKernel.FunzioniCommenti.Nota

            If (Request("azione") & "") = "modificanotatestata" Then
                Dato = FunzioniOrdiniProduzione.RecuperaNotaRigaOrdine(Request("chiavenota"), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Testata)
            End If

            Dim TableContainer As New Table
            TableContainer.CssClass = "SmallPadTable"
            TableContainer.Width = Unit.Percentage(100)
            Dim RowContainer As New TableRow
            Dim CellContainer As New TableCell
            CellContainer.CssClass = "PadCell"
            Dim TableData As New Table
            TableData.CssClass = "WhiteTable"
            TableData.CellSpacing = 0
            TableData.CellPadding = 3
            TableData.Width = Unit.Percentage(100)

            Dim Row As New TableRow
            Dim Cell As New TableCell

            ' Spacer row that holds only a non-breaking space.
            Row = New TableRow
            Cell = New TableCell
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)
            TableData.Rows.Add(Row)

            Row = New TableRow
            Row.VerticalAlign = VerticalAlign.Middle

            Cell = New TableCell
            Cell.Width = Unit.Percentage(100)
            Cell.HorizontalAlign = HorizontalAlign.Center
            Dim Textbox As New TextBox
            Textbox.Width = Unit.Percentage(95)
            ' Runs before ID, MaxLength, CssClass, TextMode and Rows are assigned, so those later
            ' settings override any value it gives the same properties.
            Utility.AssegnaAttributiTextNota(Textbox)
            Textbox.ID = "TextNota"
            Textbox.MaxLength = 8000
            Textbox.CssClass = "InputRed"
            Textbox.TextMode = TextBoxMode.MultiLine
            Textbox.Rows = 10

            ' A posted note wins and is passed through ValidateString in Testo mode. Otherwise the
            ' stored note appears only when editing, and a new insert starts empty.
            If Not (Request("nota") & "").Trim = "" Then
                Textbox.Text = Utility.ValidateString(Request("nota") & "", TelnoVan.TelnoVan.MatchType.Testo)
            ElseIf (Request("azione") & "") = "modificanotatestata" Then
                Textbox.Text = Dato.Nota
            End If
            Cell.Controls.Add(Textbox)
            Row.Cells.Add(Cell)
            TableData.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.ColumnSpan = 3
            Dim Button As New HtmlInputButton
            Button.ID = "ButtonConfermaCommento"
            Button.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then Button.Value = Language("conferma") Else Button.Value = "conferma"
            Dim Action As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Action &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            ' The action name is filtered with the Semplice match type, while app and page are
            ' JavaScript-escaped.
            Action &= "&azione=" & Utility.ValidateString(Request("azione") & "", TelnoVan.TelnoVan.MatchType.Semplice)
            Me.GeneraUrl(Action, True, True, False)
            ' The same filtered note key is sent twice: ModificaNotaTestata reads it as chiave,
            ' and this window reads it as chiavenota when it is shown again.
            Action &= "&chiave=" & Utility.ValidateString(Request("chiavenota") & "", TelnoVan.TelnoVan.MatchType.Semplice)
            Action &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            Action &= "&chiavenota=" & Utility.ValidateString(Request("chiavenota") & "", TelnoVan.TelnoVan.MatchType.Semplice)
            ' The note is read from the text area at click time and encoded twice, first by
            ' encodeURIComponent and then by escape; InserisciNotaTestata and ModificaNotaTestata
            ' apply UrlDecode to the nota they receive.
            Action &= "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
            Action &= "&confermato=true"
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windownotetestata');DeActivateFunctionKeyList('toolwindownotetestata');AjaxExecute('" & Action & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownotetestata');")
            Cell.Controls.Add(Button)
            Row.Cells.Add(Cell)
            TableData.Rows.Add(Row)
            CellContainer.Controls.Add(TableData)
            RowContainer.Cells.Add(CellContainer)
            TableContainer.Rows.Add(RowContainer)
            Window.Controls.Add(TableContainer)
            ' The focus target is the text area's client id, built from Me.ClientID in the same
            ' way as in the confirm script.
            Window.AttivaFocus = Me.ClientID & "_TextNota"
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'Tabella che contiene l'intestazione della tabella
    Private Sub GeneraWindowOperazioniNoteTestata_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Same header layout as the hours window, but with the fixed icon class ListeInvio.
        Try
            '---Aggiungo il titolo
            Dim TableTitle As New Table
            TableTitle.CssClass = "WhiteTable"
            TableTitle.Width = Unit.Percentage(100)
            TableTitle.CellPadding = 3
            TableTitle.CellSpacing = 0
            Dim RowTitle As New TableRow
            Dim CellTitle As New TableCell
            CellTitle.Width = Unit.Pixel(60)
            Dim IconDiv As New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv ListeInvio")
            CellTitle.Controls.Add(IconDiv)
            RowTitle.Cells.Add(CellTitle)
            CellTitle = New TableCell
            CellTitle.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionenotetestata") Then CellTitle.Text = Language("intestazionenotetestata") Else CellTitle.Text = "intestazionenotetestata"
            RowTitle.Cells.Add(CellTitle)
            TableTitle.Rows.Add(RowTitle)
            Window.Controls.Add(TableTitle)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Funzioni"
    'Funzione che controlla che la nota di testata non sia vuota
    Private Function ControllaDatiNotaTestata() As String
        ' Returns "at_vuotonota" when nota is missing or blank after trimming, and an empty string
        ' when the note can be saved; "er_ControllaVuotoCommento" comes back only if an exception
        ' occurs.
        Try
            If (Request("nota") & "").Trim = "" Then
                Return "at_vuotonota"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaVuotoCommento"
        End Try
    End Function

    'Funzione che inserisce una nota di testata
    Private Sub InserisciNotaTestata()
        Try
            ' The insert returns a number, and only 0 counts as failure: 0 gives Ok = False, which
            ' leads to er_inseriscinotatestata. The order key comes from chiaveordine, the note
            ' type is Testata and the last argument is False.
            Dim Ok As Boolean = Not (FunzioniOrdiniProduzione.InserisciNotaRigaOrdine(Request("chiaveordine"), System.Web.HttpUtility.UrlDecode(Request("nota")), PWKernel.FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.Testata, False) = 0)

            If Not Ok Then
                Throw New Exception("er_InserisciNotaRigaOrdine")
            End If

            VaiSchedaOrdine("ok_inseriscinotatestata")
        Catch ex As Exception
            VaiSchedaOrdine("er_inseriscinotatestata")
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'Funzione che modifica una nota di testata
    Private Sub ModificaNotaTestata()
        Try
            ' Edits the note whose key arrives as chiave, which the edit window fills from
            ' chiavenota; a False result leads to er_modificanotatestata.
            Dim Ok As Boolean = FunzioniOrdiniProduzione.ModificaNotaRigaOrdine(Request("chiave"), System.Web.HttpUtility.UrlDecode(Request("nota")), PWKernel.FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.Testata, False)

            If Not Ok Then
                Throw New Exception("er_ModificaNotaRigaOrdine")
            End If

            VaiSchedaOrdine("ok_modificanotatestata")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_modificanotatestata")
        End Try
    End Sub
#End Region
#End Region

#Region "Eliminazione"
#Region "Window"
    'Questa sub disegna la window e la tabella che contiene tutti i messaggi
    Private Sub GeneraWindowEliminaNotaTestata()
        Try
            ' A 300x100 yes/no dialog. Both answers post to the same action and differ only in
            ' confermato=true or confermato=false.
            Dim Window As New WebWindow.QuestionWindow(Login, "windoweliminanotatestata")
            Window.Width = 300
            Window.Height = 100
            If Language.ContainsKey("eliminanota") Then Window.Title = Language("eliminanota") Else Window.Title = "eliminanota"

            If Language.ContainsKey("domandaeliminanota") Then Window.Message &= Language("domandaeliminanota") Else Window.Message &= "domandaeliminanota"

            Dim GeneraUrl As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            GeneraUrl &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            GeneraUrl &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Me.GeneraUrl(GeneraUrl, True, True, False)
            ' As in the note window, the note key is forwarded under the name chiave, which
            ' EliminaNotaTestata reads.
            GeneraUrl &= "&chiave=" & Utility.ValidateString(Request("chiavenota") & "", TelnoVan.TelnoVan.MatchType.Semplice)
            GeneraUrl &= "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))

            Window.ActionOnYes = "AjaxExecute('" & GeneraUrl & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Window.ActionOnNo = "AjaxExecute('" & GeneraUrl & "&confermato=false','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"

            Me.Controls.Add(Window)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Funzioni"
    'Funzione che esegue il delete della nota
    Private Sub EliminaNotaTestata()
        Try
            ' Deletes the note by chiave; a False result leads to er_eliminanotatestata, and
            ' success reports ok_eliminanotatestata.
            Dim Ok As Boolean = FunzioniOrdiniProduzione.EliminaNotaRigaOrdine(Request("chiave"))

            If Not Ok Then
                Throw New Exception("er_EliminaNotaRigaOrdine")
            End If

            VaiSchedaOrdine("ok_eliminanotatestata")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminanotatestata")
        End Try
    End Sub
#End Region
#End Region
#End Region
End Class
