' Builds the server-side dialogs for production-order reporting and planning. The XLS
' production-order report is started as a background job, and the page emits a script that asks
' the client to follow that job's progress. The planning-report window collects a production line
' and a date, then posts back to the same action with confermato=true. The planning-confirmation
' window fills a scrollable grid from header, body and footer helpers that share one open ODBC
' connection. Each window method adds to Me.Controls the WebWindow, two KeyboardManager lists
' named after the window, and the Container4/Container5 DIVs that the popup controls render into.
' Every method catches and logs its own exceptions instead of letting them propagate.
Imports System.Web.UI
Imports PWKernel
Imports ControlliGrafici
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan
Imports PopUpRicerca
Imports SelezionaData
Imports WebWindow
Imports System.Data.Odbc
Imports System.Data
Imports System.Web.DataVisualization.Charting
Imports System.Collections.Generic
Imports OnBarcode.Barcode
Imports OnBarcode.Barcode.Web


Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ' *******************************************************
    ' Funzione generica che viene richiamata quando la pagina
    ' ha la necessità di effettuare operazioni lato server
    ' *******************************************************

#Region "Variabili"
    ' Struttura che contiene i dati della login

    ' Classe funzioni sviluppate per pegaso

    ' Dizionario delle risorse localizzate

    Private FunzioniPegasoWeb As FunzioniPegasoWeb

#End Region


#Region "Report Xls Ordini Produzione"

    ''' <summary>
    ''' Adds to the XLS report window a one-row header: a 100-pixel icon cell, whose DIV gets
    ''' Login.Icona as an extra CSS class, and a cell with the explanatory text.
    ''' </summary>
    Private Sub GeneraWindowReportXlsOrdniProduzione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(100)
            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(Icona)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            ' When the translation key is missing, the raw key is shown instead of an empty cell,
            ' so a missing translation stays visible on the page.
            If Language.ContainsKey("spiegazionereportxlsordniproduzione") Then
                Cell.Text = Language("spiegazionereportxlsordniproduzione")
            Else
                Cell.Text = "spiegazionereportxlsordniproduzione"
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)
            Window.Controls.Add(Table)

        Catch ex As Exception

            ' The exception is logged with the current user and then swallowed, so the window is
            ' still rendered, just without this header table.
            Utility.LogRecord(ex, Login.Utente)

        End Try


    End Sub

#End Region

