' Builds the windows of the multiple-label function and starts the label generation.
' GeneraWindowEtichetteMultiple creates the window and its key handling, and
' GeneraWindowEtichetteMultiple_Tabella fills it on one ODBC connection. That connection feeds a
' header with a label-type dropdown taken from an_etichette and, when the chosen type needs an
' entity, a filterable, checkable list of an_enti rows. Every control re-posts through AjaxExecute
' with request values (tipoetichetta, the cerca* filters and, on confirmation, listaintestatari
' plus confermato=true), so each change rebuilds the window from the request.
' GeneraEtichetteMultiple passes the checked entity codes to the recipient-label generator and
' opens the returned file as a PDF. GeneraWindowConfig builds the add/modify configuration window
' in the same way.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region " Etichetta Multipla "

    ''' <summary>
    ''' Exceptions are logged and the window is simply not completed; nothing is reported to the
    ''' caller.
    ''' </summary>
    Private Sub GeneraWindowEtichetteMultiple()

        Try

            ' The window ID windowetichettemultiple is the name every AjaxExecute call and
            ' key-list call in this region targets, so it must stay in step with those strings.
            Dim Window As New WebWindow.WebWindow(Login, "windowetichettemultiple", True, Request("container2"))
            If Language.ContainsKey("nuovaetichetta") = True Then Window.Title = Language.Item("nuovaetichetta") Else Window.Title = "nuovaetichetta"
            Window.Width = 900
            Window.Height = 400
            ' The content is built before the window is added to the page, so the window carries
            ' its full content when it is inserted.
            GeneraWindowEtichetteMultiple_Tabella(Window)
            Me.Controls.Add(Window)

            Dim Keys_ListaIntestatari As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter inside this window presses the entity search button created in the filter row.
            Keys_ListaIntestatari.EnterKey = Me.ClientID & "_ButtonCercaIntes"
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, Keys_ListaIntestatari, "windowetichettemultiple")
            Me.Controls.Add(KeyboardManager)

            ' Container4 and Container5 are the output targets passed, with the ClientID prefix,
            ' to the entity-type search popup in the filter row.
            Dim DivContainer As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer.ID = "Container4"
            Me.Controls.Add(DivContainer)

            DivContainer = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer.ID = "Container5"
            Me.Controls.Add(DivContainer)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' A single connection is opened here and lent to the header and the entity list. The Finally
    ''' block closes it whenever an exception skips the normal Close.
    ''' </summary>
    Private Sub GeneraWindowEtichetteMultiple_Tabella(ByRef Window As WebWindow.WebWindow)

        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Recupero Anagrafica Etichetta
            Dim AnagraficaEtichetta As New PWKernel.FunzioniEtichette.AnagraficaEtichetta
            ' With no tipoetichetta, AnagraficaEtichetta stays a new, empty instance. The toolbar
            ' then leaves out listaintestatari, and the main table gets no rows.
            If (Request("tipoetichetta") & "") <> "" Then

                ' A non-numeric tipoetichetta or an unknown type throws, which skips the rest of
                ' this method, so the main table is never added to the window.
                AnagraficaEtichetta = FunzioniEtichette.RecuperaAnagraficaEtichetta(DBData, Integer.Parse((Request("tipoetichetta") & "").Trim()))
                If ((AnagraficaEtichetta.Codice & "").Trim() = "") Then Throw New Exception("er_RecuperaAnagraficaEtichetta")

            End If

            'ToolBar
            GeneraWindowEtichetteMultiple_Tabella_ToolBar(Window, AnagraficaEtichetta)

            'Intestazione
            GeneraWindowEtichetteMultiple_Tabella_Intestazione(Window, DBData)

            'Tabella Principale
            Dim MainTable As New Table
            MainTable.CssClass = "InTable"
            MainTable.CellPadding = 2
            MainTable.CellSpacing = 2

            If (Request("tipoetichetta") & "") <> "" Then

                'Intestatari
                Dim MainRow As New TableRow
                Dim MainCell As New TableCell
                MainCell.ColumnSpan = 2
                ' When the label type needs an entity, the first row receives the scrollable
                ' entity list with its filters.
                If CBool(AnagraficaEtichetta.NecessitaIntestatario) Then

                    GeneraWindowEtichetteMultiple_Tabella_Intestatari(DBData, MainCell)

                ElseIf (AnagraficaEtichetta.NecessitaProdotto = True) Then

                End If
                MainRow.Cells.Add(MainCell)
                MainTable.Rows.Add(MainRow)

                'Row centrale con operazioni su tutti
                MainRow = New TableRow()
                MainCell = New TableCell()
                MainCell.ColumnSpan = 2
                MainCell.HorizontalAlign = HorizontalAlign.Right
                MainCell.Text = "&nbsp;"
                MainRow.Cells.Add(MainCell)
                MainTable.Rows.Add(MainRow)

            End If

            Window.Controls.Add(MainTable)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' The state check avoids a second Close after the normal path has already closed the
            ' connection at the end of the Try.
            If (DBData.State <> ConnectionState.Closed) Then DBData.Close()
        End Try

    End Sub

    Private Sub GeneraWindowEtichetteMultiple_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow, ByVal AnagraficaEtichetta As PWKernel.FunzioniEtichette.AnagraficaEtichetta)

        Try

            ' The toolbar goes on the user control, not inside the window; its ID
            ' toolwindowetichettemultiple is the one the buttons deactivate before posting.
            Dim ToolBarHeader As New ControlliGrafici.ToolBar(Login, "toolwindowetichettemultiple", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Me.Controls.Add(ToolBarHeader)

            'Aggiunta tasto Checkall
            Dim TextButton As String = ""
            If Language.ContainsKey("selezionatutti") = True Then TextButton = Language.Item("selezionatutti") Else TextButton = "selezionatutti"
            ' CheckboxSelection is given the entity table's client ID and the group 'intestatari',
            ' the same Group attribute set on every row checkbox, so only those boxes are toggled.
            ToolBarHeader.AddButton("CheckboxSelection(true,'" & Me.ClientID & "_TableListaIntestatari','intestatari','STW');", "ButtonCheck", TextButton)

            'Aggiunta tasto UncheckAll
            If Language.ContainsKey("deselezionatutti") = True Then TextButton = Language.Item("deselezionatutti") Else TextButton = "deselezionatutti"
            ToolBarHeader.AddButton("CheckboxSelection(false,'" & Me.ClientID & "_TableListaIntestatari','intestatari','STW');", "ButtonUncheck", TextButton)

            'Salva Configurazione
            Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione")) & ""
            url &= "&confermato=true"
            ' The label type is read from the dropdown at click time, so the generation uses
            ' whatever type is currently shown.
            url &= "&tipoetichetta='+ $('" & Me.ClientID & "_DropTipoEtichetta').value +'"
            If (AnagraficaEtichetta.Codice & "").Trim() <> "" Then

                If CBool(AnagraficaEtichetta.NecessitaIntestatario) Then

                    ' For a type that needs an entity, the values of the checked boxes (the entity
                    ' codes) are collected on the client and URL-encoded into listaintestatari.
                    url &= "&listaintestatari='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TableListaIntestatari','value')) + '"

                ElseIf (AnagraficaEtichetta.NecessitaProdotto = True) Then

                End If

            End If
            GeneraUrl(url, True, True, True, False)

            If Language.ContainsKey("generaetichette") Then
                TextButton = Language.Item("generaetichette")
            Else
                TextButton = ("generaetichette")
            End If
            ' The generate button differs from the dropdown's refresh URL by confermato=true and
            ' the entity list.
            ToolBarHeader.AddButton("DeActivateActionKeyList('windowetichettemultiple');DeActivateFunctionKeyList('toolwindowetichettemultiple');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowetichettemultiple');", "ButtonAccept", TextButton)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' This method runs its own query on the connection it is given and does not close it.
    ''' </summary>
    Private Sub GeneraWindowEtichetteMultiple_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection)

        Try

            'Container 
            Dim Container As New Table
            Container.CssClass = "WhiteTable"
            Container.Width = Unit.Percentage(100)
            Container.CellPadding = 3
            Container.CellSpacing = 3

            Dim ImageDataRow As TableRow = New TableRow
            Dim ImageDataCell As TableCell = New TableCell
            ImageDataCell.Width = Unit.Pixel(60)
            Dim iconaDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            iconaDiv.Attributes.Add("Class", "IconDiv Barcode")
            ImageDataCell.Controls.Add(iconaDiv)
            ImageDataRow.Cells.Add(ImageDataCell)

            ImageDataCell = New TableCell
            ImageDataCell.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazioneetichettemultiple") = True Then ImageDataCell.Text = Language.Item("spiegazioneetichettemultiple") Else ImageDataCell.Text = "spiegazioneetichettemultiple"
            ImageDataRow.Cells.Add(ImageDataCell)

            ImageDataCell = New TableCell
            Dim DropTipoEtichetta As New DropDownList
            DropTipoEtichetta.ID = "DropTipoEtichetta"
            DropTipoEtichetta.Width = Unit.Pixel(200)
            Dim DropDataItem As New ListItem("", "")
            DropTipoEtichetta.Items.Add(DropDataItem)

            Dim querystring As String
            ' Only label types with MULTIPLA equal to 0 are offered. The first item is blank, so
            ' no type is selected until the user picks one.
            querystring = "SELECT * FROM an_etichette WHERE MULTIPLA=0"
            Dim DBcommand As New OdbcCommand(querystring, DBData)
            Dim defaultsda As New OdbcDataAdapter(DBcommand)
            Dim EtichetteTable As New DataTable
            defaultsda.Fill(EtichetteTable)
            For Each EtichettaRow In EtichetteTable.Rows

                ' Each item shows DESCRIZIONE and carries CODICE as its value; that value is
                ' posted back as tipoetichetta.
                DropDataItem = New ListItem(EtichettaRow("DESCRIZIONE"), EtichettaRow("CODICE"))
                DropTipoEtichetta.Items.Add(DropDataItem)

            Next
            ' The previously chosen type is restored from the request. Setting SelectedValue to a
            ' value not in the list throws, which is logged and leaves the header out of the
            ' window.
            If (Request("tipoetichetta") & "").Trim() <> "" Then DropTipoEtichetta.SelectedValue = Request("tipoetichetta") & ""
            ImageDataCell.Controls.Add(DropTipoEtichetta)

            'Refresh dell'anteprima
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione")) & ""
            Url &= "&tipoetichetta='+ $('" & Me.ClientID & "_DropTipoEtichetta').value +'"
            GeneraUrl(Url, True, True, True, False)
            ' Changing the type reloads the window without confermato, so it only redraws the
            ' header and the entity list for the new type.
            DropTipoEtichetta.Attributes.Add("onchange", "DeActivateActionKeyList('windowetichettemultiple');DeActivateFunctionKeyList('toolwindowetichettemultiple');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowetichettemultiple',false);")

            ImageDataRow.Cells.Add(ImageDataCell)
            Container.Rows.Add(ImageDataRow)

            Window.Controls.Add(Container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' The header and body are built separately but use the same column widths, 100, 150, 620 and
    ''' 30 pixels, so their columns line up in the scroll table.
    ''' </summary>
    Private Sub GeneraWindowEtichetteMultiple_Tabella_Intestatari(ByRef DBData As OdbcConnection, ByRef CellPrincipale As TableCell)

        Try

            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollintestatarietichette", 230, True, 900, True, True)
            CellPrincipale.Controls.Add(ScrollTable)

            ' Either builder returns Nothing on failure, and that value is assigned to the scroll
            ' table as is.
            ScrollTable.Header = GeneraWindowEtichetteMultiple_Tabella_Intestatari_Header()
            ScrollTable.Body = GeneraWindowEtichetteMultiple_Tabella_Intestatari_Body(DBData)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    Private Function GeneraWindowEtichetteMultiple_Tabella_Intestatari_Header() As Table

        Try

            Dim HeaderTable As New Table
            HeaderTable.CssClass = "CoolGridSmall"

            Dim RowHeader As New TableRow
            Dim CellHeader As New TableHeaderCell
            CellHeader.Width = Unit.Pixel(100)
            If Language.ContainsKey("codice") = True Then CellHeader.Text = Language.Item("codice") Else CellHeader.Text = "codice"
            RowHeader.Cells.Add(CellHeader)

            CellHeader = New TableHeaderCell
            CellHeader.Width = Unit.Pixel(150)
            If Language.ContainsKey("tipo") = True Then CellHeader.Text = Language.Item("tipo") Else CellHeader.Text = "tipo"
            RowHeader.Cells.Add(CellHeader)

            CellHeader = New TableHeaderCell
            CellHeader.Width = Unit.Pixel(620)
            If Language.ContainsKey("ragione") = True Then CellHeader.Text = Language.Item("ragione") Else CellHeader.Text = "ragione"
            RowHeader.Cells.Add(CellHeader)

            CellHeader = New TableHeaderCell
            CellHeader.Width = Unit.Pixel(30)
            RowHeader.Cells.Add(CellHeader)

            HeaderTable.Rows.Add(RowHeader)
            ' The filter row is appended below the column titles as a second header row.
            Call GeneraWindowEtichetteMultiple_Tabella_Intestatari_Header_Filtr(HeaderTable)

            Return HeaderTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Private Sub GeneraWindowEtichetteMultiple_Tabella_Intestatari_Header_Filtr(ByRef Table As Table)

        Try

            Dim HeaderRowSearch As New TableRow
            HeaderRowSearch.CssClass = "TrSearch"

            Dim SearchCell As New TableCell
            Dim textcercacodice As New TextBox
            textcercacodice.ID = "TextCercaCodiceIntes"
            textcercacodice.Width = Unit.Percentage(90)
            ' The filter boxes are refilled from the request, so the typed filters survive each
            ' reload.
            If (Request("cercacodiceintes") & "").Trim() <> "" Then textcercacodice.Text = Request("cercacodiceintes")
            SearchCell.Controls.Add(textcercacodice)
            HeaderRowSearch.Cells.Add(SearchCell)

            SearchCell = New TableCell
            SearchCell.Width = Unit.Pixel(150)
            ' The entity-type popup searches an_enti_tipo and writes into the Container4 and
            ' Container5 divs created alongside the window; its selected value is read back as
            ' RicercaTipoIntes_Hidden.
            Dim sottofam As New PopUpRicerca.PopupRicerca(Login, "RicercaTipoIntes", "an_enti_tipo", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            If (Request("cercatipointes") & "").Trim() <> "" Then sottofam.Value = Request("cercatipointes")
            SearchCell.Controls.Add(sottofam)
            HeaderRowSearch.Cells.Add(SearchCell)

            SearchCell = New TableCell
            SearchCell.Width = Unit.Pixel(620)
            textcercacodice = New TextBox
            textcercacodice.ID = "TextCercaRagioneIntes"
            textcercacodice.Width = Unit.Percentage(90)
            If (Request("cercaragioneintes") & "").Trim() <> "" Then textcercacodice.Text = Request("cercaragioneintes")
            SearchCell.Controls.Add(textcercacodice)
            HeaderRowSearch.Cells.Add(SearchCell)

            SearchCell = New TableCell
            Dim cercaintes As New HtmlInputButton
            cercaintes.ID = "ButtonCercaIntes"
            cercaintes.Attributes.Add("class", "ButtonSearch")
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione")) & ""
            Url &= "&tipoetichetta='+ $('" & Me.ClientID & "_DropTipoEtichetta').value +'"
            Url &= "&cercacodiceintes='+ $('" & Me.ClientID & "_TextCercaCodiceIntes').value +'"
            Url &= "&cercatipointes='+ $('" & Me.ClientID & "_RicercaTipoIntes_Hidden').value +'"
            Url &= "&cercaragioneintes='+ $('" & Me.ClientID & "_TextCercaRagioneIntes').value +'"
            GeneraUrl(Url, True, True, True, False)
            ' The search re-posts the label type and all three filters without confermato, so it
            ' only rebuilds the list.
            cercaintes.Attributes.Add("onclick", "DeActivateActionKeyList('windowetichettemultiple');DeActivateFunctionKeyList('toolwindowetichettemultiple');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowetichettemultiple',false);")
            SearchCell.Controls.Add(cercaintes)
            HeaderRowSearch.Cells.Add(SearchCell)

            Table.Rows.Add(HeaderRowSearch)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Filters are added only when the matching request value is non-blank; with no filters, every
    ''' an_enti row whose STATO is empty is listed.
    ''' </summary>
    Private Function GeneraWindowEtichetteMultiple_Tabella_Intestatari_Body(ByRef DBData As OdbcConnection) As Table

        Try

            Dim BodyTable As New Table
            BodyTable.ID = "TableListaIntestatari"
            BodyTable.CssClass = "CoolGridSmall"

            Dim DBCommand As New OdbcCommand()
            DBCommand.Connection = DBData
            Dim QueryString As String = "SELECT * FROM an_enti WHERE STATO=''"
            If (Request("cercacodiceintes") & "").Trim <> "" Then
                ' ODBC binds ? placeholders by position, not name, so the parameters must be added
                ' in the same order as the clauses: code, then name, then type.
                QueryString &= " AND CODICE LIKE ?"
                ' The code filter matches anywhere in the field; for example, AB becomes %AB%,
                ' which matches XABY.
                DBCommand.Parameters.AddWithValue("codice", "%" & Request("cercacodiceintes") & "%")
            End If
            If (Request("cercaragioneintes") & "").Trim <> "" Then
                QueryString &= " AND RAGIONE LIKE ?"
                DBCommand.Parameters.AddWithValue("ragione", "%" & Request("cercaragioneintes") & "%")
            End If
            If (Request("cercatipointes") & "").Trim <> "" Then
                QueryString &= " AND TIPO=?"
                DBCommand.Parameters.AddWithValue("tipo", Request("cercatipointes") & "")
            End If
            DBCommand.CommandText = QueryString

            Dim Sda As New OdbcDataAdapter(DBCommand)
            Dim IntestatariTable As New DataTable
            Sda.Fill(IntestatariTable)

            For Each IntestatarioRow In IntestatariTable.Rows

                Dim DataRow As New TableRow

                'Cella Codice
                Dim DataCell As New TableCell
                DataCell.Width = Unit.Pixel(100)
                ' The values are HTML-encoded because cell text is rendered as markup.
                DataCell.Text = HttpUtility.HtmlEncode(IntestatarioRow("CODICE") & "")
                DataRow.Cells.Add(DataCell)

                'Cella Tipo
                DataCell = New TableCell
                DataCell.Width = Unit.Pixel(150)
                DataCell.Text = HttpUtility.HtmlEncode(IntestatarioRow("TIPO") & "")
                DataRow.Cells.Add(DataCell)

                'Cella Ragione
                DataCell = New TableCell
                DataCell.Width = Unit.Pixel(620)
                DataCell.Text = HttpUtility.HtmlEncode(IntestatarioRow("RAGIONE") & "")
                DataRow.Cells.Add(DataCell)

                'Checkbox di selezione
                DataCell = New TableCell
                DataCell.Width = Unit.Pixel(30)
                DataCell.HorizontalAlign = HorizontalAlign.Center
                Dim CheckIntestatario As New System.Web.UI.HtmlControls.HtmlInputCheckBox
                ' Each checkbox's ID includes the entity code, and its Value holds the code read
                ' by CheckedDataToString; the Group attribute ties it to the select-all and
                ' deselect-all buttons.
                CheckIntestatario.ID = "CheckIntestatario" & IntestatarioRow("CODICE")
                CheckIntestatario.Attributes.Add("Group", "intestatari")
                CheckIntestatario.Value = IntestatarioRow("CODICE")
                DataCell.Controls.Add(CheckIntestatario)
                DataRow.Cells.Add(DataCell)

                BodyTable.Rows.Add(DataRow)

            Next

            Return BodyTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Private Sub GeneraEtichetteMultiple()

        Try

            Dim GALDANEX_EtichettaRecapito As New GALDANEX_Etichetta_Recapito(Login, Language)
            ' listaintestatari is the comma-free string CheckedDataToString built on the client,
            ' passed through unchanged; the generator returns the name of the file it produced.
            Dim NomeFile As String = GALDANEX_EtichettaRecapito.GeneraEtichetta(Request("listaintestatari") & "")

            Dim Scripting As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The inline script opens fileviewer.aspx in a new browser window, passing the
            ' returned file name and mime=pdf.
            Scripting.InnerHtml = "window.open('fileviewer.aspx?file=" & NomeFile & "&mime=pdf');"
            Me.Controls.Add(Scripting)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region " Config "

    ''' <summary>
    ''' The title depends on azione: modificaconfig gives the modify title, and any other value
    ''' gives the add title.
    ''' </summary>
    Private Sub GeneraWindowConfig()

        Try

            Dim Window As New WebWindow.WebWindow(Login, "windowaggiungiconfig", True, Request("container2"))
            If (Request("azione") & "").Trim = "modificaconfig" Then
                Window.Title = If(Language.ContainsKey("modificaconfig"), Language.Item("modificaconfig"), "modificaconfig")
            Else
                Window.Title = If(Language.ContainsKey("aggiungiconfig"), Language.Item("aggiungiconfig"), "aggiungiconfig")
            End If
            Window.Width = 700
            Window.Height = 370

            'Creazione Tabella Window
            GeneraWindowConfig_Tabella(Window)

            ' Closing the window deactivates its action and function key lists, so their shortcuts
            ' stop once the window is gone.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowaggiungiconfig');DeActivateFunctionKeyList('toolwindowaggiungiconfig');"
            Me.Controls.Add(Window)

            Dim Keys_Config As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter in this window presses the ButtonConferma control with the ClientID prefix.
            Keys_Config.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, Keys_Config, "windowaggiungiconfig")
            Me.Controls.Add(KeyboardManager)

            Dim keys_toolbar As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            Dim KeyboardManagerToolbar As New ControlliGrafici.KeyboardManager(Login, keys_toolbar, "toolwindowaggiungiconfig")
            Me.Controls.Add(KeyboardManagerToolbar)

            ' container4 and container5 are added as output targets next to the window, in the
            ' same way as the multiple-label window.
            Dim DivContainer As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer.ID = "container4"
            Me.Controls.Add(DivContainer)

            DivContainer = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivContainer.ID = "container5"
            Me.Controls.Add(DivContainer)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

End Class
