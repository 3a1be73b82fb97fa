' Builds two popup filter windows for Excel reports and generates the production-efficiency
' workbook from the filters it gets back. The efficiency window filters by detection date range,
' department and production lines. The order window adds order number, order status and a
' components flag. Each Genera method creates a WebWindow tied to Request("container2") and fills
' it through a _Tabella method that first adds a header table. It then registers two keyboard
' managers and the empty DIVs Container4 and Container5, which the date pickers and lookups use as
' popup hosts. The confirm button posts a query string with confermato=true back into the same
' container, and ReportXlsEfficienzeProduzione and its VELVORO_ variant read those parameter
' names, build the file and open it for download.
Imports Siberix.ReportWriter
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports OnBarcode.Barcode.WinForms

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' The window is added to Me.Controls before the keyboard managers and the two container DIVs,
    ''' so it comes first among the controls this method adds.
    ''' </summary>
    Private Sub GeneraWindowReportXlsEfficienzeProduzione()
        Try
            Dim Window As WebWindow.WebWindow

            ' The id "windowreportxlsefficienzeproduzione" is repeated in OnCloseWindow, the
            ' keyboard manager and the confirm button's onclick, and the "tool" prefixed id is
            ' used the same way; the strings must stay identical in all places for the key lists
            ' to be switched off.
            Window = New WebWindow.WebWindow(Login, "windowreportxlsefficienzeproduzione", True, Request("container2"))
            ' Labels use the same lookup pattern throughout: when the key is missing from
            ' Language, the raw key is shown instead of failing.
            If Language.ContainsKey("reportxlsefficienzeproduzione") Then Window.Title = Language.Item("reportxlsefficienzeproduzione") Else Window.Title = "reportxlsefficienzeproduzione"
            Window.Width = 600
            Window.Height = 350

            Call GeneraWindowReportXlsEfficienzeProduzione_Tabella(Window)

            ' Closing the window deactivates both key lists registered below, so Enter stops
            ' targeting a confirm button that is no longer shown.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowreportxlsefficienzeproduzione');" _
                               & "DeActivateFunctionKeyList('toolwindowreportxlsefficienzeproduzione');"
            Me.Controls.Add(Window)


            ' Tasti di conferma e annullamento maschera WinZoom.
            ' Sempre attivo
            Dim ActionKeyList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the button whose ID is "ButtonConferma", addressed by this
            ' control's ClientID plus that suffix; renaming the button means changing this string
            ' too.
            ActionKeyList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Manager_Action As New ControlliGrafici.KeyboardManager(Login, ActionKeyList, "windowreportxlsefficienzeproduzione")
            Me.Controls.Add(Manager_Action)
            Dim Manager_Function As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowreportxlsefficienzeproduzione")
            Me.Controls.Add(Manager_Function)

            Dim Container As Htmlcontrols.HtmlGenericControl

            ' These DIV ids, prefixed with Me.ClientID, are the containers passed to every
            ' SelezionaData and PopupRicerca in the window.
            Container = New Htmlcontrols.HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New Htmlcontrols.HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

        Catch ex As Exception
            ' Errors are only logged with the current user, so a failure here leaves the page
            ' without the window and shows no message.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Layout is a header table, then an outer PadTable whose single cell holds a four-column grid
    ''' of label/value pairs: dates, then department and lines, then the confirm row.
    ''' </summary>
    Private Sub GeneraWindowReportXlsEfficienzeProduzione_Tabella(ByRef Window As WebWindow.WebWindow)
        Try

            ' The header is added to the window before the filter table, so it renders above it.
            Call GeneraWindowReportXlsEfficienzeProduzione_Tabella_Intestazione(Window)

            ' Tabella Principale
            Dim Table As New WebControls.Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)

            ' Riga Iniziale
            Dim RowInit As New WebControls.TableRow

            ' Cella Iniziale
            Dim CellInit As New WebControls.TableCell
            CellInit.CssClass = "PadCell"

            ' Tabella di contenimento
            Dim Tab As New WebControls.Table
            Tab.CssClass = "WhiteTable"
            Tab.Width = Unit.Percentage(100)
            Tab.CellPadding = 1
            Tab.CellSpacing = 0

            Dim Row As WebControls.TableRow
            Dim Cell As WebControls.TableCell
            Dim Label As WebControls.Label

            ' Data rilevazione
            Row = New WebControls.TableRow

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("datarilev") Then Cell.Text = Language.Item("datarilev") Else Cell.Text = "datarilev"
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(30)
            Label = New WebControls.Label ' da
            Label.Text = " da "
            Cell.Controls.Add(Label)
            ' The picker's parts are read on click as Me.ClientID & "_SelDataInizio_Anno", "_Mese"
            ' and "_Giorno", so its ID must match the confirm script below.
            Dim SelDataInizio As New SelezionaData.SelezionaData(Login, "SelDataInizio", Me.ClientID & "_Container5", False)
            SelDataInizio.Width = Unit.Percentage(80)
            SelDataInizio.HighLight = True
            ' A request date is reused only if Utility.IsDate accepts it; & "" turns a missing
            ' parameter into an empty string. Otherwise the default is today minus (DayOfWeek + 1)
            ' days, e.g. Wednesday (3) minus 4 days, which is the previous Saturday, passed to
            ' Utility.FirstDayOfWeek and formatted yyyyMMdd.
            If Utility.IsDate(Request("datainizio") & "") Then SelDataInizio.Parse(Request("datainizio")) Else SelDataInizio.Parse(Utility.FirstDayOfWeek(Date.Now.AddDays(-Date.Now.DayOfWeek - 1)).ToString("yyyyMMdd"))
            Cell.Controls.Add(SelDataInizio)
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            ' Both date cells reuse the "datarilev" label; only the " da " and " a " labels tell
            ' the start and end apart.
            If Language.ContainsKey("datarilev") Then Cell.Text = Language.Item("datarilev") Else Cell.Text = "datarilev"
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(30)
            Label = New WebControls.Label ' a
            Label.Text = " a "
            Cell.Controls.Add(Label)
            Dim SelDataFine As New SelezionaData.SelezionaData(Login, "SelDataFine", Me.ClientID & "_Container5", False)
            SelDataFine.Width = Unit.Percentage(80)
            SelDataFine.HighLight = True
            ' Default end date is yesterday, in the same yyyyMMdd form as the start.
            If Utility.IsDate(Request("datafine") & "") Then SelDataFine.Parse(Request("datafine")) Else SelDataFine.Parse(Date.Now.AddDays(-1).ToString("yyyyMMdd"))
            Cell.Controls.Add(SelDataFine)
            Row.Cells.Add(Cell)

            Tab.Rows.Add(Row)

            ' Filtri di selezione
            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("reparto") Then Cell.Text = Language.Item("reparto") Else Cell.Text = "reparto"
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(30)
            ' Department lookup over "an_prz_reparti" using the company database string; its
            ' selection is read on click from the hidden field Me.ClientID &
            ' "_RicercaReparto_Hidden".
            Dim RicercaReparto As New PopUpRicerca.PopupRicerca(Login, "RicercaReparto", "an_prz_reparti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            RicercaReparto.Width = Unit.Percentage(80)
            ' Prefilled only from a non-blank request value, so a reposted window keeps the chosen
            ' department.
            If (Request("reparto") & "").Trim <> "" Then RicercaReparto.Value = Request("reparto")
            Cell.Controls.Add(RicercaReparto)
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("lineaproduzione") Then Cell.Text = Language.Item("lineaproduzione") Else Cell.Text = "lineaproduzione"
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell
            Dim RicercaLineaProduzione As New PopUpRicerca.PopupRicerca(Login, "RicercaLineaProduzione", "an_prz_linee", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            RicercaLineaProduzione.Width = Unit.Percentage(80)
            ' Several lines can be picked; the hidden field's content is sent as one encoded
            ' string and reaches the report as a single lineaproduzione argument.
            RicercaLineaProduzione.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If (Request("lineaproduzione") & "").Trim <> "" Then RicercaLineaProduzione.Value = Request("lineaproduzione")
            Cell.Controls.Add(RicercaLineaProduzione)
            Row.Cells.Add(Cell)
            Tab.Rows.Add(Row)

            ' Pulsante di Conferma
            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            ' Spans all four grid columns so the button sits at the right edge.
            Cell.ColumnSpan = 4
            Cell.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            Dim Url As String
            ' Server-known values are escaped here with Uri.EscapeDataString. The later parts are
            ' JavaScript source: each "'+ ... +'" closes the string literal inside
            ' AjaxExecute('...') and splices in an expression evaluated at click time.
            Url = "app=" & Uri.EscapeDataString(Request("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            Url &= "&confermato=true"
            ' The date is assembled in the browser as yyyyMMdd: PadLeftNumber pads year to 4 and
            ' month and day to 2, so 2024, 3, 5 gives "20240305", the form that Parse and CInt
            ' expect on the server.
            Url &= "&datainizio='+ PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Giorno').value, 2)+'"
            Url &= "&datafine='+ PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Giorno').value, 2)+'"
            ' encodeURIComponent keeps separators inside the lookup values from splitting the
            ' query string.
            Url &= "&reparto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaReparto_Hidden').value)+'"
            Url &= "&lineaproduzione='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLineaProduzione_Hidden').value)+'"
            Call GeneraUrl(Url, True, True, False)
            ' The click first deactivates both key lists, then posts the query to container2.
            ' container2 is escaped with JavaScriptStringEncode because it lands inside a
            ' JavaScript string literal.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportxlsefficienzeproduzione');" _
                                                   & "DeActivateFunctionKeyList('toolwindowreportxlsefficienzeproduzione');" _
                                                   & "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowreportxlsefficienzeproduzione')")
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Unlike the other labels, this lookup has no ContainsKey fallback, so "conferma" must
            ' exist in Language.
            ButtonConferma.Value = Language.Item("conferma")
            Cell.Controls.Add(ButtonConferma)
            Row.Cells.Add(Cell)
            Tab.Rows.Add(Row)

            ' Nesting order: grid into the padded cell, cell into the row, row into the outer
            ' table, and the outer table into the window after the header.
            CellInit.Controls.Add(Tab)
            RowInit.Cells.Add(CellInit)
            Table.Rows.Add(RowInit)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header row: a 100-pixel icon cell and a BlueCell holding the localized explanation text for
    ''' this report.
    ''' </summary>
    Private Sub GeneraWindowReportXlsEfficienzeProduzione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try

            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As WebControls.TableRow
            Dim Cell As WebControls.TableCell


            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Pixel(100)

            Dim Icon As New Htmlcontrols.HtmlGenericControl("DIV")
            ' The class combines the fixed IconDiv style with the icon class carried by
            ' Login.Icona.
            Icon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(Icon)

            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.CssClass = "BlueCell"


            If Language.ContainsKey("spiegazionereportxlsefficienzeproduzione") Then Cell.Text = Language.Item("spiegazionereportxlsefficienzeproduzione") Else Cell.Text = "spiegazionereportxlsefficienzeproduzione"

            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when both dates pass Utility.IsDate. Otherwise nothing is emitted and nothing is
    ''' logged, so an invalid range gives no visible feedback.
    ''' </summary>
    Private Sub ReportXlsEfficienzeProduzione()
        Try
            If Utility.IsDate(Request("datainizio")) AndAlso Utility.IsDate(Request("datafine")) Then

                Dim report As New ReportXlsEfficienzeProduzione(Login, Language, ListaFunzioni)
                ' The dates go through CInt, so they must be digit strings such as "20240305",
                ' which becomes 20240305. Department and lines are passed as strings, empty when
                ' absent.
                Dim risultato As String = report.GeneraReport(CInt(Request("datainizio")), CInt(Request("datafine")), Request("reparto") & "", Request("lineaproduzione") & "")
                ' An empty or blank path from GeneraReport counts as failure. The exception only
                ' carries a message key and is caught and logged below.
                If (risultato.Trim = "") Then
                    Throw New Exception("er_GeneraReportExcel")
                End If

                Dim Script As New Htmlcontrols.HtmlGenericControl("SCRIPT")
                ' Turns the returned file path into a URL: the exact prefix RootPath\PWNET is
                ' removed and backslashes become slashes. For example,
                ' "<RootPath>\PWNET\tmp\r.xlsx" becomes "/tmp/r.xlsx", and Login.AliasWeb is
                ' prepended. Because every run targets the browser window named "Download", the
                ' same window is reused.
                Script.InnerHtml = "window.open('" & Login.AliasWeb & risultato.Replace(IO.Path.Combine(Login.RootPath, "PWNET"), "").Replace("\", "/").Replace("\", "/") & "','Download');"
                Me.Controls.Add(Script)

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ReportXlsEfficienzeProduzione, but uses the VELVORO_ report class with the
    ''' same parameters.
    ''' </summary>
    Private Sub VELVORO_ReportXlsEfficienzeProduzione()
        Try
            ' Same silent guard as the standard method: no report unless both dates are valid.
            If Utility.IsDate(Request("datainizio")) AndAlso Utility.IsDate(Request("datafine")) Then

                ' Only the report class differs; the constructor and GeneraReport arguments are
                ' identical, so both classes receive the same yyyyMMdd integers and filter
                ' strings.
                Dim report As New VELVORO_ReportXlsEfficienzeProduzione(Login, Language, ListaFunzioni)
                Dim risultato As String = report.GeneraReport(CInt(Request("datainizio")), CInt(Request("datafine")), Request("reparto") & "", Request("lineaproduzione") & "")
                If (risultato.Trim = "") Then
                    Throw New Exception("er_GeneraReportExcel")
                End If

                Dim Script As New Htmlcontrols.HtmlGenericControl("SCRIPT")
                ' Same path-to-URL conversion as the standard method; both depend on the file
                ' being produced under RootPath\PWNET.
                Script.InnerHtml = "window.open('" & Login.AliasWeb & risultato.Replace(IO.Path.Combine(Login.RootPath, "PWNET"), "").Replace("\", "/").Replace("\", "/") & "','Download');"
                Me.Controls.Add(Script)

            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same structure as the efficiency window, with its own id "windowreportxlsordniproduzione"
    ''' and a 750x190 size for the wider three-row grid.
    ''' </summary>
    Private Sub GeneraWindowReportXlsOrdniProduzione()
        Try
            Dim Window As WebWindow.WebWindow

            Window = New WebWindow.WebWindow(Login, "windowreportxlsordniproduzione", True, Request("container2"))
            If Language.ContainsKey("reportxlsordniproduzione") Then Window.Title = Language.Item("reportxlsordniproduzione") Else Window.Title = "reportxlsordniproduzione"
            Window.Width = 750
            Window.Height = 190

            Call GeneraWindowReportXlsOrdniProduzione_Tabella(Window)

            ' Closing deactivates the key lists named after this window's id, which must match the
            ' managers registered below.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowreportxlsordniproduzione');" _
                               & "DeActivateFunctionKeyList('toolwindowreportxlsordniproduzione');"
            Me.Controls.Add(Window)


            ' Tasti di conferma e annullamento maschera WinZoom.
            ' Sempre attivo
            Dim ActionKeyList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The confirm button in this window also has the ID ButtonConferma, so Enter targets
            ' it with the same client id.
            ActionKeyList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Manager_Action As New ControlliGrafici.KeyboardManager(Login, ActionKeyList, "windowreportxlsordniproduzione")
            Me.Controls.Add(Manager_Action)
            Dim Manager_Function As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowreportxlsordniproduzione")
            Me.Controls.Add(Manager_Function)

            Dim Container As Htmlcontrols.HtmlGenericControl

            ' The same Container4 and Container5 ids are created here as in the efficiency window,
            ' since this window's lookups and pickers reference them too.
            Container = New Htmlcontrols.HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New Htmlcontrols.HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Grid rows: order number with the date range in one cell, then department and lines, then
    ''' status and components, then the confirm row.
    ''' </summary>
    Private Sub GeneraWindowReportXlsOrdniProduzione_Tabella(ByRef Window As WebWindow.WebWindow)
        Try

            Call GeneraWindowReportXlsOrdniProduzione_Tabella_Intestazione(Window)

            ' Tabella Principale
            Dim Table As New WebControls.Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)

            ' Riga Iniziale
            Dim RowInit As New WebControls.TableRow

            ' Cella Iniziale
            Dim CellInit As New WebControls.TableCell
            CellInit.CssClass = "PadCell"

            ' Tabella di contenimento
            Dim Tab As New WebControls.Table
            Tab.CssClass = "WhiteTable"
            Tab.Width = Unit.Percentage(100)
            Tab.CellPadding = 1
            Tab.CellSpacing = 0

            Dim Row As WebControls.TableRow
            Dim Cell As WebControls.TableCell

            ' numero ordine
            Row = New WebControls.TableRow

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("numeroordine") Then Cell.Text = Language.Item("numeroordine") Else Cell.Text = "numeroordine"
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(30)
            Dim Numeroordine As New WebControls.TextBox
            ' Read on click as Me.ClientID & "_TextNumeroOrdine"; its value is sent encoded as
            ' numeroordine.
            Numeroordine.ID = "TextNumeroOrdine"
            Numeroordine.Width = Unit.Percentage(85)
            Numeroordine.CssClass = "FieldSearch"
            If (Request("numeroordine") & "").Trim <> "" Then Numeroordine.Text = Request("numeroordine")
            Cell.Controls.Add(Numeroordine)
            Row.Cells.Add(Cell)

            ' Data ordine

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("dataordine") Then Cell.Text = Language.Item("dataordine") Else Cell.Text = "dataordine"
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(30)
            Dim SelDataInizio As New SelezionaData.SelezionaData(Login, "SelDataInizio", Me.ClientID & "_Container5", False)
            SelDataInizio.HighLight = True
            ' Both pickers share one cell and use the inline style, separated by the localized "a"
            ' word padded with non-breaking spaces.
            SelDataInizio.CssClass = "SelezionaDataInLine"
            ' Defaults cover January 1 of last year to December 31 of next year. The digits in
            ' "yyyy0101" and "yyyy1231" are literal, so in 2024 the range is 20230101 to 20251231.
            If Utility.IsDate(Request("datainizio") & "") Then SelDataInizio.Parse(Request("datainizio")) Else SelDataInizio.Parse(Date.Now.AddYears(-1).ToString("yyyy0101"))
            Cell.Controls.Add(SelDataInizio)
            Dim LblSpace As New WebControls.Label
            LblSpace.Text = "&nbsp;"
            If Language.ContainsKey("a") Then LblSpace.Text &= Language.Item("a") Else LblSpace.Text &= "a"
            LblSpace.Text &= "&nbsp;"
            Cell.Controls.Add(LblSpace)
            Dim SelDataFine As New SelezionaData.SelezionaData(Login, "SelDataFine", Me.ClientID & "_Container5", False)
            SelDataFine.HighLight = True
            SelDataFine.CssClass = "SelezionaDataInLine"
            If Utility.IsDate(Request("datafine") & "") Then SelDataFine.Parse(Request("datafine")) Else SelDataFine.Parse(Date.Now.AddYears(1).ToString("yyyy1231"))
            Cell.Controls.Add(SelDataFine)
            Row.Cells.Add(Cell)

            Tab.Rows.Add(Row)

            ' Filtri di selezione
            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("reparto") Then Cell.Text = Language.Item("reparto") Else Cell.Text = "reparto"
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(30)
            Dim RicercaReparto As New PopUpRicerca.PopupRicerca(Login, "RicercaReparto", "an_prz_reparti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            RicercaReparto.Width = Unit.Percentage(80)
            If (Request("reparto") & "").Trim <> "" Then RicercaReparto.Value = Request("reparto")
            Cell.Controls.Add(RicercaReparto)
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("lineaproduzione") Then Cell.Text = Language.Item("lineaproduzione") Else Cell.Text = "lineaproduzione"
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell
            Dim RicercaLineaProduzione As New PopUpRicerca.PopupRicerca(Login, "RicercaLineaProduzione", "an_prz_linee", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            RicercaLineaProduzione.Width = Unit.Percentage(80)
            RicercaLineaProduzione.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If (Request("lineaproduzione") & "").Trim <> "" Then RicercaLineaProduzione.Value = Request("lineaproduzione")
            Cell.Controls.Add(RicercaLineaProduzione)
            Row.Cells.Add(Cell)
            Tab.Rows.Add(Row)

            ' statoordine e componenti
            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("statoordine") Then Cell.Text = Language.Item("statoordine") Else Cell.Text = "statoordine"
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(30)
            ' The empty first item posts an empty statoordine. The other items post the codes C,
            ' R, I, F and Z, and their captions are fixed text, not read from Language.
            Dim CheckStato As New WebControls.DropDownList
            CheckStato.Width = Unit.Percentage(80)
            CheckStato.ID = "DropStatoOrdine"
            CheckStato.Items.Add(New WebControls.ListItem("", ""))
            CheckStato.Items.Add(New WebControls.ListItem("Confermati", "C"))
            CheckStato.Items.Add(New WebControls.ListItem("Rilasciati", "R"))
            CheckStato.Items.Add(New WebControls.ListItem("In corso..", "I"))
            CheckStato.Items.Add(New WebControls.ListItem("Chiusi", "F"))
            CheckStato.Items.Add(New WebControls.ListItem("Aperti", "Z"))
            Cell.Controls.Add(CheckStato)
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(20)
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("stampacomponenti") Then Cell.Text = Language.Item("stampacomponenti") Else Cell.Text = "stampacomponenti"
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            Dim CheckComponenti As New HtmlInputCheckBox
            CheckComponenti.ID = "CheckComponenti"
            CheckComponenti.Attributes.Add("class", "inputcheck")
            ' A request value takes precedence, then the STAMPACOMPONENTI entry of ListaFunzioni.
            ' Boolean.Parse accepts only true or false in any case, so other text throws and the
            ' catch below drops the filter table, leaving only the header.
            If (Request("componenti") & "").Trim <> "" Then
                CheckComponenti.Checked = Boolean.Parse((Request("componenti") & "").Trim)
            Else
                If ListaFunzioni.ContainsKey("STAMPACOMPONENTI") AndAlso (ListaFunzioni("STAMPACOMPONENTI") & "").Trim <> "" Then CheckComponenti.Checked = Boolean.Parse((ListaFunzioni("STAMPACOMPONENTI") & "").Trim)
            End If

            Cell.Controls.Add(CheckComponenti)
            Row.Cells.Add(Cell)
            Tab.Rows.Add(Row)

            ' Pulsante di Conferma
            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.ColumnSpan = 4
            Cell.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            Dim Url As String
            Url = "app=" & Uri.EscapeDataString(Request("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            Url &= "&confermato=true"
            Url &= "&numeroordine='+encodeURIComponent($('" & Me.ClientID & "_TextNumeroOrdine').value)+'"
            ' Same client-side yyyyMMdd assembly as the efficiency window, using this window's
            ' picker ids.
            Url &= "&datainizio='+ PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Giorno').value, 2)+'"
            Url &= "&datafine='+ PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Giorno').value, 2)+'"
            Url &= "&reparto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaReparto_Hidden').value)+'"
            Url &= "&lineaproduzione='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLineaProduzione_Hidden').value)+'"
            ' Sends the selected option's value, one of the codes above or empty.
            Url &= "&statoordine='+ encodeURIComponent($('" & Me.ClientID & "_DropStatoOrdine').value)+'"
            ' The checkbox is reached as a global variable named by its client id rather than
            ' through $(). Its checked state encodes to "true" or "false", which Boolean.Parse
            ' accepts on repost.
            Url &= "&componenti='+encodeURIComponent(" & Me.ClientID & "_CheckComponenti.checked) +'"
            Call GeneraUrl(Url, True, True, False)
            ' Same click sequence as the efficiency window: deactivate this window's key lists,
            ' then post to container2 with this window's id.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportxlsordniproduzione');" _
                                                   & "DeActivateFunctionKeyList('toolwindowreportxlsordniproduzione');" _
                                                   & "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowreportxlsordniproduzione')")
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ButtonConferma.Value = Language.Item("conferma")
            Cell.Controls.Add(ButtonConferma)
            Row.Cells.Add(Cell)
            Tab.Rows.Add(Row)

            CellInit.Controls.Add(Tab)
            RowInit.Cells.Add(CellInit)
            Table.Rows.Add(RowInit)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