#Region "Elabora Xls Ordini Produzione "

    ''' <summary>
    ''' Starts the "GenerazioneReport" job with the request's filters, then adds a script that calls
    ''' AjaxExecute with azione=aggiornaavanzamento, so the client requests progress for the
    ''' launched job and the generated file.
    ''' </summary>
    Private Sub ReportXlsOrdniProduzione()

        Try

            ' The target path is the generic path plus "OrdiniProd_", the current date as eight
            ' yyyyMMdd digits, and ".xlsx", so reruns on the same day produce the same name. The
            ' path is encrypted once, and the same string goes into both the job parameters and
            ' the client script.
            Dim indirizzofile As String = Utility.CryptData(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & "OrdiniProd_" & DateTime.Now.ToString("yyyyMMdd") & ".xlsx")

            Dim Parametri As String = ""

            ' Login id, session id and the command name "ReportOrdPrz" are separated by spaces,
            ' and the filters after them by hyphens. No field names are included, so each value is
            ' identified only by its position. A missing request item concatenates as empty: with
            ' only numeroordine=12 set, the tail is "12", then seven hyphens, then the encrypted
            ' path.
            Parametri &= Login.IDLogin
            Parametri &= " " & Login.SessionID
            Parametri &= " " & "ReportOrdPrz"
            Parametri &= " " & Request.Item("numeroordine")
            Parametri &= "-" & Request.Item("datainizio")
            Parametri &= "-" & Request.Item("datafine")
            Parametri &= "-" & Request.Item("reparto")
            Parametri &= "-" & Request.Item("lineaproduzione")
            Parametri &= "-" & Request.Item("statoordine")
            ' Appending "" turns a missing componenti value into an empty string, so Trim does not
            ' fail when the parameter is absent.
            Parametri &= "-" & (Request.Item("componenti") & "").Trim
            Parametri &= "-" & indirizzofile
            Dim idjob As Integer
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)


            ' The returned id identifies the job for the later progress request, and a negative
            ' value signals that the launch failed.
            idjob = FunzioniPegasoWeb.LanciaJob(0, "GenerazioneReport", FunzioniPegasoWeb.jobsType.job_command, Login.Azienda, Login.Utente, Date.Now, Login.SessionID, Parametri, "", "", "", True, 0D, 0D)

            ' Throwing here sends control to the Catch, which only logs the error. No script is
            ' added, so the client never starts requesting progress.
            If idjob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If

            ' The request values are JavaScript-encoded because they are placed inside the
            ' single-quoted string literal passed to AjaxExecute. lanciato, chiavejob and
            ' indirizzofile tell the aggiornaavanzamento action which job and file to follow, and
            ' operazioneorigine carries the current azione.
            Dim Script As New HtmlGenericControl("SCRIPT")
            Script.InnerHtml &= "AjaxExecute('app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
            Script.InnerHtml &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
            Script.InnerHtml &= "&azione=aggiornaavanzamento"
            Script.InnerHtml &= "&lanciato=true"
            Script.InnerHtml &= "&chiavejob=" & idjob
            Script.InnerHtml &= "&indirizzofile=" & indirizzofile
            Script.InnerHtml &= "&format=xlsx"
            Script.InnerHtml &= "&operazioneorigine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("azione"))
            Dim Url As String = ""
            ' GeneraUrl starts from an empty string here, and whatever it leaves in Url is
            ' appended to the query before the string literal is closed.
            GeneraUrl(Url, False, False, False)
            Script.InnerHtml &= Url
            ' Closes the URL literal, then passes container2 as the target, POST as the method,
            ' null and false as the remaining arguments.
            Script.InnerHtml &= "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST',null,false);"

            Me.Controls.Add(Script)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region

#Region "Report pianificazione"

    ' *******************************************************
    ' Funzione che genera la finestra che chiede la linea per stampare il report
    ' *******************************************************
    Private Sub GeneraWindowReportPianificazione()

        Try

            ' The window name "windowreportxlspianificazione" is reused by the action
            ' KeyboardManager, and the same name with the "tool" prefix by the function
            ' KeyboardManager. OnCloseWindow and the confirm button deactivate these lists by
            ' name, so all the strings must stay identical.
            Dim WindowReportOrdini As New WebWindow.WebWindow(Login, "windowreportxlspianificazione", True, Request("container2"))
            If Language.ContainsKey("windowreportxlspianificazione") Then
                WindowReportOrdini.Title = Language("windowreportxlspianificazione")
            Else
                WindowReportOrdini.Title = "windowreportxlspianificazione"
            End If
            WindowReportOrdini.Width = 600
            WindowReportOrdini.Height = 200
            GeneraWindowReportPianificazione_Tabella(WindowReportOrdini)
            ' Evento da generare quando si chiude la finestra
            WindowReportOrdini.OnCloseWindow &= "DeActivateActionKeyList('windowreportxlspianificazione');DeActivateFunctionKeyList('toolwindowreportxlspianificazione');"
            Me.Controls.Add(WindowReportOrdini)
            Dim TastiAzione As New KeyboardManager.KeyboardButtonsListAction
            ' The Enter key targets Me.ClientID & "_ButtonConferma", which matches the ID that
            ' GeneraWindowReportPianificazione_Tabella gives the confirm button.
            TastiAzione.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim GestoreAzioni As New KeyboardManager(Login, TastiAzione, "windowreportxlspianificazione")
            Me.Controls.Add(GestoreAzioni)
            Dim GestoreFunzioni As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowreportxlspianificazione")
            Me.Controls.Add(GestoreFunzioni)

            ' The PopupRicerca and SelezionaData controls created in the table helper are given
            ' Me.ClientID & "_Container4" and "_Container5", so these DIV IDs must match those
            ' strings.
            Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ' *******************************************************
    ' Funzione che crea il box di controllo 
    ' *******************************************************
    Private Sub GeneraWindowReportPianificazione_Tabella(ByRef Window As WebWindow.WebWindow)

        Try

            ' Adds the icon header first, then a padded outer table that wraps a white table with
            ' rows for the explanation, the line search, the date and the confirm button.
            GeneraWindowReportPianificazione_Tabella_Intestazione(Window)

            Dim Table As New Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)

            Dim Row As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "PadCell"

            Dim TableWhite As New Table
            TableWhite.CssClass = "WhiteTable"
            TableWhite.Width = Unit.Percentage(100)
            TableWhite.CellPadding = 1
            TableWhite.CellSpacing = 0

            'Traccia
            Dim Riga As New TableRow
            Dim Colonna As New TableCell
            Colonna.Width = Unit.Percentage(100)
            Colonna.ColumnSpan = 4
            Colonna.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionereport_pianificazione") Then
                Colonna.Text = Language("spiegazionereport_pianificazione")
            Else
                Colonna.Text = "spiegazionereport_pianificazione"
            End If
            Riga.Cells.Add(Colonna)
            TableWhite.Rows.Add(Riga)

            Riga = New TableRow
            Colonna = New TableCell
            Colonna.Width = Unit.Percentage(20)
            Colonna.CssClass = "BlueCell"
            If Language.ContainsKey("lineaprod") Then
                Colonna.Text = Language("lineaprod")
            Else
                Colonna.Text = "lineaprod"
            End If
            Riga.Cells.Add(Colonna)
            Colonna = New TableCell
            Colonna.Width = Unit.Percentage(80)

            ' Searches the an_prz_linee source on the company database, filtered to TIPOLINEA='P'
            ' and to the current company, with single selection. Its UI uses the Container4 and
            ' Container5 DIVs added by the window method.
            Dim RicercaLinea As New PopUpRicerca.PopupRicerca(Login, "RicercaLinea", "an_prz_linee", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            RicercaLinea.Filter = "TIPOLINEA='P'"
            RicercaLinea.Width = Unit.Percentage(50)
            RicercaLinea.FiltraDitta = True
            RicercaLinea.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            ' A non-blank lineaprod from the request preselects the line, so a reopened window
            ' keeps the earlier choice.
            If (Request.Item("lineaprod") & "").Trim <> "" Then RicercaLinea.Value = Request.Item("lineaprod")

            Colonna.Controls.Add(RicercaLinea)
            Riga.Cells.Add(Colonna)
            TableWhite.Rows.Add(Riga)

            Riga = New TableRow
            Colonna = New TableCell
            Colonna.CssClass = "BlueCell"
            If Language.ContainsKey("dataconsconf") Then
                Colonna.Text = Language("dataconsconf")
            Else
                Colonna.Text = "dataconsconf"
            End If
            Riga.Cells.Add(Colonna)
            Colonna = New TableCell
            Colonna.VerticalAlign = VerticalAlign.Top
            Dim SelData As New SelezionaData.SelezionaData(Login, "SelData", Me.ClientID & "_Container5", False)
            ' The date is preselected only when dataordine passes Utility.IsDate; otherwise
            ' SelezionaData keeps its own default.
            If Utility.IsDate(Request.Item("dataordine") & "") Then
                SelData.Parse(Request.Item("dataordine"))
            End If
            Colonna.Controls.Add(SelData)
            Riga.Cells.Add(Colonna)
            TableWhite.Rows.Add(Riga)


            Riga = New TableRow
            Colonna = New TableCell
            Colonna.ColumnSpan = 4
            Colonna.HorizontalAlign = HorizontalAlign.Right
            Dim Button As New HtmlInputButton
            Button.ID = "ButtonConferma"
            ' Url is assembled as the body of a JavaScript string literal that the onclick passes
            ' to AjaxExecute. The "'+ ... +'" fragments close and reopen that literal, so the
            ' browser reads the field values at click time, not at render time.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("azione"))
            Url &= "&confermato=true"
            ' The line comes from the popup's hidden field and is URL-encoded, so characters such
            ' as & in a code cannot split the query.
            Url &= "&lineaprod='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLinea_Hidden').value)+'"
            ' Builds dataordine as yyyyMMdd from the three date fields, padding each one. For
            ' example, month 3 and day 7 become 03 and 07, so the value is always
            ' year(4)+month(2)+day(2) digits.
            Url &= "&dataordine=' + PadLeftNumber($('" & Me.ClientID & "_SelData_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelData_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelData_Giorno').value, 2) +'"
            ' GeneraUrl is called with the flags True, True, False and may append further
            ' parameters after the selected line and date.
            GeneraUrl(Url, True, True, False)
            ' The key lists are deactivated before posting, in the same way as OnCloseWindow. The
            ' window name is passed as the fourth argument of AjaxExecute, and the reply returns
            ' to the same azione with confermato=true.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportxlspianificazione');DeActivateFunctionKeyList('toolwindowreportxlspianificazione');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowreportxlspianificazione')")
            Button.Attributes.Add("class", "ButtonBlue")
            Button.Value = Language("conferma")
            Colonna.Controls.Add(Button)
            Riga.Cells.Add(Colonna)
            TableWhite.Rows.Add(Riga)

            Cella.Controls.Add(TableWhite)
            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            Window.Controls.Add(Table)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ' *******************************************************
    ' Funzione che popola l'intestazione
    ' *******************************************************
    Private Sub GeneraWindowReportPianificazione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(100)
            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(Icona)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionereportpianificazione") Then
                Cell.Text = Language("spiegazionereportpianificazione")
            Else
                Cell.Text = "spiegazionereportpianificazione"
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)
            Window.Controls.Add(Table)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try


    End Sub


#End Region

#Region "Conferma Programmazione"

    ''' <summary>
    ''' Builds the planning-confirmation window at 1400 by 600 and passes Errore on to the grid
    ''' footer. It adds the same keyboard managers and container DIVs as the report window, this
    ''' time under the "windowpianificazione" name.
    ''' </summary>
    Private Sub GeneraWindowConfermaProgrammazione(ByVal Errore As String)

        Try

            Dim WindowReportOrdini As New WebWindow.WebWindow(Login, "windowpianificazione", True, Request("container2"))

            If Language.ContainsKey("pianificazioneproduzione") Then
                WindowReportOrdini.Title = Language("pianificazioneproduzione")
            Else
                WindowReportOrdini.Title = "pianificazioneproduzione"
            End If
            WindowReportOrdini.Width = 1400
            WindowReportOrdini.Height = 600

            GeneraWindowConfermaProgrammazione_Tabella(WindowReportOrdini, Errore)

            ' Evento da generare quando si chiude la finestra
            WindowReportOrdini.OnCloseWindow &= "DeActivateActionKeyList('windowpianificazione');DeActivateFunctionKeyList('toolwindowpianificazione');"
            Me.Controls.Add(WindowReportOrdini)

            Dim TastiAzione As New KeyboardManager.KeyboardButtonsListAction
            TastiAzione.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim GestoreAzioni As New KeyboardManager(Login, TastiAzione, "windowpianificazione")
            Me.Controls.Add(GestoreAzioni)
            Dim GestoreFunzioni As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowpianificazione")
            Me.Controls.Add(GestoreFunzioni)


            Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    Private Sub GeneraWindowConfermaProgrammazione_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Errore As String)
        ' The connection is created before the Try so that the Finally can check its state. It is
        ' opened once and shared by the body and footer builders, and the Finally closes it if
        ' anything threw after Open.
        Dim cn As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            GeneraWindowConfermaProgrammazione_Tabella_Intestazione(Window)

            ' Tabella contentitore
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollpianificazione", 400, True, Window.Width, True, True)

            Window.Controls.Add(ScrollTable)
            ScrollTable.Header = GeneraWindowConfermaProgrammazione_Tabella_Header()

            ' The body and footer builders both run on the open connection cn, and the footer also
            ' receives Errore.
            ScrollTable.Body = GeneraWindowConfermaProgrammazione_Tabella_Body(cn)

            ScrollTable.Footer = GeneraWindowConfermaProgrammazione_Tabella_Footer(cn, Errore)

            cn.Close()
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        Finally
            ' After the normal Close at the end of the Try, the state is already Closed, so this
            ' branch only acts when an exception skipped that Close.
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Header for the confirmation window: icon cell plus explanatory text, the same layout as the
    ''' other two headers with a different text key.
    ''' </summary>
    Private Sub GeneraWindowConfermaProgrammazione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow

            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(100)
            Cell.RowSpan = 4
            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(Icona)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionereportconfermapianificazione") Then
                Cell.Text = Language("spiegazionereportconfermapianificazione")
            Else
                Cell.Text = "spiegazionereportconfermapianificazione"
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)
            Window.Controls.Add(Table)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try


    End Sub

    ''' <summary>
    ''' Builds the column header for the confirmation grid. The ten column widths add up to exactly
    ''' 100 percent: 5+10+10+5+7+9+9+20+22+3.
    ''' </summary>
    Private Function GeneraWindowConfermaProgrammazione_Tabella_Header() As WebControls.Table
        Try
            Dim table As New Table
            table.CssClass = "CoolGridSmall"
            table.Width = Unit.Percentage(100)
            table.CellPadding = 1
            table.CellSpacing = 0

            Dim row As New TableRow
            row.CssClass = "HeaderRow"

            Dim cell As New TableHeaderCell
            cell.Width = Unit.Percentage(5)
            cell.CssClass = "textTruncate"
            ' Each label and tooltip falls back to its own key when the Language dictionary has no
            ' entry for it.
            cell.Text = If(Language.ContainsKey("nriga"), Language("nriga"), "nriga")
            cell.ToolTip = If(Language.ContainsKey("numerorigafile"), Language("numerorigafile"), "numerorigafile")
            row.Cells.Add(cell)

            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(10)
            cell.CssClass = "textTruncate"
            cell.Text = If(Language.ContainsKey("nordine"), Language("nordine"), "nordine")
            cell.ToolTip = If(Language.ContainsKey("numeroordine"), Language("numeroordine"), "numeroordine")
            row.Cells.Add(cell)

            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(10)
            cell.CssClass = "textTruncate"
            cell.Text = If(Language.ContainsKey("prodotto"), Language("prodotto"), "prodotto")
            cell.ToolTip = If(Language.ContainsKey("prodotto"), Language("prodotto"), "prodotto")
            row.Cells.Add(cell)

            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(5)
            cell.CssClass = "textTruncate"
            cell.Text = If(Language.ContainsKey("statoordine"), Language("statoordine"), "statoordine")

            row.Cells.Add(cell)

            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(7)
            cell.CssClass = "textTruncate"
            cell.Text = If(Language.ContainsKey("quantita"), Language("quantita"), "quantita")
            cell.ToolTip = If(Language.ContainsKey("quantita"), Language("quantita"), "quantita")
            row.Cells.Add(cell)

            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(9)
            cell.CssClass = "textTruncate"
            cell.Text = If(Language.ContainsKey("datainizio"), Language("datainizio"), "datainizio")
            cell.ToolTip = If(Language.ContainsKey("datainizio"), Language("datainizio"), "datainizio")
            row.Cells.Add(cell)

            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(9)
            cell.CssClass = "textTruncate"
            cell.Text = If(Language.ContainsKey("datafine"), Language("datafine"), "datafine")
            cell.ToolTip = If(Language.ContainsKey("datafine"), Language("datafine"), "datafine")
            row.Cells.Add(cell)

            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(20)
            cell.CssClass = "textTruncate"
            cell.Text = If(Language.ContainsKey("nota"), Language("nota"), "nota")
            row.Cells.Add(cell)

            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(22)
            cell.CssClass = "textTruncate"
            cell.Text = If(Language.ContainsKey("risultato"), Language("risultato"), "risultato")
            cell.ToolTip = If(Language.ContainsKey("listaerrorifile"), Language("listaerrorifile"), "listaerrorifile")
            row.Cells.Add(cell)

            ' The last column holds two buttons instead of text. Both call CheckboxSelection with
            ' container2, true to check every row and false to uncheck every row.
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(3)
            Dim button As New HtmlInputButton
            button.Attributes.Add("class", "ButtonCheck")
            button.Attributes.Add("onclick", "CheckboxSelection(true,'" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "');")
            cell.Controls.Add(button)
            button = New HtmlInputButton
            button.Attributes.Add("class", "ButtonUncheck")
            button.Attributes.Add("onclick", "CheckboxSelection(false,'" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "');")
            cell.Controls.Add(button)
            cell.CssClass = "textTruncate"
            row.Cells.Add(cell)

            table.Rows.Add(row)
            Return table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        ' Reached only after a logged exception, so ScrollTable.Header then receives Nothing.
        Return Nothing
    End Function

#End Region


End Class
