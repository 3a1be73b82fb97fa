' Builds the order card's notes section and its presses, moulds and compounds section as server
' controls added to this user control. Each top-level builder opens its own ODBC connection, adds
' a toolbar, then fills a ScrollTable with tables from its helper methods, closing the connection
' in Finally. Action buttons appear only when ModalitaScheda is Modifica, apart from the view-only
' notes button of the combination toolbar. Each button's query string is built from the current
' Request, passed to GeneraUrl, and wrapped by ScriptAjaxExecute into an AjaxExecute POST into a
' container, usually the one named by Request("container2"). The builders log exceptions through
' Utility.LogRecord instead of rethrowing, and Ordine must be set before the combination toolbar
' or the note rows read it.
Imports PWKernel
Imports ControlliGrafici
Imports TelnoVan

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Function flags looked up by name. A "MODIFICANOTE" entry must parse with Boolean.Parse; any
    ''' value other than "True" or "False" throws inside StampaTabellaNote_RigheDati_CascadeMenu,
    ''' where the error is logged and that row gets no action cell.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)

    ''' <summary>
    ''' The production order shown by the card. Its Chiave keys the note and combination lookups,
    ''' and its StatoOrdine decides whether a combination can be inserted or deleted.
    ''' </summary>
    Private Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione


    ''' <summary>
    ''' Opens both connections before anything is built, adds the toolbar, then one padded row per
    ''' note, each holding the nested card from StampaTabellaNote_Nota. The note list comes from the
    ''' company connection, keyed by the order key in the request rather than by Ordine.
    ''' </summary>
    Private Sub StampaTabellaNote()
        Dim DBData As New Odbc.OdbcConnection
        Dim DBSys As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBString
            DBData.Open()
            DBSys.ConnectionString = Login.DBAziendaString
            DBSys.Open()

            StampaTabellaNote_ToolBar()


            ' The scroll table is added to the page before its body exists, so if a later step
            ' throws, the toolbar and an empty scroll table still render.
            Dim ScrollTableNote As New ScrollTable(Login, Me.ClientID, "containernote", 95, False, 0, True, True)
            Me.Controls.Add(ScrollTableNote)

            Dim TabellaMessaggi As New Table
            TabellaMessaggi.Width = Unit.Percentage(100)
            TabellaMessaggi.CssClass = "PadTable"
            ' CInt throws when chiaveordine is missing or not numeric. The catch then logs it and
            ' no body is assigned.
            Dim ListaNote As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteRigaOrdine(DBSys, CInt(Request("chiaveordine")), FunzioniCommenti.ModalitaRestituzioneNota.Tutte)
            For Each Nota As FunzioniCommenti.Nota In ListaNote
                Dim Row As New TableRow
                Dim Cella As New TableCell
                Cella.CssClass = "PadCell"

                Cella.Controls.Add(StampaTabellaNote_Nota(DBSys, DBData, Nota))

                Row.Cells.Add(Cella)

                TabellaMessaggi.Rows.Add(Row)
            Next
            ScrollTableNote.Body = TabellaMessaggi

            ' Closes on the normal path. The Finally below closes whatever is still open when an
            ' exception skipped these lines.
            DBData.Close()
            DBSys.Close()


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a card for one note: a centred icon cell on the left, the note text with an action
    ''' cell beside it, and a line with the author and the timestamp. Any error is logged and
    ''' Nothing is returned.
    ''' </summary>
    Private Function StampaTabellaNote_Nota(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal Nota As FunzioniCommenti.Nota) As Table
        Try

            Dim MainTable As New Table
            MainTable.CellPadding = 0
            MainTable.CellSpacing = 0
            MainTable.CssClass = "WhiteTable"
            MainTable.Width = Unit.Percentage(100)

            Dim Header As New TableRow
            Dim Cell As New TableCell
            Header = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Percentage(5)
            Cell.RowSpan = 3
            Dim div As New HtmlGenericControl("DIV")
            div.Attributes.Add("class", "NoteSmall")
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.VerticalAlign = VerticalAlign.Middle
            Cell.Controls.Add(div)
            Header.Cells.Add(Cell)
            Cell = New TableCell
            ' HtmlEncode makes the note render as literal text, so a note containing "<b>" shows
            ' those characters instead of bold text.
            Cell.Text = HttpUtility.HtmlEncode(Nota.Nota)
            Cell.ColumnSpan = 2
            Cell.Width = Unit.Percentage(93)
            Header.Cells.Add(Cell)
            Cell = New TableCell
            Cell.Text = ""
            Cell.Width = Unit.Percentage(2)
            ' In Modifica mode the action cell gets a button linked to a cascade menu with modify
            ' and delete entries. The menu itself is added to the user control, not to the cell.
            ' Both IDs carry Nota.Chiave, so each note gets its own button and menu.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
                Button.ID = "Download_" & Nota.Chiave
                Button.Attributes.Add("class", "ButtonDownload")
                Dim Label As String = ""
                If Language.ContainsKey("azioni") Then Label = Language("azioni") Else Label = "azioni"
                Dim MenuAll As New CascadeMenu(Login, "MenuAll_" & Nota.Chiave, Me.ClientID, True, False, Label, 0)
                Dim url As String = ""
                url = "app=" & Request("app")
                url &= "&page=2"
                url &= "&azione=modificanotatestata"
                url &= "&chiavenota=" & Nota.Chiave
                url &= "&chiaveofferta=" & Request("chiaveofferta")
                Me.GeneraUrl(url, True, True, True, True)
                If Language.ContainsKey("modifica") Then Label = Language("modifica") Else Label = "modifica"
                MenuAll.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonModify", Label, CascadeMenu.Direzione.Sinistra)
                url = "app=" & Request("app")
                url &= "&page=2"
                url &= "&azione=eliminanotatestata"
                url &= "&chiavenota=" & Nota.Chiave
                url &= "&chiaveofferta=" & Request("chiaveofferta")
                Me.GeneraUrl(url, True, True, True, True)
                If Language.ContainsKey("elimina") Then Label = Language("elimina") Else Label = "elimina"
                MenuAll.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonDelete", Label, CascadeMenu.Direzione.Sinistra)

                MenuAll.LinkToControl(Button, CascadeMenu.MouseButtons.LeftButton, CascadeMenu.Direzione.Sinistra, False)
                Me.Controls.Add(MenuAll)
                Cell.Controls.Add(Button)
            Else
                ' In any other mode the cell holds only a space and no menu is created.
                Cell.Text = " "
            End If
            Cell.VerticalAlign = VerticalAlign.Top
            Cell.HorizontalAlign = HorizontalAlign.Right
            Header.Cells.Add(Cell)

            MainTable.Rows.Add(Header)

            Header = New TableRow
            Cell = New TableCell
            Cell.Text = "&nbsp"
            Header.Cells.Add(Cell)
            MainTable.Rows.Add(Header)

            Cell = New TableCell
            ' The author name is looked up in an_utenti as first name and surname joined by a
            ' space. When PWUtente is empty the text starts directly with " - " followed by the
            ' timestamp.
            If Nota.PWUtente <> "" Then Cell.Text = CStr(Utility.GetCodeValue(DBSys, "an_utenti", Nota.PWUtente, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1))
            Cell.Text &= " - "
            ' In this custom format the slashes stand for the current culture's date separator,
            ' and HH gives 24-hour time.
            Cell.Text &= Nota.PWData.ToString("dd/MM/yyyy HH:mm")
            Cell.Font.Italic = True
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.CssClass = "conversation-info"
            Header.Cells.Add(Cell)
            MainTable.Rows.Add(Header)

            Return MainTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the notes toolbar. Only in Modifica mode does it get an insert-note button bound to
    ''' F4; otherwise the toolbar is still added, with no buttons.
    ''' </summary>
    Private Sub StampaTabellaNote_ToolBar()
        Try
            Dim ToolBar As New ToolBar(Login, "ToolNote", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim url As String = ""
            Dim Label As String = ""

            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                url = "app=" & Request("app")
                url &= "&page=2"
                url &= "&azione=inseriscinotatestata"
                Me.GeneraUrl(url, True, True, True, True)
                If Language.ContainsKey("inseriscinota") Then Label = Language("inseriscinota") Else Label = "inseriscinota"
                ToolBar.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonAdd", Label, KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
            End If

            Me.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header for a note grid. The 98% and 2% columns match the text column and the 2% action cell
    ''' that StampaTabellaNote_RigheDati_CascadeMenu appends to each data row. Any error returns
    ''' Nothing.
    ''' </summary>
    Private Function StampaTabellaNote_Header() As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            Dim Header As New TableRow
            Header.CssClass = "HeaderRow"
            Dim Cella As New TableHeaderCell
            Cella.Width = Unit.Percentage(98)
            If Language.ContainsKey("nota") Then Cella.Text = Language("nota") Else Cella.Text = "nota"
            Header.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = ""
            Header.Cells.Add(Cella)

            Tabella.Rows.Add(Header)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the order's notes on the connection passed in, keyed by Ordine.Chiave. Each note gets
    ''' a row with a 40-pixel icon cell, the HTML-encoded text and an action cell. Any error is
    ''' logged and Nothing is returned.
    ''' </summary>
    Private Function StampaTabellaNote_RigheDati(ByRef DBData As Odbc.OdbcConnection) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGrid"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim ListaNote As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteRigaOrdine(DBData, Ordine.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Tutte)
            For Each Nota As FunzioniCommenti.Nota In ListaNote
                Dim Row As New TableRow
                Dim Cella As New TableCell
                Cella.Width = Unit.Pixel(40)
                Dim div As New HtmlGenericControl("DIV")
                div.Attributes.Add("class", "ListeInvioSmall")
                Cella.Controls.Add(div)
                Row.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Text = HttpUtility.HtmlEncode(Nota.Nota)
                Row.Cells.Add(Cella)

                StampaTabellaNote_RigheDati_CascadeMenu(Row, Nota)

                Tabella.Rows.Add(Row)
            Next

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The action cell is added even when empty, so every row keeps the header's column count. The
    ''' menu is added only in Modifica mode and when the MODIFICANOTE flag is true.
    ''' </summary>
    Private Sub StampaTabellaNote_RigheDati_CascadeMenu(ByRef Row As TableRow, ByVal Nota As FunzioniCommenti.Nota)
        Try
            Dim Cell As New TableCell
            Cell.Width = Unit.Percentage(2)
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                If ListaFunzioni.ContainsKey("MODIFICANOTE") AndAlso Boolean.Parse(ListaFunzioni("MODIFICANOTE")) Then
                    Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
                    Button.ID = "ButtonMenuNote_" & Nota.Chiave
                    Button.Attributes.Add("class", "ButtonDownload")
                    Dim Label As String = ""
                    If Language.ContainsKey("azioni") Then Label = Language("azioni") Else Label = "azioni"
                    Dim MenuAll As New CascadeMenu(Login, "MenuNote_" & Nota.Chiave, Me.ClientID, True, False, Label, 0)
                    Dim url As String = "app=" & Request("app")
                    url &= "&page=2"
                    url &= "&azione=modificanotatestata"
                    Me.GeneraUrl(url, True, True, True, True)
                    ' If(Nota.Chiave, "") turns a Nothing key into an empty string before
                    ' ValidateString checks it against the numeric-string match type.
                    url &= "&chiave=" & Utility.ValidateString(If(Nota.Chiave, ""), TelnoVan.TelnoVan.MatchType.NumericString)
                    If Language.ContainsKey("modificanota") Then Label = Language("modificanota") Else Label = "modificanota"
                    MenuAll.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonModify", Label, CascadeMenu.Direzione.Sinistra)
                    url = "app=" & Request("app")
                    url &= "&page=2"
                    url &= "&azione=eliminanotatestata"
                    url &= "&chiave=" & Utility.ValidateString(If(Nota.Chiave, ""), TelnoVan.TelnoVan.MatchType.NumericString)
                    Me.GeneraUrl(url, True, True, True, True)
                    If Language.ContainsKey("eliminanota") Then Label = Language("eliminanota") Else Label = "eliminanota"
                    MenuAll.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonDelete", Label, CascadeMenu.Direzione.Sinistra)

                    MenuAll.LinkToControl(Button, CascadeMenu.MouseButtons.LeftButton, CascadeMenu.Direzione.Sinistra, False)
                    Cell.Controls.Add(Button)
                    Me.Controls.Add(MenuAll)
                End If

            End If
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the presses, moulds and compounds section on the company connection: toolbar,
    ''' summary, then a scroll table with a header and data rows. NuovoParametro starts at 0 and
    ''' goes to the summary and row builders. A footer for a new parameter is built only in Modifica
    ''' mode when it is above 0 after those calls.
    ''' </summary>
    Private Sub StampaTabellaPresseStampiMescole()
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            StampaTabellaPresseStampiMescole_ToolBar()


            Dim NuovoParametro As Integer = 0
            StampaTabellaPresseStampiMescole_Riassunto(DBData, NuovoParametro)


            ' The scroll table is 80 high in Modifica mode, where a footer can be added, and 100
            ' otherwise.
            Dim HeightScroll As Integer = If(ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica, 80, 100)
            Dim ScrollTableNote As New ScrollTable(Login, Me.ClientID, "ScrollNote", HeightScroll, False, 0, True, True)
            Me.Controls.Add(ScrollTableNote)

            ScrollTableNote.Header = StampaTabellaPresseStampiMescole_RigheDati_Header()
            ScrollTableNote.Body = StampaTabellaPresseStampiMescole_RigheDati(DBData, NuovoParametro)
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica AndAlso NuovoParametro > 0 Then ScrollTableNote.Footer = StampaTabellaPresseStampiMescole_RigheDati_NuovoParametro(DBData, CStr(NuovoParametro))

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the combination toolbar. In Modifica mode without a combination, it offers only
    ''' insert, and only while the order awaits notes or validation. With a combination, it offers
    ''' notes (F4), the report level on page 7 (F6), delete (F5, only in those two states) and
    ''' replacing default parameters (no key). In view mode it offers only the notes button.
    ''' </summary>
    Private Sub StampaTabellaPresseStampiMescole_ToolBar()
        Try
            Dim url As String = ""
            Dim ToolBar As New ToolBar(Login, "ToolPresseStampiMescole", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim Label As String = ""
            ' A key of zero or below means the order has no combination. That choice drives the
            ' first branch below.
            Dim ChiaveCombinazione As Integer = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(CStr(Ordine.Chiave)).Chiave

            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                ' In Modifica mode with no combination, any order state other than the two
                ' awaiting states leaves the toolbar with no buttons.
                If ChiaveCombinazione <= 0 Then
                    If Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InAttesaDiNote OrElse
                                    Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InAttesaDiValidazione Then
                        url = "app=" & Request("app")
                        url &= "&page=2"
                        url &= "&azione=inseriscicombinazione"
                        Me.GeneraUrl(url, True, True, True, True)
                        If Language.ContainsKey("inseriscinuovacombinazione") Then Label = Language("inseriscinuovacombinazione") Else Label = "inseriscinuovacombinazione"
                        ToolBar.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonAdd", Label, KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
                    End If
                Else
                    ' Pulsante 1: Gestione note
                    url = "app=" & Request("app")
                    url &= "&page=2"
                    url &= "&azione=gestionenotecombinazione"
                    url &= "&chiavecombinazione=" & ChiaveCombinazione
                    Me.GeneraUrl(url, True, True, True, True)
                    If Language.ContainsKey("gestionenote") Then Label = Language("gestionenote") Else Label = "gestionenote"
                    ToolBar.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonNote", Label, KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)

                    url = "app=" & Request("app")
                    url &= "&page=7"
                    url &= "&azione=livellosegnalazioni"
                    url &= "&chiavecombinazione=" & ChiaveCombinazione
                    url &= "&provenienza=ordineproduzione"
                    Me.GeneraUrl(url, True, True, True, True)
                    If Language.ContainsKey("livellosegnalazioni") Then Label = Language("livellosegnalazioni") Else Label = "livellosegnalazioni"
                    ToolBar.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonModify", Label, KeyboardManager.KeyboardButtonsFunction.F6Key, Nothing)

                    If Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InAttesaDiNote OrElse
                                    Ordine.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.InAttesaDiValidazione Then
                        ' Unlike the other buttons, delete keeps the current page and azione,
                        ' passes the action in azione2, and posts into this control's
                        ' _ContainerTableDati container instead of container2.
                        url = "app=" & Request("app")
                        url &= "&page=" & Request("page")
                        url &= "&azione=" & Request("azione")
                        url &= "&azione2=eliminacombinazione"
                        url &= "&chiavecombinazione=" & ChiaveCombinazione
                        Me.GeneraUrl(url, True, True, True, True)
                        If Language.ContainsKey("eliminacombinazione") Then Label = Language("eliminacombinazione") Else Label = "eliminacombinazione"
                        ToolBar.AddButton(ScriptAjaxExecute(url, Me.ClientID & "_ContainerTableDati"), "ButtonDelete", Label, KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)
                    End If

                    url = "app=" & Request("app")
                    url &= "&page=2"
                    url &= "&azione=sostituisciparametridefault"
                    url &= "&chiavecombinazione=" & ChiaveCombinazione
                    Me.GeneraUrl(url, True, True, True, True)
                    If Language.ContainsKey("sostituisciparametridefault") Then Label = Language("sostituisciparametridefault") Else Label = "sostituisciparametridefault"
                    ToolBar.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonModify", Label, KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                End If
            Else    ' Modalità Visualizza
                ' Pulsante 1: Gestione note
                url = "app=" & Request("app")
                ' In view mode the notes button adds azione2=visualizzanote, which sets it apart
                ' from the Modifica-mode notes button. It is added even when ChiaveCombinazione is
                ' zero or below.
                url &= "&page=2"
                url &= "&azione=gestionenotecombinazione"
                url &= "&azione2=visualizzanote"
                url &= "&chiavecombinazione=" & ChiaveCombinazione
                Me.GeneraUrl(url, True, True, True, True)
                If Language.ContainsKey("gestionenote") Then Label = Language("gestionenote") Else Label = "gestionenote"
                ToolBar.AddButton(ScriptAjaxExecute(url, Request("container2")), "ButtonNote", Label, KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
            End If

            Me.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ' The query goes as it is into the quoted literal, where its GeneraUrl fragments run; the container is encoded.
    Private Function ScriptAjaxExecute(ByVal Url As String, ByVal Container As String) As String
        Return "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Container) & "','POST');"
    End Function
End Class
