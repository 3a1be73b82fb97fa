' Builds two windows and the report handlers behind one of them. The scrap-report window shows a
' year box plus a plant or production-line search, depending on the azione request value. Its PDF
' and Excel buttons post azione, anno and impianto or linea back, with confermato set to pdf or
' excel. The handlers then check the year and the key, ask a ReportScartiProd or
' VELVORO_ReportScartiProd object for a file, and add a script that opens it. The withdrawal
' window loads the order and its bills over ODBC, and reposts itself whenever the quantity box
' changes. Every method catches exceptions and only passes them to Utility.LogRecord.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan
Imports PWKernel
Imports WebWindow
Imports System.IO
Imports System.Data.odbc
Imports PopUpRicerca
Imports ControlliGrafici
Imports Siberix.ReportServices

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


#Region "Report scarti produzione"

    ''' <summary>
    ''' Builds the filter window for the scrap report. It filters by plant when azione is
    ''' generareportscartiprodimpianto or its velvoro_ variant, and by production line otherwise.
    ''' Exceptions are only logged, so a failure leaves a partly built window.
    ''' </summary>
    Private Sub GeneraWindowReportScartiProd_Tabella(ByRef Window As WebWindow.WebWindow)
        Try


            ' The header is added to Window before Table1, so the explanation and icon render
            ' above the filters.
            GeneraWindowReportScartiProd_Tabella_Intestazione(Window)

            ' The outer table holds one padded cell, which wraps the whole filter table.
            Dim Table1 As New System.Web.UI.WebControls.Table
            Table1.CssClass = "PadTable"
            Table1.Width = Unit.Percentage(100)
            Dim RowPrinc As TableRow
            Dim CellPrinc As TableCell


            RowPrinc = New TableRow
            CellPrinc = New TableCell
            CellPrinc.CssClass = "PadCell"

            Dim TableFilters As New Table
            TableFilters.CssClass = "WhiteTable"
            TableFilters.Width = Unit.Percentage(100)
            TableFilters.CellPadding = 1
            TableFilters.CellSpacing = 0

            Dim RowFilters As TableRow

            ' The first row is a blank spacer. Its ColumnSpan of 5 matches the five cells of the
            ' filter row: label, search, year label, year box and an empty filler.
            RowFilters = New TableRow

            Dim CellFilters As New TableCell
            CellFilters.ColumnSpan = 5
            CellFilters.HorizontalAlign = HorizontalAlign.Right
            CellFilters.Text &= "&nbsp;"
            RowFilters.Cells.Add(CellFilters)

            TableFilters.Rows.Add(RowFilters)

            'FILTRI
            RowFilters = New TableRow

            CellFilters = New TableCell
            CellFilters.Width = Unit.Pixel(100)
            ' This plant-or-line test is repeated when the popup and both button URLs are built.
            ' All copies must agree, or the label, the search control and the posted parameter
            ' would refer to different things.
            If Request("azione") = "generareportscartiprodimpianto" OrElse Request("azione") = "velvoro_generareportscartiprodimpianto" Then
                ' A missing translation falls back to the key itself, the same pattern used for
                ' every caption in this file.
                If Language.ContainsKey("impianto") Then
                    CellFilters.Text = Language.Item("impianto")
                Else
                    CellFilters.Text = "impianto"
                End If
            Else
                If Language.ContainsKey("lineaproduzione") Then
                    CellFilters.Text = Language.Item("lineaproduzione")
                Else
                    CellFilters.Text = "lineaproduzione"
                End If
            End If
            RowFilters.Cells.Add(CellFilters)

            CellFilters = New TableCell
            CellFilters.Width = Unit.Pixel(250)
            If Request("azione") = "generareportscartiprodimpianto" OrElse Request("azione") = "velvoro_generareportscartiprodimpianto" Then
                ' The button scripts below read the element ClientID_RicercaImpianto_Hidden, so
                ' this popup ID and that string must change together.
                Dim PopUpRicImpianto As New PopUpRicerca.PopupRicerca(Login, "RicercaImpianto", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
                PopUpRicImpianto.Width = Unit.Percentage(90)
                CellFilters.Controls.Add(PopUpRicImpianto)
            Else
                Dim PopUpRicLinea As New PopUpRicerca.PopupRicerca(Login, "RicercaLinea", "an_prz_linee", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
                PopUpRicLinea.Width = Unit.Percentage(90)
                ' Autocompletion starts after one typed character; only the line search sets this
                ' and SelectionMode.
                PopUpRicLinea.NumeroMinimoCaratteriXAutocompletamentoValue = 1
                PopUpRicLinea.SelectionMode = 2
                CellFilters.Controls.Add(PopUpRicLinea)
            End If
            RowFilters.Cells.Add(CellFilters)

            CellFilters = New TableCell
            CellFilters.Width = Unit.Pixel(80)
            If Language.ContainsKey("anno") Then CellFilters.Text = Language.Item("anno") Else CellFilters.Text = "anno"
            RowFilters.Cells.Add(CellFilters)

            CellFilters = New TableCell
            CellFilters.Width = Unit.Pixel(80)
            ' Inside this user control the box renders as ClientID_TextAnno, the id the button
            ' scripts read. It starts at Date.Now.Year.
            Dim Text As New TextBox
            Text.ID = "TextAnno"
            Text.Width = Unit.Percentage(90)
            Text.Text = Date.Now.Year
            Text.Attributes.Add("class", "InputWhite")
            Text.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            CellFilters.Controls.Add(Text)
            RowFilters.Cells.Add(CellFilters)

            ' This empty cell completes the five-column row.
            CellFilters = New TableCell
            RowFilters.Cells.Add(CellFilters)

            TableFilters.Rows.Add(RowFilters)

            RowFilters = New TableRow

            CellFilters = New TableCell
            CellFilters.ColumnSpan = 5
            CellFilters.HorizontalAlign = HorizontalAlign.Right
            CellFilters.Text &= "&nbsp;"
            RowFilters.Cells.Add(CellFilters)

            TableFilters.Rows.Add(RowFilters)

            RowFilters = New TableRow

            CellFilters = New TableCell
            CellFilters.ColumnSpan = 5
            CellFilters.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonPdf As New HtmlControls.HtmlInputButton
            ButtonPdf.ID = "ButtonConferma"
            ButtonPdf.Attributes.Add("class", "ButtonRed")
            ' The server values are JavaScript-string-encoded because Url ends up inside a
            ' single-quoted JS literal in onclick.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' The quote closes the JS literal and concatenates encodeURIComponent of the box
            ' value. The year is therefore read when the button is clicked, not when the page is
            ' rendered. For example, typing 2023 posts anno=2023.
            Url &= "&anno='+ encodeURIComponent($('" & Me.ClientID & "_TextAnno').value)+'"
            If Request.Item("azione").Trim = "generareportscartiprodimpianto" OrElse Request.Item("azione").Trim = "velvoro_generareportscartiprodimpianto" Then
                Url &= "&impianto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaImpianto_Hidden').value)+'"
            Else
                Url &= "&linea='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLinea_Hidden').value)+'"
            End If
            GeneraUrl(Url, False, True, False)
            ' Clicking first turns off both keyboard lists of the window. It then posts Url plus
            ' confermato=pdf, with the response going to the element named by the container2
            ' request value.
            ButtonPdf.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportscartiprod');DeActivateFunctionKeyList('toolwindowreportscartiprod');AjaxExecute('" & Url & "&confermato=pdf','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowreportscartiprod');")
            ButtonPdf.Value = "Genera pdf"
            CellFilters.Controls.Add(ButtonPdf)

            Dim ButtonExcel As New HtmlControls.HtmlInputButton
            ButtonExcel.Attributes.Add("class", "ButtonGreen")
            ' Url is rebuilt from scratch for the Excel button, with the same parameters. Only
            ' confermato=excel at the end differs.
            Url = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&anno='+ encodeURIComponent($('" & Me.ClientID & "_TextAnno').value)+'"
            If Request("azione") = "generareportscartiprodimpianto" OrElse Request("azione").Trim = "velvoro_generareportscartiprodimpianto" Then
                Url &= "&impianto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaImpianto_Hidden').value)+'"
            Else
                Url &= "&linea='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLinea_Hidden').value)+'"
            End If
            GeneraUrl(Url, False, True, False)
            ButtonExcel.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportscartiprod');DeActivateFunctionKeyList('toolwindowreportscartiprod');AjaxExecute('" & Url & "&confermato=excel','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowreportscartiprod');")
            ButtonExcel.Value = "Genera excel"
            CellFilters.Controls.Add(ButtonExcel)

            RowFilters.Cells.Add(CellFilters)

            TableFilters.Rows.Add(RowFilters)

            CellPrinc.Controls.Add(TableFilters)
            RowPrinc.Cells.Add(CellPrinc)
            Table1.Rows.Add(RowPrinc)

            ' Table1 is added only after every filter control exists. An exception before this
            ' point leaves the window with the header only.
            Window.Controls.Add(Table1)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header row: a 100px cell with a div whose class is IconDiv plus Login.Icona, then
    ''' the text stored under spiegazionereportscartiprod.
    ''' </summary>
    Private Sub GeneraWindowReportScartiProd_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table1 As New System.Web.UI.WebControls.Table
            Table1.CssClass = "WhiteTable"
            Table1.Width = Unit.Percentage(100)
            Table1.CellPadding = 3
            Table1.CellSpacing = 3

            Dim Row1 As TableRow
            Dim Cell1 As TableCell

            Row1 = New TableRow
            Cell1 = New TableCell
            Cell1.Width = Unit.Pixel(100)
            Cell1.RowSpan = 2
            Dim Icon As New HtmlGenericControl("DIV")
            Icon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell1.Controls.Add(Icon)
            Row1.Cells.Add(Cell1)
            Cell1 = New TableCell
            If Language.ContainsKey("spiegazionereportscartiprod") Then Cell1.Text = Language.Item("spiegazionereportscartiprod") Else Cell1.Text = "spiegazionereportscartiprod"
            Row1.Cells.Add(Cell1)
            Table1.Rows.Add(Row1)

            Window.Controls.Add(Table1)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub VELVORO_GeneraReportPDFScartiProdImpianto()
        Try
            ' AndAlso makes impianto be checked only after anno passes Utility.IsYear. If either
            ' check fails, nothing is rendered and nothing is logged. A missing impianto makes
            ' Trim throw on Nothing, and the catch below logs that.
            If Utility.IsYear(Request("anno")) AndAlso Request("impianto").Trim <> "" Then
                Dim Report As New VELVORO_ReportScartiProd(Login, Language, ListaParametri)
                ' The plant goes in the second argument and the line argument stays empty. The
                ' line handlers do the reverse.
                Dim FilePDF As String = Report.GeneraReportPDF(Request("anno"), Request("impianto"), "")
                ' An empty result is turned into an exception whose message is a key. It is caught
                ' and logged below, so the user gets no window at all.
                If FilePDF.Trim = "" Then Throw New Exception("er_GeneraReportPDF")
                Dim Script As New HtmlGenericControl("SCRIPT")
                ' The returned file value is put unchanged into the fileviewer.aspx query, and the
                ' injected script opens it in a new window.
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePDF & "&mime=pdf');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub VELVORO_GeneraReportExcelScartiProdImpianto()
        Try
            ' The report object is created before the checks, so its constructor runs even for
            ' input that is then rejected.
            Dim Report As New VELVORO_ReportScartiProd(Login, Language, ListaParametri)
            Dim PathReportScartiProd As String = ""
            If Utility.IsYear(Request("anno")) AndAlso Request("impianto").Trim <> "" Then
                ' The plant Excel report also forwards mese, settimana, giorno and modoclick. The
                ' window's button sends none of them: the report then covers the whole year.
                PathReportScartiProd = Report.GeneraReportExcel(Request("anno"), Request("mese"), Request("settimana"), Request("giorno"), Request("impianto"), "", Request("modoclick"))
                If PathReportScartiProd.Trim = "" Then Throw New Exception("er_GeneraReportExcel")
                Dim Script As New HtmlGenericControl("SCRIPT")
                ' The returned path is decrypted, the physical prefix RootPath\PWNET is removed,
                ' and backslashes become slashes before Login.AliasWeb is prepended. For example,
                ' with RootPath C:\site, C:\site\PWNET\tmp\a.xlsx becomes AliasWeb &
                ' "/tmp/a.xlsx". The window name 'Download' makes repeated clicks reuse one
                ' browser window.
                Script.InnerHtml = "window.open('" & Login.AliasWeb & Utility.DecryptData(PathReportScartiProd).Replace(IO.Path.Combine(Login.RootPath, "PWNET"), "").Replace("\", "/").Replace("\", "/") & "','Download');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the VELVORO_ plant PDF, but using ReportScartiProd.
    ''' </summary>
    Private Sub GeneraReportPDFScartiProdImpianto()
        Try
            If Utility.IsYear(Request("anno")) AndAlso Request("impianto").Trim <> "" Then
                Dim Report As New ReportScartiProd(Login, Language, ListaParametri)
                Dim FilePDF As String = Report.GeneraReportPDF(Request("anno"), Request("impianto"), "")
                If FilePDF.Trim = "" Then Throw New Exception("er_GeneraReportPDF")
                Dim Script As New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePDF & "&mime=pdf');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the VELVORO_ plant Excel handler, with ReportScartiProd as the report class.
    ''' </summary>
    Private Sub GeneraReportExcelScartiProdImpianto()
        Try
            Dim Report As New ReportScartiProd(Login, Language, ListaParametri)
            Dim PathReportScartiProd As String = ""
            If Utility.IsYear(Request("anno")) AndAlso Request("impianto").Trim <> "" Then
                ' Month, week, day and modoclick are forwarded straight from the request, and may
                ' be Nothing when absent.
                PathReportScartiProd = Report.GeneraReportExcel(Request("anno"), Request("mese"), Request("settimana"), Request("giorno"), Request("impianto"), "", Request("modoclick"))
                If PathReportScartiProd.Trim = "" Then Throw New Exception("er_GeneraReportExcel")
                Dim Script As New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('" & Login.AliasWeb & Utility.DecryptData(PathReportScartiProd).Replace(IO.Path.Combine(Login.RootPath, "PWNET"), "").Replace("\", "/").Replace("\", "/") & "','Download');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub VELVORO_GeneraReportPDFScartiProdLinea()
        Try
            ' The line handlers need anno to be a year and linea to be non-blank. A missing linea
            ' throws at Trim, and the exception is logged.
            If Utility.IsYear(Request("anno")) AndAlso Request("linea").Trim <> "" Then
                Dim Report As New VELVORO_ReportScartiProd(Login, Language, ListaParametri)
                ' The line key goes in the third argument with an empty plant, the reverse of the
                ' plant handlers.
                Dim FilePDF As String = Report.GeneraReportPDF(Request("anno"), "", Request("linea"))
                If FilePDF.Trim = "" Then Throw New Exception("er_GeneraReportPDF")
                Dim Script As New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePDF & "&mime=pdf');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub VELVORO_GeneraReportExcelScartiProdLinea()
        Try
            If Utility.IsYear(Request("anno")) AndAlso Request("linea").Trim <> "" Then
                Dim Report As New VELVORO_ReportScartiProd(Login, Language, ListaParametri)
                ' Only year and line are passed. Month, week, day, plant and modoclick are empty
                ' strings, so any such request values are ignored for lines.
                Dim PathReportScartiProd As String = Report.GeneraReportExcel(Request("anno"), "", "", "", "", Request("linea"), "")
                If PathReportScartiProd.Trim = "" Then Throw New Exception("er_GeneraReportExcel")
                Dim Script As New HtmlGenericControl("SCRIPT")
                ' The file path becomes a web URL exactly as in the plant Excel handlers.
                Script.InnerHtml = "window.open('" & Login.AliasWeb & Utility.DecryptData(PathReportScartiProd).Replace(IO.Path.Combine(Login.RootPath, "PWNET"), "").Replace("\", "/").Replace("\", "/") & "','Download');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the VELVORO_ line PDF handler, with ReportScartiProd as the report class.
    ''' </summary>
    Private Sub GeneraReportPDFScartiProdLinea()
        Try
            If Utility.IsYear(Request("anno")) AndAlso Request("linea").Trim <> "" Then
                Dim Report As New ReportScartiProd(Login, Language, ListaParametri)
                Dim FilePDF As String = Report.GeneraReportPDF(Request("anno"), "", Request("linea"))
                If FilePDF.Trim = "" Then Throw New Exception("er_GeneraReportPDF")
                Dim Script As New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePDF & "&mime=pdf');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the VELVORO_ line Excel handler, with ReportScartiProd as the report class.
    ''' </summary>
    Private Sub GeneraReportExcelScartiProdLinea()
        Try
            If Utility.IsYear(Request("anno")) AndAlso Request("linea").Trim <> "" Then
                Dim Report As New ReportScartiProd(Login, Language, ListaParametri)
                Dim PathReportScartiProd As String = Report.GeneraReportExcel(Request("anno"), "", "", "", "", Request("linea"), "")
                If PathReportScartiProd.Trim = "" Then Throw New Exception("er_GeneraReportExcel")
                Dim Script As New HtmlGenericControl("SCRIPT")
                Script.InnerHtml = "window.open('" & Login.AliasWeb & Utility.DecryptData(PathReportScartiProd).Replace(IO.Path.Combine(Login.RootPath, "PWNET"), "").Replace("\", "/").Replace("\", "/") & "','Download');"
                Me.Controls.Add(Script)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

    Private Sub GeneraWindowPrelievoPerProduzione()
        Try
            ' The window is named windowprelievoperproduzione. That name must match the one used
            ' in the keyboard managers and in every AjaxExecute call of the table.
            Dim Window As New WebWindow.WebWindow(Login, "windowprelievoperproduzione", True, Request.Item("container2"))
            If Language.ContainsKey("prelievoperproduzione") Then
                Window.Title = Language.Item("prelievoperproduzione")
            Else
                Window.Title = "prelievoperproduzione"
            End If
            Window.Width = 1100
            Window.Height = 300
            GeneraWindowPrelievoPerProduzione_Tabella(Window)
            ' Concatenating "" turns a missing provenienza into an empty string, so Trim cannot
            ' throw.
            If (Request("provenienza") & "").Trim = "ricercaordine" Then
                ' When the window was opened from the order search, closing it also reloads the
                ' table of page 5 into container1.
                Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
                Url &= "&page=5"
                Url &= "&azione=caricatabella"
                GeneraUrl(Url, False, True, False)
                Window.OnCloseWindow &= "DeActivateActionKeyList('windowprelievoperproduzione');DeActivateFunctionKeyList('toolwindowprelievoperproduzione');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST');"
            Else
                Window.OnCloseWindow &= "DeActivateActionKeyList('windowprelievoperproduzione');DeActivateFunctionKeyList('toolwindowprelievoperproduzione');"
            End If
            Me.Controls.Add(Window)

            'KEYBOARD MANAGER
            Dim KeyList As New KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the element ClientID_ButtonConferma, which is the confirm button
            ' created in GeneraWindowPrelievoPerProduzione_Tabella.
            KeyList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Tastiera As New KeyboardManager(Login, KeyList, "windowprelievoperproduzione")
            Me.Controls.Add(Tastiera)

            Dim KeyListFunc As New KeyboardManager.KeyboardButtonsListFunction
            Dim ToolTastiera As New KeyboardManager(Login, KeyListFunc, "toolwindowprelievoperproduzione")
            Me.Controls.Add(ToolTastiera)

            ' These divs render as ClientID_Container4 and ClientID_Container5. The search popups
            ' in this file are given those same ids as their containers.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraWindowPrelievoPerProduzione_Tabella(ByRef Window As WebWindow.WebWindow)
        ' The connection is declared outside Try so that Finally can still close it after an
        ' exception.
        Dim Cn As New OdbcConnection
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()

            ' The order comes from the chiaveordine request value, and a key of zero or less
            ' counts as not found. The thrown key is only logged, so the window stays empty.
            Dim Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Cn, Request("chiaveordine"), False)
            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            ' The bills are loaded with the same open connection, before any control is built.
            Dim ArrDistinta As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Cn, Ordine.Chiave)

            GeneraWindowPrelievoPerProduzione_Tabella_Intestazione(Window, Ordine)

            ' The quantity defaults to the order quantity, and a non-blank prelievoper from the
            ' request overrides it. Double.Parse follows the server culture and throws on text
            ' such as "abc"; that failure is logged after the header was already added.
            Dim PrelievoPer As Decimal = Ordine.Quantita
            If (Request("prelievoper") & "").Trim <> "" Then PrelievoPer = Double.Parse(Request("prelievoper"))

            Dim Table As New WebControls.Table
            Table.CssClass = "InTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 2
            Table.CellSpacing = 0

            Dim Row As TableRow
            Dim Cell As TableCell

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 2
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Percentage(58)
            If Language.ContainsKey("prelievocomponentiper") Then
                Cell.Text = Language.Item("prelievocomponentiper")
            Else
                Cell.Text = "prelievocomponentiper"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Width = Unit.Percentage(42)

            Dim TextPrelievoPer As New WebControls.TextBox
            TextPrelievoPer.Width = Unit.Pixel(80)
            TextPrelievoPer.ID = "TextPrelievoPer"
            TextPrelievoPer.CssClass = "InputWhiteRight"
            TextPrelievoPer.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' The quantity is shown with its decimals (up to the six stored) in the current culture,
            ' without trailing zeros, so the next change re-parses the same value.
            TextPrelievoPer.Text = PrelievoPer.ToString("0.######")

            ' Url keeps the same app, page, azione and order, and adds the quantity read from the
            ' box at event time.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            Url &= "&prelievoper='+encodeURIComponent($('" & Me.ClientID & "_TextPrelievoPer').value)+'"
            GeneraUrl(Url, True, True)

            ' Changing the quantity reposts the same action into container2 without confermato.
            ' The window is rebuilt, with the component quantities worked out for the new value.
            TextPrelievoPer.Attributes.Add("onchange", "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowprelievoperproduzione');")

            Cell.Controls.Add(TextPrelievoPer)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 2
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 2

            ' The bill table is rendered by its own method, which receives the open connection,
            ' the loaded bills, the chosen quantity and Url.
            GeneraWindowPrelievoPerProduzione_Tabella_Distinta(Cell, Cn, ArrDistinta, PrelievoPer, Url)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 2
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 2
            Cell.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Confirming posts the same Url with confermato=true, so the quantity currently in the
            ' box goes with the confirmation.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowprelievoperproduzione');DeActivateFunctionKeyList('toolwindowprelievoperproduzione');AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowprelievoperproduzione');")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language.Item("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            Cell.Controls.Add(ButtonConferma)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Window.Controls.Add(Table)

            ' The explicit Close handles the normal path. Finally closes the connection again only
            ' if an exception left it open.
            Cn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Cn.State <> ConnectionState.Closed Then Cn.Close()
        End Try
    End Sub

End Class
