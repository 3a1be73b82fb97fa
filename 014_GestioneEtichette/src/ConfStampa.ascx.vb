' Renders a paged, filterable list of label print configurations from the pw_config_xstampa table,
' choosing what to do from the "azione" request value. A request with no action only emits three
' empty DIVs and a script that posts back with azione=caricatabella. Each later request rebuilds
' the toolbar, title bar, filter row, grid and, when there is more than one page, the pager.
' Filters, container ids and page numbers pass from one request to the next in URLs built by
' GeneraUrl, and the browser fills some of their parts in when a button is clicked. ActualPage and
' TotalPage are read from the request, moved by the paging actions, and TotalPage is then
' recounted before the pager is drawn.
Imports System.IO
Imports System.Net.Mail
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports ControlliGrafici
Imports PopUpRicerca
Imports System.Web.UI

''' <summary>
''' Every field holds per-request state only; Page_Load and InizializzaValori set them again on each
''' request.
''' </summary>
Public Class ConfStampa
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Taken from the session; it supplies the language, both connection strings, the company code,
    ''' the database type and the user name used when logging errors.
    ''' </summary>
    Private Login As StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Translated labels; most lookups check ContainsKey and fall back to the key itself, but a few
    ''' index it directly.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Function settings for the current app; of these, only RIGHEPERPAGINA is read here.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    Private ListaParametri As Dictionary(Of String, String)
    Private ListaModuli As Dictionary(Of String, String)

    ''' <summary>
    ''' Rows per grid page: 20 unless RIGHEPERPAGINA holds a non-empty number.
    ''' </summary>
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' One-based page counters that travel through the actualpage and totalpage request values.
    ''' </summary>
    Private TotalPage As Integer
    Private ActualPage As Integer

    Private Ord_Dettaglio As String
    Private Ord_Verso As String

    ''' <summary>
    ''' A fixed ID keeps ClientID the same from one request to the next, and every element id built
    ''' in the client scripts starts with ClientID.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ID = "ConfStampa"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            ' Loaded first because every render method reads Language.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneEtichette\Dictionary"), "application")
            InizializzaValori()
            ' The paging actions first move ActualPage using the TotalPage posted by the client,
            ' and StampaCorpo then renders that page.
            Select Case Request("azione")
                Case "caricatabella"
                    StampaCorpo()
                Case "pagebackward"
                    PageBackward()
                    StampaCorpo()
                Case "pageforward"
                    PageForward()
                    StampaCorpo()
                Case "pagego"
                    PageGo()
                    StampaCorpo()
                Case Else
                    ' No action or an unknown one means a first load, so only the empty containers
                    ' and the loader script are emitted.
                    GeneraContainer()
            End Select
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the response just lacks whatever had not yet
            ' been added.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    Private Sub InizializzaValori()
        Try
            Me.ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            Me.ListaParametri = Utility.GetParameters(Request("app"), "", True)
            Me.ListaModuli = Utility.GetUserModules(Request("app"), True, False)

            ' A missing or empty value means page 1; a non-numeric value throws, is logged, and
            ' every later step of this method is skipped.
            If Not (Request("actualpage") Is Nothing OrElse Request("actualpage") = "") Then
                ActualPage = Integer.Parse(Request("actualpage"))
            Else
                ActualPage = 1
            End If
            If Not (Request("totalpage") Is Nothing OrElse Request("totalpage") = "") Then
                TotalPage = Integer.Parse(Request("totalpage"))
            Else
                TotalPage = 1
            End If

            ' Example: RIGHEPERPAGINA "50" gives 50 rows per page, while an empty or absent
            ' setting keeps 20.
            NumeroRighePerPagina = 20
            If Me.ListaFunzioni.ContainsKey("RIGHEPERPAGINA") Then
                If Not ListaFunzioni("RIGHEPERPAGINA") = "" Then
                    NumeroRighePerPagina = Integer.Parse(Me.ListaFunzioni("RIGHEPERPAGINA"))
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraContainer()
        Try
            Dim Container As HtmlGenericControl

            ' Container1 receives the table, and the ids of Container2 and Container3 are passed
            ' on to the search popups.
            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container1"
            Me.Controls.Add(Container)

            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container2"
            Me.Controls.Add(Container)

            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container3"
            Me.Controls.Add(Container)

            ' Each value is escaped by ParametroUrl; the container ids are built as ClientID plus
            ' a suffix, matching the DIVs added above.
            Dim Url As String = ""
            Url += "app=" & ParametroUrl(Request("app"))
            Url += "&page=" & ParametroUrl(Request("page"))
            Url += "&azione=caricatabella"
            Url += "&container1=" & Me.ClientID & "_Container1"
            Url += "&container2=" & Me.ClientID & "_Container2"
            Url += "&container3=" & Me.ClientID & "_Container3"
            Dim Script As New HtmlGenericControl("SCRIPT")
            ' Posts back with azione=caricatabella, with Container1 as the target, so the list
            ' loads in a second request.
            Script.InnerHtml = "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container1','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub StampaCorpo()
        Dim DBData As New Odbc.OdbcConnection
        Try
            ' A single connection is opened here and shared by the header and body builders.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Script As New HtmlGenericControl("SCRIPT")
            ' Emits the script produced by CreaScriptAggirnaTab with these two titles.
            Script.InnerHtml = Utility.CreaScriptAggirnaTab("Conf. Etichette", "Conf. etichette", "")
            Me.Controls.Add(Script)

            StampaCorpo_ToolBar()
            StampaCorpo_Intestazione()

            Dim containerinserimento As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containerconfetichette", 95, False, 0, True, True)
            Me.Controls.Add(containerinserimento)
            ' The header and body must be built before the pager check below, because
            ' StampaCorpo_Body recounts TotalPage from the database.
            containerinserimento.Header = StampaCorpo_Header(DBData)
            containerinserimento.Body = StampaCorpo_Body(DBData)

            Dim KeyboardButtons As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the search button of the filter row, whose client id is ClientID
            ' plus "_ButtonCerca".
            KeyboardButtons.EnterKey = Me.ClientID & "_ButtonCerca"
            Dim Inserimento As New ControlliGrafici.KeyboardManager(Login, KeyboardButtons, "confetichette")
            Me.Controls.Add(Inserimento)

            ' Example: 45 matching rows at 20 per page gives 3 pages, so the pager and the
            ' PageUp/PageDown keys are added; 20 rows gives 1 page and no pager.
            If TotalPage > 1 Then
                containerinserimento.Footer = StampaCorpo_Footer()
                KeyboardButtons.PageDownKey = Me.ClientID & "_PageForward"
                KeyboardButtons.PageUpKey = Me.ClientID & "_PageBackward"
            End If

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection even when an error skipped the Close above.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    Private Sub StampaCorpo_ToolBar()
        Try
            Dim Toolbar As New ToolBar(Login, "MainToolBar", False, ToolBar.AttivaStutturaTastiFunzione.NonAttivare)

            Dim tooltip As String = ""
            If Language.ContainsKey("tornaadesktop") Then
                tooltip = Language("tornaadesktop")
            Else
                tooltip = "tornaadesktop"
            End If
            ' The button goes back to default.aspx with page=4 and the current app, and F12 is
            ' bound to it.
            Toolbar.AddButton("window.location.href = 'default.aspx?app=" & ParametroUrl(Request("app")) & "&page=4'", "ButtonDesktop", tooltip, KeyboardManager.KeyboardButtonsFunction.F12Key, Nothing)

            Me.Controls.Add(Toolbar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub StampaCorpo_Intestazione()
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 1
            'barra intestazione
            Dim Row As New TableRow
            Dim cell As New TableCell
            cell.Width = Unit.Percentage(6)
            Dim IconDiv As New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv Barcode")
            cell.Controls.Add(IconDiv)
            Row.Cells.Add(cell)
            cell = New TableCell
            cell.Width = Unit.Percentage(94)

            Dim TableInt As New Table
            TableInt.Width = Unit.Percentage(100)
            TableInt.CellPadding = 0
            TableInt.CellSpacing = 0
            TableInt.CssClass = "WhiteTable"
            Dim RowInt As New TableRow
            RowInt.CssClass = "WhiteRow"
            Dim cellInt As New TableCell
            cellInt.Width = Unit.Percentage(100)
            cellInt.CssClass = "BlueCell"
            ' This label has no fallback; a missing key throws, and the catch below drops the
            ' whole title bar.
            cellInt.Text = Language("gestioneetichette")
            RowInt.Cells.Add(cellInt)
            TableInt.Rows.Add(RowInt)

            cell.Controls.Add(TableInt)
            Row.Cells.Add(cell)
            Table.Rows.Add(Row)
            Me.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Column widths 8+14+14+14+20+10+18+2 add up to 100 percent and must match the body cells and
    ''' the filter row.
    ''' </summary>
    Private Function StampaCorpo_Header(ByRef DBData As Odbc.OdbcConnection) As Table
        Try
            Dim Table As New Table
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "TableGenerica"
            'titoli colonne
            Dim Row As New TableRow
            Row.CssClass = "HeaderRow"
            Dim cell As TableHeaderCell
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(8)
            If Language.ContainsKey("tipo") Then
                cell.Text = Language("tipo")
            Else
                cell.Text = "tipo"
            End If
            Row.Cells.Add(cell)
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(14)
            If Language.ContainsKey("entita") Then
                cell.Text = Language("entita")
            Else
                cell.Text = "entita"
            End If
            Row.Cells.Add(cell)
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(14)
            If Language.ContainsKey("prodotto") Then
                cell.Text = Language("prodotto")
            Else
                cell.Text = "prodotto"
            End If
            Row.Cells.Add(cell)
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(14)
            If Language.ContainsKey("utente") Then
                cell.Text = Language("utente")
            Else
                cell.Text = "utente"
            End If
            Row.Cells.Add(cell)
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(20)
            If Language.ContainsKey("formato") Then
                cell.Text = Language("formato")
            Else
                cell.Text = "formato"
            End If
            Row.Cells.Add(cell)
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(10)
            If Language.ContainsKey("copie") Then
                cell.Text = Language("copie")
            Else
                cell.Text = "copie"
            End If
            Row.Cells.Add(cell)
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(18)
            If Language.ContainsKey("stampante") Then
                cell.Text = Language("stampante")
            Else
                cell.Text = "stampante"
            End If
            Row.Cells.Add(cell)
            cell = New TableHeaderCell
            cell.Width = Unit.Percentage(2)
            ' Narrow blank column above each row's action menu button.
            cell.Text = ""
            Row.Cells.Add(cell)
            Table.Rows.Add(Row)

            ' The filter inputs become the second header row, lined up under the titles.
            StampaCorpo_Header_filtri(Table)

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one filter cell per searchable column; each one shows the value from the previous
    ''' request, so a search keeps its filters.
    ''' </summary>
    Private Sub StampaCorpo_Header_filtri(ByRef table As Table)
        Try
            Dim row As New TableRow
            row.CssClass = "TrSearch"
            Dim cell As New TableCell

            Dim FindTipologia As New DropDownList
            FindTipologia.ID = "FindTipologia"
            FindTipologia.Width = Unit.Percentage(90)
            ' The blank item means no type filter, since StampaCorpo_Body skips empty values.
            Dim El_List As New ListItem("", "")
            FindTipologia.Items.Add(El_List)

            ' Each kind once, under its first name in the enum (the names after it are other words for a kind).
            For Each Campo As Reflection.FieldInfo In GetType(FunzioniStampe.Tipologia).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                ' The item's value is the enum's integer and its text is the field name; the
                ' integer turns into a string for FindByValue and the ListItem.
                Dim valore As Integer = Campo.GetValue(Nothing)
                If FindTipologia.Items.FindByValue(valore) IsNot Nothing Then Continue For
                El_List = New ListItem(Campo.Name, valore)
                FindTipologia.Items.Add(El_List)
            Next
            If (Request("findtipologia") & "").Trim <> "" Then
                ' Setting SelectedValue to a value missing from the list throws in ASP.NET; the
                ' catch below then logs it, and the filter row is not added.
                FindTipologia.SelectedValue = Request("findtipologia")
            End If
            cell.Controls.Add(FindTipologia)
            row.Cells.Add(cell)

            cell = New TableCell
            ' Looks up entities in an_enti of the company database, keeping CODICE as the value
            ' and showing RAGIONE.
            Dim FindEntita As New PopUpRicerca.PopupRicerca(Login, "FindEntita", "an_enti", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            FindEntita.Width = Unit.Percentage(90)
            FindEntita.CodeField = "CODICE"
            FindEntita.DescriptionField = "RAGIONE"
            If (Request("findentita") & "").Trim <> "" Then
                FindEntita.Value = Request("findentita") & ""
            End If
            cell.Controls.Add(FindEntita)
            row.Cells.Add(cell)

            cell = New TableCell
            Dim FindProdotto As New PopUpRicerca.PopupRicerca(Login, "FindProdotto", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
            FindProdotto.Width = Unit.Percentage(90)
            FindProdotto.Value = Request("findprodotto") & ""
            cell.Controls.Add(FindProdotto)
            row.Cells.Add(cell)

            cell = New TableCell
            ' Users come from the general database in Login.DBString, not the company one, with no
            ' company filter and a description of first name and surname.
            Dim FindUtente As New PopUpRicerca.PopupRicerca(Login, "FindUtente", "an_utenti", Request("container2"), Login.DBString, Application, Request("container3"), False, Nothing)
            FindUtente.FiltraDitta = False
            FindUtente.DescriptionField = "CONCAT(NOME,' ',COGNOME)"
            FindUtente.Width = Unit.Percentage(90)
            FindUtente.Value = Request("findutente") & ""
            cell.Controls.Add(FindUtente)
            row.Cells.Add(cell)

            ' These empty cells sit under the format, copies and printer columns, which have no
            ' filter.
            cell = New TableCell
            row.Cells.Add(cell)

            cell = New TableCell
            row.Cells.Add(cell)

            cell = New TableCell
            row.Cells.Add(cell)

            ' The last cell, under the 2% column, holds the search button.
            cell = New TableCell
            cell.VerticalAlign = VerticalAlign.Top
            cell.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonCerca As New HtmlInputButton
            ButtonCerca.ID = "ButtonCerca"
            ButtonCerca.Attributes.Add("Class", "ButtonSearch")
            ButtonCerca.Attributes.Add("Title", Language("search"))
            Dim Url As String = ""

            Url += "app=" & ParametroUrl(Request("app"))
            Url += "&page=" & ParametroUrl(Request("page"))
            Url += "&azione=caricatabella"
            ' No paging values are added, so a new search reaches InizializzaValori without
            ' actualpage and starts again from page 1.
            GeneraUrl(Url, True, True, False)
            ' container1 is JavaScript-encoded because it is placed inside a single-quoted script
            ' string.
            ButtonCerca.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")

            cell.Controls.Add(ButtonCerca)
            row.Cells.Add(cell)
            table.Rows.Add(row)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Function StampaCorpo_Body(ByRef DBData As Odbc.OdbcConnection) As Table
        Try
            Dim Table As New Table
            Table.CellPadding = 0
            Table.CellSpacing = 0
            Table.CssClass = "CoolGridSmall"
            Dim Row As TableRow = Nothing
            Dim Cell As TableCell = Nothing
            Dim Filtro As String
            Dim Query As String
            Dim Parametri As New List(Of String)

            Query = "SELECT * FROM pw_config_xstampa "
            ' Only rows for no company or the current company, and whose STATO is null or empty,
            ' are listed.
            Filtro = " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            ' Values are added in the same order as the ? markers they fill, which is the order
            ' ODBC binds them in.
            Parametri.Add(Login.Azienda & "")
            If Not Request("findtipologia") & "" = "" Then
                Filtro += " AND TIPOLOGIA=?"
                Parametri.Add(Request("findtipologia"))
            End If
            If Not Request("findprodotto") & "" = "" Then
                Filtro += " AND PRODOTTO=?"
                Parametri.Add(Request("findprodotto"))
            End If
            If Not Request("findentita") & "" = "" Then
                Filtro += " AND ELEMENTO=?"
                Parametri.Add(Request("findentita"))
            End If
            If Not Request("findutente") & "" = "" Then
                Filtro += " AND UTENTE=?"
                Parametri.Add(Request("findutente"))
            End If
            Query += Filtro

            ' Newest configurations first, assuming CHIAVE grows with each insert.
            Query = Query & " ORDER BY CHIAVE DESC "
            ' Rows per page are worked out again here from the same setting, so the page size is
            ' right even if InizializzaValori stopped early.
            If ListaFunzioni.ContainsKey("RIGHEPERPAGINA") AndAlso Not ListaFunzioni("RIGHEPERPAGINA") = "" Then
                NumeroRighePerPagina = CInt(ListaFunzioni("RIGHEPERPAGINA"))
            Else
                NumeroRighePerPagina = 20
            End If
            ' Example: page 3 at 20 rows gives LIMIT 40,20 on MySQL and OFFSET 40 ROWS FETCH NEXT
            ' 20 ROWS ONLY on SQL Server.
            Select Case Login.DBType
                Case DBType.MySQL
                    If ActualPage > 0 Then
                        Query += " LIMIT " & (ActualPage * NumeroRighePerPagina) - NumeroRighePerPagina & "," & NumeroRighePerPagina
                    Else
                        Query += " LIMIT 0," & NumeroRighePerPagina
                    End If
                Case DBType.SQLServer, DBType.SQLServerNet
                    If ActualPage > 0 Then
                        Query += " OFFSET " & (ActualPage * NumeroRighePerPagina) - NumeroRighePerPagina & " ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    Else
                        Query += " OFFSET 0 ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    End If

                ' Any other database type gets no paging clause and returns every matching row.
                Case Else
            End Select

            ' The count reuses the same filter text and parameters, so TotalPage matches the rows
            ' the paged query can return.
            Dim CommandDB As New Odbc.OdbcCommand("SELECT COUNT(*) FROM pw_config_xstampa " & Filtro, DBData)
            For Indice As Integer = 0 To Parametri.Count - 1
                ' ODBC binds parameters by position, so the "@p" names only need to be distinct.
                CommandDB.Parameters.AddWithValue("@p" & Indice, Parametri(Indice))
            Next
            Dim TotRighe As Integer = Long.Parse(CommandDB.ExecuteScalar())
            ' Example: 45 rows at 20 per page gives ceiling(2.25) = 3; no rows gives 0, which
            ' hides the pager.
            TotalPage = Math.Ceiling(TotRighe / NumeroRighePerPagina)

            Dim DataAdapter As New Odbc.OdbcDataAdapter(Query, DBData)
            For Indice As Integer = 0 To Parametri.Count - 1
                DataAdapter.SelectCommand.Parameters.AddWithValue("@p" & Indice, Parametri(Indice))
            Next
            Dim lista As New DataTable
            DataAdapter.Fill(lista)
            Dim RigheDati As System.Collections.IEnumerator = lista.Rows.GetEnumerator
            While RigheDati.MoveNext
                Dim riga As DataRow = CType(RigheDati.Current, DataRow)
                Row = New TableRow

                Cell = New TableCell
                Cell.Width = Unit.Percentage(8)
                ' Only these three kinds get a label; any other value leaves the cell empty.
                Select Case riga("TIPOLOGIA")
                    Case FunzioniStampe.Tipologia.Generico
                        Cell.Text = "generico"
                    Case FunzioniStampe.Tipologia.Ddt_Fornitore
                        Cell.Text = "ddt fornitore"
                    Case FunzioniStampe.Tipologia.Produzione
                        Cell.Text = "produzione"
                End Select
                Row.Cells.Add(Cell)

                Cell = New TableCell
                Cell.Width = Unit.Percentage(14)
                If (riga("ELEMENTO") & "").trim <> "" Then
                    ' Shows the code, then the entity name read from an_enti over the open company
                    ' connection.
                    Cell.Text = riga("ELEMENTO") & " - " & Utility.GetCodeValue(DBData, "an_enti", riga("ELEMENTO"), "CODICE", "RAGIONE")
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(14)
                If (riga("PRODOTTO") & "").trim <> "" Then
                    Cell.Text = riga("PRODOTTO") & " - " & Utility.GetCodeValue(DBData, "an_prod", riga("PRODOTTO"), "CODICE", "DESCRIZIONE")
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(14)
                If (riga("UTENTE") & "").trim <> "" Then
                    ' Shows only the user's full name, looked up through the general connection
                    ' string rather than the open connection.
                    Cell.Text = Utility.GetCodeValue(CStr(Login.DBString), "an_utenti", CStr(riga("UTENTE")), "CODICE", "CONCAT(NOME,' ',COGNOME)")
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(20)
                Cell.Text = riga("FORMATO")
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                ' Shows the copy mode and then the copy count, separated by a space.
                Cell.Text = riga("MODCOPIE") & " " & riga("COPIE")
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(18)
                Cell.Text = riga("STAMPANTE")
                Row.Cells.Add(Cell)

                ' Passes the enumerator so the menu can take CHIAVE from the current row.
                StampaCorpo_Body_Menu(Row, RigheDati)

                Table.Rows.Add(Row)
            End While

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Private Sub StampaCorpo_Body_Menu(ByRef Row As TableRow, RigheDati As System.Collections.IEnumerator)
        Try
            Dim Cella As New TableCell
            Cella.Width = Unit.Percentage(2)
            Cella.HorizontalAlign = HorizontalAlign.Center

            Dim IconMenu As New HtmlInputButton
            ' Both ids carry the row's CHIAVE value, so each row's button opens its own menu.
            IconMenu.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE")
            IconMenu.Attributes.Add("class", "ButtonDownload")
            Dim Titolo As String = ""
            If Language.ContainsKey("azioni") Then
                Titolo = Language("azioni")
            Else
                Titolo = "azioni"
            End If
            Dim Menu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE"), Me.ClientID, True, False, Titolo)
            ' The menu is added to the user control, not the cell, and is tied to the button below
            ' by LinkToControl.
            Me.Controls.Add(Menu)

            Menu.LinkToControl(IconMenu, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra)
            Cella.Controls.Add(IconMenu)
            Row.Cells.Add(Cella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Function StampaCorpo_Footer() As Table
        Try
            Dim Table As New Table
            Table.CssClass = "FooterTable"
            Table.Width = Unit.Percentage(100)
            Table.CellSpacing = 0
            Table.CellPadding = 0

            Dim Row As New TableRow
            Row.CssClass = "Pager"
            Dim Cell As New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Center

            Dim url As String = ""

            Dim ButtonBackward As New HtmlInputButton
            ButtonBackward.ID = "PageBackward"
            ButtonBackward.Attributes.Add("Class", "LeftArrow")
            If Language.ContainsKey("backward") Then
                ButtonBackward.Attributes.Add("Title", Language("backward"))
            Else
                ButtonBackward.Attributes.Add("Title", "backward")
            End If
            url = "app=" & ParametroUrl(Request("app"))
            url += "&page=" & ParametroUrl(Request("page"))
            url += "&azione=pagebackward"
            ' With paging on, the URL carries the ActualPage and TotalPage written at render time,
            ' and PageBackward then moves from that page on the next request.
            GeneraUrl(url, True, True, True)
            ButtonBackward.Attributes.Add("onclick", "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")
            Cell.Controls.Add(ButtonBackward)

            Dim LabelPage As New Label
            LabelPage.CssClass = "Label"
            If Language.ContainsKey("page") Then
                LabelPage.Text = Language("page")
            Else
                LabelPage.Text = "page"
            End If
            Cell.Controls.Add(LabelPage)

            Dim InputPage As New TextBox
            InputPage.CssClass = "InputPage"
            InputPage.ID = "InputPage"
            ' Allows up to five digits; PageGo then clamps the number into 1..TotalPage.
            InputPage.MaxLength = 5
            InputPage.Attributes.Add("Size", "5")
            InputPage.Text = ActualPage.ToString
            Cell.Controls.Add(InputPage)

            LabelPage = New Label
            LabelPage.CssClass = "Label"
            If Language.ContainsKey("of") Then
                LabelPage.Text = Language("of")
            Else
                LabelPage.Text = "of"
            End If
            ' Example: "of 3" when TotalPage is 3.
            LabelPage.Text += " " & TotalPage.ToString
            Cell.Controls.Add(LabelPage)

            Dim ButtonGo As HtmlInputButton
            ButtonGo = New HtmlInputButton
            ButtonGo.Attributes.Add("Class", "ButtonGo")
            url = "app=" & ParametroUrl(Request("app"))
            url += "&page=" & ParametroUrl(Request("page"))
            url += "&azione=pagego"
            GeneraUrl(url, True, True, True)
            ' The typed page is read from the textbox at click time and arrives as "inputpage" for
            ' PageGo.
            url += "&inputpage='+ encodeURIComponent(" & Me.ClientID & "_InputPage.value) + '"
            ButtonGo.Attributes.Add("onclick", "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")
            If Language.ContainsKey("go") Then
                ButtonGo.Value = Language("go")
            Else
                ButtonGo.Value = "go"
            End If
            Cell.Controls.Add(ButtonGo)

            ButtonBackward = New HtmlInputButton
            ButtonBackward.ID = "PageForward"
            ButtonBackward.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                ButtonBackward.Attributes.Add("Title", Language("forward"))
            Else
                ButtonBackward.Attributes.Add("Title", "forward")
            End If
            url = "app=" & ParametroUrl(Request("app"))
            url += "&page=" & ParametroUrl(Request("page"))
            url += "&azione=pageforward"
            GeneraUrl(url, True, True, True)
            ButtonBackward.Attributes.Add("onclick", "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "')")
            Cell.Controls.Add(ButtonBackward)

            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Return Table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Moves back one page but never below 1; example: 3 becomes 2, and 1 stays 1.
    ''' </summary>
    Private Sub PageBackward()
        If ActualPage > 1 Then
            ActualPage -= 1
        Else
            ActualPage = 1
        End If
    End Sub
    ''' <summary>
    ''' Moves forward one page; example: with TotalPage 3, page 2 becomes 3 and page 3 stays 3, and
    ''' a page below 1 is set to TotalPage.
    ''' </summary>
    Private Sub PageForward()
        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage += 1
        Else
            ActualPage = TotalPage
        End If
    End Sub
    ''' <summary>
    ''' Example: with TotalPage 3, an input of "7" gives 3; an input that is blank after
    ''' ValidateString gives 0, which is raised to 1.
    ''' </summary>
    Private Sub PageGo()
        If Utility.ValidateString(Request("inputpage"), MatchType.NumericOnly).Trim = "" Then
            ActualPage = 0
        Else
            ActualPage = Long.Parse(Utility.ValidateString(Request("inputpage"), MatchType.NumericOnly))
        End If
        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Appends parameters to a URL that ends up inside a single-quoted AjaxExecute call, so each
    ''' part must stay valid inside that script string.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean, ByVal Cerca As Boolean, ByVal Paginazione As Boolean)
        Try
            If Container Then
                Url += "&container1=" & ParametroUrl(Request("container1"))
                Url += "&container2=" & ParametroUrl(Request("container2"))
                Url += "&container3=" & ParametroUrl(Request("container3"))
            End If
            If Cerca Then
                ' Each fragment closes the script string, adds the value of a filter element read
                ' at click time, and opens the string again; the popups' _Hidden fields hold the
                ' chosen codes.
                Url += "&findtipologia='+ encodeURIComponent($('" & Me.ClientID & "_FindTipologia').value)+'"
                Url += "&findprodotto='+ encodeURIComponent($('" & Me.ClientID & "_FindProdotto_Hidden').value)+'"
                Url += "&findentita='+ encodeURIComponent($('" & Me.ClientID & "_FindEntita_Hidden').value)+'"
                Url += "&findutente='+ encodeURIComponent($('" & Me.ClientID & "_FindUtente_Hidden').value)+'"

            End If
            If Paginazione Then
                ' These are the server values at render time, not values read in the browser.
                Url += "&actualpage=" & ActualPage
                Url += "&totalpage=" & TotalPage
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Function ParametroUrl(ByVal Valore As String) As String
        ' A null value becomes an empty string before escaping; for example, "a b" becomes
        ' "a%20b".
        Return Uri.EscapeDataString(Valore & "")
    End Function
End Class
