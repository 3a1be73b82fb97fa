' Builds the server-side markup for a user's dashboard desktop, plus a window for managing that
' user's dashboard tabs. CreaWindowGestioneTab reads the user's rows from pw_dashboard_tab over
' ODBC and renders each one either read-only or as an inline editor. When not editing, it also
' renders a footer for adding a tab. CreazioneDashBoard lays out the start page and emits script
' elements that call AjaxExecute, so the page content arrives in later requests to
' app=pwnetdesktop. Every button works the same way: it posts an azione back to app=pwnetdesktop,
' and the response replaces the element named in the call. Both methods read the Login, Utility
' and LanguagePWNET fields without null checks, so those fields must be set before either method
' is called.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports System.Collections.Generic

Partial Public Class Desktop
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Supplies DBString for the connection, and the Azienda, Gruppo and Utente values that limit
    ''' the tab query to one user; CreazioneDashBoard also tests Utente to choose its layout.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Used only for LogRecord in the catch blocks, so it must be set before any exception can
    ''' reach them.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Maps label keys to display text; every lookup checks ContainsKey first and otherwise shows
    ''' the key itself, so a missing entry renders, for example, the title "gestionetab" instead of
    ''' failing.
    ''' </summary>
    Private LanguagePWNET As Dictionary(Of String, String)
    ''' <summary>
    ''' JavaScript-string-encoded into the mostradesktop request, so the desktop fills in with this
    ''' tab chosen.
    ''' </summary>
    Private TabSelezionato As String
    Private ContainerDesktop As String

    ''' <summary>
    ''' A non-empty Errore only switches on a fixed red message in the add-tab footer, and its own
    ''' text is never shown; Nothing counts as empty because of the String.Concat test. Request
    ''' values drive the rest: modalita=modifica with a chiave turns one row into an editor and
    ''' hides the footer.
    ''' </summary>
    Private Sub CreaWindowGestioneTab(ByVal Errore As String)
        ' Declared outside the Try so that the Finally block can still check and close it when
        ' Open or any later step throws.
        Dim Connessione As New OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBString
            Connessione.Open()
            ' The ScrollTable is added to the window before its Header, Body and Footer are
            ' assigned; because it is a control object held by reference, the later assignments
            ' still reach the rendered window.
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScroll", 250, True, 600)

            ' The id "windowgestionetab" is the same string passed as the last AjaxExecute
            ' argument by every action button below, and the window renders into the element named
            ' by request container2.
            Dim WindowGestioneTab As New WebWindow.WebWindow(Login, "windowgestionetab", True, Request("container2"))
            If LanguagePWNET.ContainsKey("gestionetab") Then
                WindowGestioneTab.Title = LanguagePWNET("gestionetab")
            Else
                WindowGestioneTab.Title = "gestionetab"
            End If
            WindowGestioneTab.Height = 450
            WindowGestioneTab.Width = 650
            WindowGestioneTab.Controls.Add(ScrollTable)
            Dim Url As String
            ' Closing the window asks for showdashboard and posts into container1, so the
            ' dashboard is rebuilt after tabs were changed; request values are
            ' JavaScript-string-encoded because they sit inside a single-quoted script literal.
            Url = "AjaxExecute('app=pwnetdesktop"
            Url += "&azione=showdashboard"
            Url += "&container1=" + HttpUtility.JavaScriptStringEncode(Request("container1"))
            Url += "&container2=" + HttpUtility.JavaScriptStringEncode(Request("container2"))
            Url += "','" + HttpUtility.JavaScriptStringEncode(Request("container1")) + "','POST');"
            WindowGestioneTab.OnCloseWindow = Url
            Me.Controls.Add(WindowGestioneTab)

            ' The first header table is one row spanning the four columns, holding the gear icon
            ' at 20 percent and the help text at 80 percent.
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.ColumnSpan = 4
            Dim InnerTable As New Table
            InnerTable.Width = Unit.Percentage(100)
            InnerTable.CellSpacing = 0
            InnerTable.CellPadding = 0
            Dim InerRow As New TableRow
            Dim InnerCell As New TableCell
            InnerCell.Width = Unit.Percentage(20)
            Dim DivIcone As New HtmlControls.HtmlGenericControl("DIV")
            DivIcone.Attributes.Add("Class", "IconDiv Ingranaggio")
            InnerCell.Controls.Add(DivIcone)
            InerRow.Cells.Add(InnerCell)
            InnerCell = New TableCell
            InnerCell.Width = Unit.Percentage(80)
            If LanguagePWNET.ContainsKey("possibilegestiretabattualieaggiungerenuovi") Then
                InnerCell.Text = LanguagePWNET("possibilegestiretabattualieaggiungerenuovi")
            Else
                InnerCell.Text = "possibilegestiretabattualieaggiungerenuovi"
            End If
            InnerCell.Text += "<BR><BR>"

            InerRow.Cells.Add(InnerCell)
            InnerTable.Rows.Add(InerRow)
            Cell.Controls.Add(InnerTable)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            ' Column widths of 70, 10, 10 and 10 percent match the inner cells of every body row,
            ' which keeps the separate header and body tables lined up.
            Row = New TableRow
            Row.CssClass = "HeaderRow"
            Dim HeaderCell As New TableHeaderCell
            If LanguagePWNET.ContainsKey("tabinseriti") Then
                HeaderCell.Text = LanguagePWNET("tabinseriti")
            Else
                HeaderCell.Text = "tabinseriti"
            End If

            HeaderCell.Width = Unit.Percentage(70)
            Row.Cells.Add(HeaderCell)
            HeaderCell = New TableHeaderCell
            If LanguagePWNET.ContainsKey("colonne") Then
                HeaderCell.Text = LanguagePWNET("colonne")
            Else
                HeaderCell.Text = "colonne"
            End If

            HeaderCell.Width = Unit.Percentage(10)
            Row.Cells.Add(HeaderCell)
            HeaderCell = New TableHeaderCell
            If LanguagePWNET.ContainsKey("righe") Then
                HeaderCell.Text = LanguagePWNET("righe")
            Else
                HeaderCell.Text = "righe"
            End If

            HeaderCell.Width = Unit.Percentage(10)
            Row.Cells.Add(HeaderCell)
            ' The fourth column has no caption because its body cells hold only action buttons.
            HeaderCell = New TableHeaderCell

            HeaderCell.Width = Unit.Percentage(10)
            HeaderCell.Text = ""
            Row.Cells.Add(HeaderCell)

            Table.Rows.Add(Row)
            ScrollTable.Header = Table

            ' The body table receives one outer row per tab, each wrapping a full-width inner
            ' table.
            Table = New Table
            Table.CssClass = "TabellaAnnidata"
            Table.CellPadding = 0
            Table.CellSpacing = 0

            Dim Sql As String
            ' ODBC binds ? placeholders by position, so the parameters must be added in DITTA,
            ' GRUPPO, UTENTE order; the names passed to AddWithValue do not decide the binding.
            Sql = "SELECT CHIAVE,DESCRIZIONE,ORDINE,COLONNE,RIGHE FROM pw_dashboard_tab WHERE " &
                "DITTA=? AND GRUPPO=? AND UTENTE=? ORDER BY ORDINE"
            Sql += ";"

            Dim CmdSql As New OdbcDataAdapter(Sql, Connessione)
            ' Concatenating with "" turns a Nothing value into an empty string, so the parameter
            ' is sent as "" rather than as a null.
            CmdSql.SelectCommand.Parameters.AddWithValue("DITTA", String.Concat(Login.Azienda, ""))
            CmdSql.SelectCommand.Parameters.AddWithValue("GRUPPO", String.Concat(Login.Gruppo, ""))
            CmdSql.SelectCommand.Parameters.AddWithValue("UTENTE", String.Concat(Login.Utente, ""))
            Dim Table1 As New DataTable
            ' Rows come back ordered by ORDINE, which fixes their order on screen; an empty result
            ' leaves the body with no rows, while the header and footer still render.
            CmdSql.Fill(Table1)
            For Each DataRow As DataRow In Table1.Rows
                ' Only one row becomes editable: modalita must equal "modifica" exactly
                ' (case-sensitive) and CHIAVE as text must equal request chiave. For example,
                ' chiave=5 makes only the row whose CHIAVE is 5 editable. If no row matches, every
                ' row stays read-only and the footer is still hidden, because the footer test
                ' looks only at modalita.
                If String.Concat(Request("modalita"), "") = "modifica" AndAlso DataRow("CHIAVE").ToString = Request("chiave") Then
                    ' In edit mode the PopUpContainer div is added here for the matching row,
                    ' because the block after the loop that otherwise adds it is skipped when
                    ' modalita is modifica.
                    Dim HtmlPopUpContainer As New HtmlControls.HtmlGenericControl("DIV")
                    HtmlPopUpContainer.ID = "PopUpContainer"

                    Me.Controls.Add(HtmlPopUpContainer)
                    Row = New TableRow
                    Cell = New TableCell
                    Cell.ColumnSpan = 4
                    Row.CssClass = "RigaPrincipale"
                    Cell.CssClass = "CellaPrincipale"
                    InnerTable = New Table
                    InnerTable.Width = Unit.Percentage(100)
                    InnerTable.CellSpacing = 0
                    InnerTable.CellPadding = 0
                    InerRow = New TableRow
                    InnerCell = New TableCell
                    InnerCell.Width = Unit.Percentage(70)
                    InnerCell.HorizontalAlign = HorizontalAlign.Left
                    ' The client-side lookups in the accept button build ids as Me.ClientID & "_"
                    ' & the textbox ID, so changing these IDs means changing those strings too.
                    Dim TxtModificaTab As New TextBox
                    TxtModificaTab.ID = "textmodificatab"
                    TxtModificaTab.CssClass = "InputWhite"
                    TxtModificaTab.Text = DataRow("DESCRIZIONE")
                    TxtModificaTab.Width = Unit.Percentage(98)
                    InnerCell.Controls.Add(TxtModificaTab)
                    InerRow.Cells.Add(InnerCell)
                    InnerCell = New TableCell
                    InnerCell.Width = Unit.Percentage(10)
                    InnerCell.HorizontalAlign = HorizontalAlign.Left
                    Dim TxtModificaColonne As New TextBox
                    TxtModificaColonne.ID = "textmodificacolonne"
                    TxtModificaColonne.CssClass = "InputWhite"
                    ' The numeric check is attached on keyup to the columns and rows boxes only;
                    ' the description box takes any text.
                    TxtModificaColonne.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                    TxtModificaColonne.Text = DataRow("COLONNE")
                    TxtModificaColonne.Width = Unit.Percentage(98)
                    InnerCell.Controls.Add(TxtModificaColonne)
                    InerRow.Cells.Add(InnerCell)
                    InnerCell = New TableCell
                    InnerCell.Width = Unit.Percentage(10)
                    InnerCell.HorizontalAlign = HorizontalAlign.Left
                    Dim TxtModificaRighe As New TextBox
                    TxtModificaRighe.ID = "textmodificarighe"
                    TxtModificaRighe.CssClass = "InputWhite"
                    TxtModificaRighe.Text = DataRow("RIGHE")
                    TxtModificaRighe.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                    TxtModificaRighe.Width = Unit.Percentage(98)
                    InnerCell.Controls.Add(TxtModificaRighe)
                    InerRow.Cells.Add(InnerCell)
                    InnerCell = New TableCell
                    InnerCell.Width = Unit.Percentage(10)
                    InnerCell.HorizontalAlign = HorizontalAlign.Center
                    Dim ButtonAccetta As New HtmlControls.HtmlInputButton
                    ButtonAccetta.Attributes.Add("class", "ButtonAccept")
                    Url = "AjaxExecute('app=pwnetdesktop"
                    Url += "&azione=modificatab"
                    Url += "&container1=" + HttpUtility.JavaScriptStringEncode(Request("container1"))
                    Url += "&container2=" + HttpUtility.JavaScriptStringEncode(Request("container2"))
                    Url += "&chiave=" & DataRow("CHIAVE")
                    ' Each fragment closes the script literal, adds the textbox's current value
                    ' through encodeURIComponent, then reopens the literal, so the values are read
                    ' when the button is clicked, not when the page is built. For example, a title
                    ' "A&B" is sent as valore=A%26B and cannot split the query.
                    Url += "&valore='+ encodeURIComponent($('" & Me.ClientID & "_" & TxtModificaTab.ID & "').value) +'"
                    Url += "&colonne='+ encodeURIComponent($('" & Me.ClientID & "_" & TxtModificaColonne.ID & "').value) +'"
                    Url += "&righe='+ encodeURIComponent($('" & Me.ClientID & "_" & TxtModificaRighe.ID & "').value) +'"
                    ' The response goes to container2, the window's own container, so after
                    ' modificatab the window is replaced by its new render.
                    Url += "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windowgestionetab');"
                    ButtonAccetta.Attributes.Add("onclick", Url)
                    InnerCell.Controls.Add(ButtonAccetta)
                    InerRow.Cells.Add(InnerCell)

                    InnerTable.Rows.Add(InerRow)
                    Cell.Controls.Add(InnerTable)
                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)
                Else
                    ' Read-only row: the description plus the column and row counts, followed by
                    ' the delete and modify buttons in the fourth column.
                    Row = New TableRow
                    Cell = New TableCell
                    Cell.ColumnSpan = 4
                    Row.CssClass = "RigaPrincipale"
                    Cell.CssClass = "CellaPrincipale"
                    InnerTable = New Table
                    InnerTable.Width = Unit.Percentage(100)
                    InnerTable.CellSpacing = 0
                    InnerTable.CellPadding = 0
                    InerRow = New TableRow
                    InnerCell = New TableCell
                    InnerCell.Width = Unit.Percentage(70)
                    InnerCell.HorizontalAlign = HorizontalAlign.Left
                    ' DESCRIZIONE is HTML-encoded because the cell's Text is written into the page
                    ' as markup.
                    InnerCell.Text = HttpUtility.HtmlEncode(CStr(DataRow("DESCRIZIONE")))
                    InerRow.Cells.Add(InnerCell)
                    InnerCell = New TableCell
                    InnerCell.Width = Unit.Percentage(10)
                    InnerCell.HorizontalAlign = HorizontalAlign.Center
                    InnerCell.Text = DataRow("COLONNE")
                    InerRow.Cells.Add(InnerCell)
                    InnerCell = New TableCell
                    InnerCell.Width = Unit.Percentage(10)
                    InnerCell.HorizontalAlign = HorizontalAlign.Center
                    InnerCell.Text = DataRow("RIGHE")
                    InerRow.Cells.Add(InnerCell)
                    InnerCell = New TableCell
                    InnerCell.Width = Unit.Percentage(10)
                    InnerCell.HorizontalAlign = HorizontalAlign.Center
                    ' Delete posts eliminatab with this row's CHIAVE, and the response again
                    ' replaces the window inside container2.
                    Dim ButtonEliminaTab As New HtmlControls.HtmlInputButton
                    ButtonEliminaTab.Attributes.Add("class", "ButtonDelete")
                    Url = "AjaxExecute('app=pwnetdesktop"
                    Url += "&azione=eliminatab"
                    GeneraUrl(Url)
                    Url += "&chiave=" & DataRow("CHIAVE")
                    Url += "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windowgestionetab');"
                    ButtonEliminaTab.Attributes.Add("onclick", Url)
                    InnerCell.Controls.Add(ButtonEliminaTab)
                    ' Modify asks for windowgestionetab again with modalita=modifica and this
                    ' row's key, which brings the request back into this method, where the test
                    ' above picks this row for the editor.
                    Dim ButtonModificaTab As New HtmlControls.HtmlInputButton
                    ButtonModificaTab.Attributes.Add("class", "ButtonModify")
                    Url = "AjaxExecute('app=pwnetdesktop"
                    Url += "&azione=windowgestionetab"
                    GeneraUrl(Url)
                    Url += "&modalita=modifica"
                    Url += "&chiave=" & DataRow("CHIAVE")
                    Url += "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windowgestionetab');"
                    ButtonModificaTab.Attributes.Add("onclick", Url)
                    InnerCell.Controls.Add(ButtonModificaTab)
                    InerRow.Cells.Add(InnerCell)

                    InnerTable.Rows.Add(InerRow)
                    Cell.Controls.Add(InnerTable)
                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)
                End If

            Next
            ScrollTable.Body = Table

            ' The footer is built only outside edit mode, so no tab can be added while a row is
            ' being edited.
            If String.Concat(Request("modalita"), "") <> "modifica" Then
                Dim HtmlPopUpContainer As New HtmlControls.HtmlGenericControl("DIV")
                HtmlPopUpContainer.ID = "PopUpContainer"
                Me.Controls.Add(HtmlPopUpContainer)

                ' The footer's first row splits into a 10 percent icon cell and a 90 percent cell
                ' spanning five columns, matching the six cells of the input row below.
                Table = New Table
                Table.CssClass = "InTable"
                Table.CellPadding = 0
                Table.CellSpacing = 0
                Row = New TableRow
                Row.CssClass = "WhiteRow"
                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Dim DivIcone2 As New HtmlControls.HtmlGenericControl("DIV")
                DivIcone2.Attributes.Add("Class", "IconDiv Ingranaggio")
                Cell.Controls.Add(DivIcone2)
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.ColumnSpan = 5
                Cell.Width = Unit.Percentage(90)
                Cell.CssClass = "BlueCell"
                If LanguagePWNET.ContainsKey("aggiungiunnuovotab") Then
                    Cell.Text = LanguagePWNET("aggiungiunnuovotab")
                Else
                    Cell.Text = "aggiungiunnuovotab"
                End If

                Cell.Text += "<BR>"
                If LanguagePWNET.ContainsKey("impostatitoloedescrizioneoicona") Then
                    Cell.Text += LanguagePWNET("impostatitoloedescrizioneoicona")
                Else
                    Cell.Text += "impostatitoloedescrizioneoicona"
                End If
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
                ' The input row's widths, 10 + 50 + 10 + 10 + 10 + 10, add up to 100 percent
                ' across label and textbox pairs.
                Row = New TableRow
                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.CssClass = "BlueCell"
                If LanguagePWNET.ContainsKey("titolo") Then
                    Cell.Text = LanguagePWNET("titolo")
                Else
                    Cell.Text = "titolo"
                End If

                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(50)
                Dim TextBoxNuovoTab As New TextBox
                TextBoxNuovoTab.ID = "textnuovotab"
                TextBoxNuovoTab.CssClass = "InputWhite"
                TextBoxNuovoTab.Width = Unit.Percentage(98)
                Cell.Controls.Add(TextBoxNuovoTab)
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.CssClass = "BlueCell"
                Cell.Text = "Colonne"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Dim TextBoxColonne As New TextBox
                TextBoxColonne.ID = "textnuovocolonne"
                TextBoxColonne.CssClass = "InputWhite"
                TextBoxColonne.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                TextBoxColonne.Width = Unit.Percentage(98)
                ' New tabs default to 10 columns and 4 rows; the integer is converted implicitly
                ' to the string "10".
                TextBoxColonne.Text = 10
                Cell.Controls.Add(TextBoxColonne)
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.CssClass = "BlueCell"
                Cell.Text = "Righe"
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Dim TextBoxRighe As New TextBox
                TextBoxRighe.ID = "textnuovorighe"
                TextBoxRighe.CssClass = "InputWhite"
                TextBoxRighe.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                TextBoxRighe.Width = Unit.Percentage(98)
                TextBoxRighe.Text = 4
                Cell.Controls.Add(TextBoxRighe)
                Row.Cells.Add(Cell)

                Table.Rows.Add(Row)

                ' The message cell spans four columns and the button cell spans two, giving the
                ' six columns used by the rows above.
                Row = New TableRow
                Cell = New TableCell
                Cell.CssClass = "RedCell"
                Cell.ColumnSpan = 4
                If String.Concat(Errore, "") <> "" Then
                    Cell.Text = "indicare un nome per la tab"
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.ColumnSpan = 2
                Row.Cells.Add(Cell)
                ' The alignment is set after the cell has been added to the row; it still applies
                ' because the row holds the same cell object.
                Cell.HorizontalAlign = HorizontalAlign.Right

                Dim ButtonNuovaTab As New HtmlControls.HtmlInputButton
                ButtonNuovaTab.Attributes.Add("class", "ButtonBlue")
                If LanguagePWNET.ContainsKey("aggiungitab") Then
                    ButtonNuovaTab.Value = LanguagePWNET("aggiungitab")
                Else
                    ButtonNuovaTab.Value = "aggiungitab"
                End If

                ' aggiungitab sends the title, columns and rows in the same way as the edit
                ' button, reading the textbox values when the button is clicked.
                Url = "AjaxExecute('app=pwnetdesktop"
                Url += "&azione=aggiungitab"
                GeneraUrl(Url)
                Url += "&valore='+ encodeURIComponent($('" & Me.ClientID & "_" & TextBoxNuovoTab.ID & "').value) +'"
                Url += "&colonne='+ encodeURIComponent($('" & Me.ClientID & "_" & TextBoxColonne.ID & "').value) +'"
                Url += "&righe='+ encodeURIComponent($('" & Me.ClientID & "_" & TextBoxRighe.ID & "').value) +'"
                Url += "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST','windowgestionetab');"


                ButtonNuovaTab.Attributes.Add("onclick", Url)
                Cell.Controls.Add(ButtonNuovaTab)

                Row.Cells.Add(Cell)

                Table.Rows.Add(Row)


                ScrollTable.Footer = Table

            End If


            '*************************************************************************************************************************************
            ' Fine 
            '*************************************************************************************************************************************
            Connessione.Close()
        Catch ex As Exception
            ' The exception is logged together with the user and not rethrown; whatever was added
            ' to Controls before the failure is still rendered.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' On the error path the connection may still be open; on success it is already closed,
            ' so the state check skips a second Close.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the start page. The reserved user gets CreazioneDesktopTabJalvevio at full width with
    ''' no search panel. Everyone else gets an empty desktop div at 80 percent, filled later by an
    ''' AJAX call, and a search panel at 20 percent.
    ''' </summary>
    Private Sub CreazioneDashBoard()
        Try
            '*****************************************************************************************************************************************************
            ' Creo la Tabellina
            '*****************************************************************************************************************************************************
            Dim TbDashBoardMain As New Table
            ' AssegnaAltezzaTabella at the end of this method finds the table by this ID prefixed
            ' with Me.ClientID and "_".
            TbDashBoardMain.ID = "DashBoardMain"
            TbDashBoardMain.CssClass = "DashBoardMain"
            TbDashBoardMain.CellPadding = 0
            TbDashBoardMain.CellSpacing = 0
            TbDashBoardMain.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            Dim RwDashBoardMain As New TableRow
            Dim ClDashBoardMain As New TableCell
            ClDashBoardMain.VerticalAlign = VerticalAlign.Top
            ' ToLower makes the reserved-user test case-insensitive; the same test appears twice
            ' more below, and all three must agree, or the cell widths will not match the cells
            ' that were actually created.
            If Login.Utente.ToLower = "utenteriservato" Then
                ClDashBoardMain.Controls.Add(CreazioneDesktopTabJalvevio())
            Else
                Dim DivContainerDesktop As New HtmlControls.HtmlGenericControl("DIV")
                DivContainerDesktop.ID = "ContainerDesktop"
                ClDashBoardMain.Controls.Add(DivContainerDesktop)

                '**************************************************************************************************************
                ' container finestra per dividget
                '**************************************************************************************************************
                Dim DivWindowAggiungiIcona As New HtmlControls.HtmlGenericControl("Div")
                ' This div is added to the control itself rather than inside the table, and its
                ' client id is passed in the mostradesktop request so that later responses have a
                ' place to open the add-icon window.
                DivWindowAggiungiIcona.ID = "DivWindowAggiungiIcona"
                Me.Controls.Add(DivWindowAggiungiIcona)

                Dim ScriptPopolaDesktop As New HtmlControls.HtmlGenericControl("Script")
                Dim UrlPopolaDesktop As String
                ' container1 and container2 are passed through from the current request, while
                ' containerdesktop and containerwindowaggiungiicona are built as Me.ClientID & "_"
                ' & ID, the same pattern used for every client id in this code.
                UrlPopolaDesktop = "AjaxExecute('app=pwnetdesktop" + "&container1=" + HttpUtility.JavaScriptStringEncode(Request("container1")) + "&container2=" + HttpUtility.JavaScriptStringEncode(Request("container2"))
                UrlPopolaDesktop += "&containerdesktop=" & Me.ClientID & "_" & DivContainerDesktop.ID
                UrlPopolaDesktop += "&containerwindowaggiungiicona=" & Me.ClientID & "_" & DivWindowAggiungiIcona.ID
                UrlPopolaDesktop += "&azione=mostradesktop"
                UrlPopolaDesktop += "&tabselezionato=" + HttpUtility.JavaScriptStringEncode(TabSelezionato)
                ' The call's target is the desktop div itself, so the mostradesktop response fills
                ' that div.
                UrlPopolaDesktop += "','" & Me.ClientID & "_" & DivContainerDesktop.ID & "','POST');"
                ScriptPopolaDesktop.InnerHtml = UrlPopolaDesktop
                Me.Controls.Add(ScriptPopolaDesktop)
            End If


            ' The reserved user has only this cell, so it takes the full width; other users share
            ' the row with the 20 percent search column added below.
            If Login.Utente.ToLower = "utenteriservato" Then
                ClDashBoardMain.Width = Unit.Percentage(100)
            Else
                ClDashBoardMain.Width = Unit.Percentage(80)
            End If
            RwDashBoardMain.Cells.Add(ClDashBoardMain)
            '**************************************************************************************************************
            ' Creo Div del risultato della ricerca
            '**************************************************************************************************************
            If Login.Utente.ToLower <> "utenteriservato" Then
                ClDashBoardMain = New TableCell
                ClDashBoardMain.CssClass = "ColumnRight"
                ClDashBoardMain.VerticalAlign = VerticalAlign.Top
                ClDashBoardMain.Width = Unit.Percentage(20)
                Dim DivRisultatoRicerca As New HtmlControls.HtmlGenericControl("DIV")
                DivRisultatoRicerca.ID = "RisultatoRicerca"
                ClDashBoardMain.Controls.Add(DivRisultatoRicerca)

                Dim ScriptRicercaCaricaPannelloDX As New HtmlControls.HtmlGenericControl("SCRIPT")
                Dim UrlRicercaCaricaPannelloDX As String
                ' Here container1 is the search result div's own client id instead of the
                ' request's container1, so the bloccoricerca request is told that this panel is
                ' its container; container2 is still passed through from the request.
                UrlRicercaCaricaPannelloDX = "AjaxExecute('app=pwnetdesktop" + "&container1=" & Me.ClientID & "_" & DivRisultatoRicerca.ID + "&container2=" + HttpUtility.JavaScriptStringEncode(Request("container2"))
                UrlRicercaCaricaPannelloDX += "&azione=bloccoricerca"
                UrlRicercaCaricaPannelloDX += "','" & Me.ClientID & "_" & DivRisultatoRicerca.ID & "','POST');"
                ScriptRicercaCaricaPannelloDX.InnerHtml = UrlRicercaCaricaPannelloDX
                Me.Controls.Add(ScriptRicercaCaricaPannelloDX)
                RwDashBoardMain.Cells.Add(ClDashBoardMain)
            End If
            TbDashBoardMain.Rows.Add(RwDashBoardMain)
            Me.Controls.Add(TbDashBoardMain)


            Dim ScriptAssegnalezione As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The script is added last, after the table, and addresses the table through its
            ' client id.
            ScriptAssegnalezione.InnerHtml = "AssegnaAltezzaTabella('" & Me.ClientID & "_" & "DashBoardMain',100,0);"
            Me.Controls.Add(ScriptAssegnalezione)


        Catch ex As Exception
            ' The exception is logged with the user and not rethrown; the method opens no
            ' connection, so there is nothing to release.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
