' Builds the invoicing windows that list documents whose rows still lack prices, and the
' mass-invoicing data window, as nested Table controls added to this user control. The entry
' routine opens an ODBC connection, creates the window and its title strip, then fills a
' scrollable container with a column heading and a body. The body rows come from the DDT and
' sales-order ids returned by the zero-price row lookup. Query-string values from Request drive
' both the lookup filters and the URLs that buttons and window closing post through AjaxExecute
' into the container named by container2. Keyboard managers named after each window are registered
' next to it, so Enter and toolbar keys reach that window.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports ControlliGrafici.KeyboardManager

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Strutture dati"

#End Region

#Region "FATTURAZIONE"
#Region "ELENCO FATTURABILI"
    ''' <summary>
    ''' Returns the button bar for the list window: a back button in the first third, an empty
    ''' centred third and a confirm button on the right. Url is the base query string both buttons
    ''' post to, and DisabilitaConferma renders confirm grey and disabled. On any exception the
    ''' error is logged and Nothing is returned, so a caller must cope with a missing footer.
    ''' </summary>
    Private Function GeneraWindowFatturazione_Elenco_Footer(ByRef Url As String, ByRef DisabilitaConferma As Boolean) As Table
        Try
            'tabella contenitore
            Dim FooterTable As New Table
            FooterTable.CssClass = "PadTable"
            FooterTable.Width = Unit.Percentage(100)

            Dim FooterRow As New TableRow
            Dim FooterCell As New TableCell
            FooterCell.CssClass = "PadCell"

            'tabella bianca
            Dim WhiteMultiTable As New Table
            WhiteMultiTable.CssClass = "WhiteTable"
            WhiteMultiTable.Width = Unit.Percentage(100)
            WhiteMultiTable.CellPadding = 1
            WhiteMultiTable.CellSpacing = 5

            'Riga della tabella bianca
            Dim WhiteTableRow As New TableRow

            'cella bottone torna indietro
            Dim CellTornaIndietro As New TableCell
            CellTornaIndietro.Width = Unit.Percentage(33)
            Dim TornaIndietro As New System.Web.UI.HtmlControls.HtmlInputButton
            TornaIndietro.ID = "ButtonIndietro"
            ' Captions come from the Language dictionary when the key exists; otherwise the bare
            ' key is shown. Every caption in this file uses the same fallback, so a missing
            ' translation shows the key rather than failing.
            If Language.ContainsKey("indietro") Then
                TornaIndietro.Value = Language("indietro")
            Else
                TornaIndietro.Value = "indietro"
            End If
            TornaIndietro.Attributes.Add("class", "ButtonRed")
            ' Before posting, this window's action and function key lists are switched off, so
            ' keystrokes stop reaching a window that is about to be replaced. Url and container2
            ' go through JavaScriptStringEncode because they sit inside single-quoted JavaScript
            ' literals, where a bare quote would end the literal early.
            TornaIndietro.Attributes.Add("onclick", "DeActivateActionKeyList('windowfatturazione_elenco');DeActivateFunctionKeyList('toolwindowfatturazione_elenco');AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowfatturazione_elenco')")
            CellTornaIndietro.Controls.Add(TornaIndietro)
            WhiteTableRow.Cells.Add(CellTornaIndietro)


            'cella contatore selezioni
            CellTornaIndietro = New TableCell
            CellTornaIndietro.Width = Unit.Percentage(33)
            CellTornaIndietro.HorizontalAlign = HorizontalAlign.Center
            WhiteTableRow.Cells.Add(CellTornaIndietro)


            '
            ' creazione cella bottone conferma
            '
            CellTornaIndietro = New TableCell
            CellTornaIndietro.Width = Unit.Percentage(33)
            CellTornaIndietro.HorizontalAlign = HorizontalAlign.Right
            'aggiungo alla url proveniente dal bottone conferma l'id della tabella degli elementi spuntati
            Dim UrlBtnConferma As String = "&combinazioni='+ encodeURIComponent(CheckedDataToString('" & ClientID & "_TableElementi','elementi')) + '"
            UrlBtnConferma = UrlBtnConferma & "&confermato=windowdati"
            UrlBtnConferma = UrlBtnConferma & "&tipoconferma=multipla"
            Dim btnConferma As New System.Web.UI.HtmlControls.HtmlInputButton
            btnConferma.ID = "ButtonConferma"
            If Language.ContainsKey("conferma") Then
                btnConferma.Value = Language("conferma")
            Else
                btnConferma.Value = "conferma"
            End If
            ' A disabled confirm button gets the grey class instead of the blue one. The onclick
            ' below is attached in both cases.
            If DisabilitaConferma Then
                btnConferma.Attributes.Add("class", "ButtonGray")
                btnConferma.Disabled = True

            Else
                btnConferma.Attributes.Add("class", "ButtonBlue")
            End If
            ' The confirm post is the back URL plus the checked combinations,
            ' confermato=windowdati and tipoconferma=multipla. This lets the receiving action tell
            ' a multiple confirmation apart from plain back navigation, which sends the same base
            ' URL.
            btnConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowfatturazione_elenco');DeActivateFunctionKeyList('toolwindowfatturazione_elenco');AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url) & UrlBtnConferma & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowfatturazione_elenco')")
            CellTornaIndietro.Controls.Add(btnConferma)
            WhiteTableRow.Cells.Add(CellTornaIndietro)

            'creazione tabella in headercell
            WhiteMultiTable.Rows.Add(WhiteTableRow)
            FooterCell.Controls.Add(WhiteMultiTable)
            FooterRow.Cells.Add(FooterCell)
            FooterTable.Rows.Add(FooterRow)
            Return FooterTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
#End Region


#Region "ELENCO FATTURABILI O DDT SENZA PREZZO"


    ''' <summary>
    ''' Renders the window that lists documents with unpriced rows. The connection opened here is
    ''' lent to the body builder, so it must stay open until the body exists. Exceptions are logged
    ''' and swallowed. Because the window is added last, a failure part-way leaves it off the page,
    ''' while controls already added stay.
    ''' </summary>
    Private Sub GeneraWindowFatturazione_ElencoNoPrezzi()
        'variabili per scrittura sul db
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Window As New WebWindow.WebWindow(Login, "windowfatturazione_elenconoprezzi", True, Request("container2"))
            Window.Width = 500
            Window.Height = 350

            'scrive url per eventuale uso del tasto f5 refresh 
            Dim Url As String = ""
            ' The base query string replays the filters this request received, with azione taken
            ' from azioneprovenienza. Posting it therefore returns to the list action that opened
            ' this window, with the same selection. causale, agente and cliefatt are trimmed and
            ' become empty when absent; the other values are copied as they arrive.
            Url = "app=" & Request("app")
            Url = Url & "&page=" & Request("page")
            Url = Url & "&azione=" & Request("azioneprovenienza")
            Url = Url & "&tipoelemento=" & Request("tipoelemento")
            Url = Url & "&elemento=" & Request("elemento")

            Url = Url & "&datada=" & Request("datada")
            Url = Url & "&dataa=" & Request("dataa")
            Url = Url & "&dataspedda=" & Request("dataspedda")
            Url = Url & "&dataspeda=" & Request("dataspeda")
            Url = Url & "&ifstampafatture=" & Request("ifstampafatture")
            Url = Url & "&itaest=" & Request("itaest")
            Url = Url & "&nazione=" & Request("nazione")

            Url = Url & "&causale=" & If(Request("causale"), "").Trim
            Url = Url & "&agente=" & If(Request("agente"), "").Trim
            Url = Url & "&cliefatt=" & If(Request("cliefatt"), "").Trim
            Url = Url & "&confermato=windowelenco"
            GeneraUrl(Url, False, False, False)

            ' Closing deactivates the key lists and posts the replayed filter URL, so it reloads
            ' the originating list instead of only hiding the window. Unlike the footer buttons,
            ' no window name is passed as a fourth AjaxExecute argument.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowfatturazione_elenconoprezzi');DeActivateFunctionKeyList('toolwindowfatturazione_elenconoprezzi');AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            ' The title is the translation of the current azione, or the raw azione value when no
            ' translation exists.
            If Language.ContainsKey(Request("azione")) Then
                Window.Title = Language(Request("azione"))
            Else
                Window.Title = Request("azione")
            End If

            'genero intestazione STARTING PAGE
            GeneraWindowFatturazione_ElencoNoPrezzi_Intestazione(Window)

            'tabelle scrollabili
            Dim ContenitorePagina As New ScrollTable(Login, ClientID, "containerfattcentnoprezzi", 275, True, 419, True, True)
            ' The container is attached to the window before its Header and Body are set. Heading
            ' widths (30/35/30/5 percent) must stay equal to the body cell widths built below, or
            ' the columns no longer line up.
            Window.Controls.Add(ContenitorePagina)

            'header elenco
            ContenitorePagina.Header = GeneraWindowFatturazione_ElencoNoPrezzi_Header()

            'dati elenco
            ContenitorePagina.Body = GeneraWindowFatturazione_ElencoNoPrezzi_Dati(DBData)

            '
            ' creazione gestore pressione tasti
            '
            Dim KeyboardList As New KeyboardButtonsListAction
            With KeyboardList
                ' Enter is bound to the element whose client id is this control's ClientID plus
                ' _ButtonConferma. That matches the ID the footer builder gives its confirm
                ' button.
                .EnterKey = ClientID & "_ButtonConferma"
            End With
            ' The action-key manager is named after the window and the function-key manager uses
            ' the tool prefix. Both names must match the strings passed to DeActivateActionKeyList
            ' and DeActivateFunctionKeyList in the close and button scripts.
            Dim Keyboard As New KeyboardManager(Login, KeyboardList, "windowfatturazione_elenconoprezzi")
            Me.Controls.Add(Keyboard)

            Dim ToolBarKeyboardList As New KeyboardButtonsListFunction
            Dim ToolBarKeyboard As New KeyboardManager(Login, ToolBarKeyboardList, "toolwindowfatturazione_elenconoprezzi")
            Me.Controls.Add(ToolBarKeyboard)

            Dim KeyboardContainer As New HtmlControls.HtmlGenericControl("DIV")
            ' These are empty DIVs with fixed IDs. The mass-invoicing window adds DIVs with the
            ' same two IDs.
            KeyboardContainer.ID = "Container4"
            Me.Controls.Add(KeyboardContainer)

            'Pannello di errori e avvisi
            KeyboardContainer = New HtmlControls.HtmlGenericControl("DIV")
            KeyboardContainer.ID = "Container5"
            Me.Controls.Add(KeyboardContainer)

            Me.Controls.Add(Window)
            ' The connection is closed here on success. Finally checks the state again, so an
            ' exception before this point still releases the connection, while an already closed
            ' connection (state 0) is not closed twice.
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Adds the window's header strip, made of a 60-pixel icon cell and a blue title cell. On error
    ''' it logs, and the window is left without the strip.
    ''' </summary>
    Private Sub GeneraWindowFatturazione_ElencoNoPrezzi_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim BlueTable As New Table
            BlueTable.CssClass = "WhiteTable"
            BlueTable.Width = Unit.Percentage(100)
            BlueTable.CellPadding = 3
            BlueTable.CellSpacing = 0

            Dim BlueTableRow = New TableRow
            Dim BlueTableCell = New TableCell
            BlueTableCell.Width = Unit.Pixel(60)
            Dim BlueImageDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            BlueImageDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            BlueTableCell.Controls.Add(BlueImageDiv)
            BlueTableRow.Cells.Add(BlueTableCell)

            BlueTableCell = New TableCell
            BlueTableCell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionefatturazione_elenconoprezzi") Then
                BlueTableCell.Text = Language("intestazionefatturazione_elenconoprezzi")
            Else
                BlueTableCell.Text = "intestazionefatturazione_elenconoprezzi"
            End If
            BlueTableRow.Cells.Add(BlueTableCell)
            BlueTable.Rows.Add(BlueTableRow)
            Window.Controls.Add(BlueTable)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the four-column heading: document type 30%, number 35%, date 30%, and a 5% blank
    ''' column above the view buttons. It returns Nothing after logging if construction fails.
    ''' </summary>
    Private Function GeneraWindowFatturazione_ElencoNoPrezzi_Header() As Table
        Try


            Dim Col As TableHeaderCell
            Dim TempTableElementInfo As New Label
            Dim HeaderCell As New TableCell
            'tabella intestazione colonne
            Dim TableHead As New Table
            TableHead.CssClass = "HeaderTable"
            TableHead.Width = Unit.Percentage(100)

            'riga multi header
            Dim HeadRow As New TableRow
            HeadRow.CssClass = "HeaderRow"

            'colonna tipo documento
            Col = New TableHeaderCell
            Col.Width = Unit.Percentage(30)
            Col.VerticalAlign = VerticalAlign.Middle
            If Language.ContainsKey("tipodoc") Then
                Col.Text = Language.Item("tipodoc")
            Else
                Col.Text = "tipodoc"
            End If
            HeadRow.Cells.Add(Col)

            'colonna numero
            Col = New TableHeaderCell
            Col.Width = Unit.Percentage(35)
            Col.VerticalAlign = VerticalAlign.Middle
            Col.CssClass = "textTruncate"
            If Language.ContainsKey("numero") Then
                Col.Text = Language("numero")
            Else
                Col.Text = "numero"
            End If
            ' The number and date headers truncate through textTruncate, so the full caption is
            ' repeated as the tooltip.
            Col.ToolTip = Col.Text
            HeadRow.Cells.Add(Col)

            'colonna data
            Col = New TableHeaderCell
            Col.Width = Unit.Percentage(30)
            Col.VerticalAlign = VerticalAlign.Middle
            Col.CssClass = "textTruncate"
            If Language.ContainsKey("data") Then
                Col.Text = Language("data")
            Else
                Col.Text = "data"
            End If
            Col.ToolTip = Col.Text
            HeadRow.Cells.Add(Col)

            'colonna 4 lentino
            Col = New TableHeaderCell
            Col.Width = Unit.Percentage(5)
            Col.VerticalAlign = VerticalAlign.Middle
            Col.CssClass = "textTruncate"
            Col.Text = "&nbsp;"
            HeadRow.Cells.Add(Col)

            'righe tabella dati
            TableHead.Rows.Add(HeadRow)

            Return TableHead
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds one row per DDT and then one row per sales order from the ids the zero-price lookup
    ''' leaves in the two lists. Any failure discards every row built so far and returns a
    ''' single-cell error table instead. Failures include a header that cannot be loaded, a date
    ''' that cannot be parsed, and a non-numeric date filter.
    ''' </summary>
    Private Function GeneraWindowFatturazione_ElencoNoPrezzi_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection) As Table
        Try

            Dim Row As TableRow = Nothing
            Dim Cell As TableCell = Nothing
            Dim ImageButton As HtmlControls.HtmlInputButton = Nothing
            Dim TextBox As System.Web.UI.WebControls.TextBox = Nothing
            Dim TestoCella As System.Web.UI.WebControls.Label = Nothing
            Dim Url As String


            Dim TableElencoNoPrezzi As New Table
            ' This ID is what the footer's CheckedDataToString call looks up through ClientID. The
            ' error table below reuses it.
            TableElencoNoPrezzi.ID = "TableElementi"
            TableElencoNoPrezzi.CssClass = "CoolGridSmall"
            TableElencoNoPrezzi.Width = Unit.Percentage(100)
            TableElencoNoPrezzi.CellSpacing = 0
            TableElencoNoPrezzi.CellPadding = 2

            'gestione date selezionatori
            Dim ContrattoElettronico As String = ""
            ' Each date bound defaults to 0 when its parameter is absent or blank. A non-blank
            ' value is converted to Integer implicitly, so text that is not a number throws and
            ' the error table is returned.
            Dim DataDa As Integer = 00000000
            Dim DataA As Integer = 00000000
            Dim DataSpedDa As Integer = 00000000
            Dim DataSpedA As Integer = 00000000

            If If(Request("datada"), "").Trim <> "" Then
                DataDa = Request("datada")
            End If
            If If(Request("dataa"), "").Trim <> "" Then
                DataA = Request("dataa")
            End If
            If If(Request("dataspedda"), "").Trim <> "" Then
                DataSpedDa = Request("dataspedda")
            End If
            If If(Request("dataspeda"), "").Trim <> "" Then
                DataSpedA = Request("dataspeda")
            End If


            Dim ElencoIdDDT As New ArrayList
            Dim ElencoIdOrdini As New ArrayList

            ' The lookup mode is centralizzata only when the originating action is
            ' fatturazionecentralizzata; every other origin, including a missing one, uses
            ' dimassa. Both calls pass the trimmed combinazione value and the four date bounds,
            ' and the two lists are then read as the DDT and order ids to show.
            If If(Request("azioneprovenienza"), "").Trim = "fatturazionecentralizzata" Then
                FunzioniFattureVendita.RecuperaRigheAZeroDaFatt(DBData, ElencoIdDDT, ElencoIdOrdini, If(Request("combinazione"), "").Trim, DataDa, DataA, ContrattoElettronico, DataSpedDa, DataSpedA, "", "centralizzata", False, False, False)
            Else
                FunzioniFattureVendita.RecuperaRigheAZeroDaFatt(DBData, ElencoIdDDT, ElencoIdOrdini, If(Request("combinazione"), "").Trim, DataDa, DataA, ContrattoElettronico, DataSpedDa, DataSpedA, "", "dimassa", False, False, False)
            End If

            If ElencoIdDDT.Count > 0 Then
                For Each IdDDTVendita As Integer In ElencoIdDDT
                    Dim DatiDDTVendita As PWKernel.FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, IdDDTVendita)
                    ' A header whose Chiave is not positive counts as not found. The message
                    ' carries the DDT id and is logged by the Catch below, which replaces the
                    ' whole list with the error table.
                    If Not DatiDDTVendita.Chiave > 0 Then
                        Throw New Exception("er_RecuperaTestataDDTVendita_" & IdDDTVendita)
                    End If

                    Row = New TableRow

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(30)
                    Cell.CssClass = "textTruncate"
                    If Language.ContainsKey("ddtvendita") Then
                        Cell.Text = Language("ddtvendita")
                    Else
                        Cell.Text = "ddtvendita"
                    End If
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(35)
                    Cell.CssClass = "textTruncate"
                    Cell.Text = DatiDDTVendita.NumeroDDT
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(30)
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Cell.CssClass = "textTruncate"
                    ' DataDDT holds a yyyyMMdd number. It is turned into a string and re-emitted
                    ' as dd/MM/yyyy, so the digits YYYYMMDD come out as DD/MM/YYYY. A value that
                    ' is not a valid eight-digit date makes ParseExact throw and sends the whole
                    ' table to the error path.
                    Cell.Text = DateTime.ParseExact(CStr(DatiDDTVendita.DataDDT), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(5)
                    Cell.HorizontalAlign = HorizontalAlign.Center

                    ImageButton = New HtmlControls.HtmlInputButton
                    ImageButton.Attributes.Add("class", "ButtonInfo")
                    Url = "app=GestioneDDTVendita"
                    Url = Url & "&page=6"
                    ' The view target opens the DDT app on page 6 for this DDT key with
                    ' provenienza ricercaxtestata. Order rows build the same shape for
                    ' GestioneOrdiniVendita with chiaveordine.
                    Url = Url & "&chiaveddt=" & DatiDDTVendita.Chiave
                    Url = Url & "&provenienza=ricercaxtestata"
                    GeneraUrl(Url, False, False, False)
                    If Language.ContainsKey("visualizzaddt") Then
                        ImageButton.Attributes.Add("title", Language("visualizzaddt"))
                    Else
                        ImageButton.Attributes.Add("title", "visualizzaddt")
                    End If
                    ' The onclick script comes from CreaScriptCambioTab, given default.aspx, the
                    ' target query and modalitascheda=visualizza.
                    ImageButton.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & Url & "&modalitascheda=visualizza", ""))
                    Cell.Controls.Add(ImageButton)
                    Row.Cells.Add(Cell)

                    TableElencoNoPrezzi.Rows.Add(Row)

                Next
            End If

            If ElencoIdOrdini.Count > 0 Then
                For Each IdOrdineVendita As Integer In ElencoIdOrdini

                    ' Order rows mirror DDT rows, except that the type cell has no textTruncate
                    ' class and the view button points at the order.
                    Dim DatiOrdineVendita As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, IdOrdineVendita)
                    If Not DatiOrdineVendita.Chiave > 0 Then
                        Throw New Exception("er_RecuperaTestataOrdineVendit_a" & IdOrdineVendita)
                    End If

                    Row = New TableRow

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(30)
                    If Language.ContainsKey("ordinevendita") Then
                        Cell.Text = Language("ordinevendita")
                    Else
                        Cell.Text = "ordinevendita"
                    End If
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(35)
                    Cell.CssClass = "textTruncate"
                    Cell.Text = DatiOrdineVendita.NumeroOrdine
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(30)
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Cell.CssClass = "textTruncate"
                    ' DataOrdine goes through the same yyyyMMdd to dd/MM/yyyy conversion, with the
                    ' same failure rule.
                    Cell.Text = DateTime.ParseExact(CStr(DatiOrdineVendita.DataOrdine), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(5)
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    ImageButton = New HtmlControls.HtmlInputButton
                    ImageButton.Attributes.Add("class", "ButtonInfo")
                    Url = "app=GestioneOrdiniVendita"
                    Url = Url & "&page=6"
                    Url = Url & "&chiaveordine=" & DatiOrdineVendita.Chiave
                    Url = Url & "&provenienza=ricercaxtestata"
                    GeneraUrl(Url, False, False, False)
                    If Language.ContainsKey("visualizzaordine") Then
                        ImageButton.Attributes.Add("title", Language("visualizzaordine"))
                    Else
                        ImageButton.Attributes.Add("title", "visualizzaordine")
                    End If
                    ImageButton.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & Url & "&modalitascheda=visualizza", ""))
                    Cell.Controls.Add(ImageButton)
                    Row.Cells.Add(Cell)

                    TableElencoNoPrezzi.Rows.Add(Row)

                Next
            End If

            ' When both id lists are empty, the table comes back with no rows and only the heading
            ' shows.
            Return TableElencoNoPrezzi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'tabella con messaggio di errore al posto dell'elenco
            Dim TableErrore As New Table
            ' The error table keeps the same ID and grid class, so client code and styling still
            ' find it. Its single centred cell shows the translated error caption.
            TableErrore.ID = "TableElementi"
            TableErrore.CssClass = "CoolGridSmall"
            TableErrore.Width = Unit.Percentage(100)
            Dim RowErrore As New TableRow
            Dim CellErrore As New TableCell
            CellErrore.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("errore") Then
                CellErrore.Text = Language("errore")
            Else
                CellErrore.Text = "errore"
            End If
            RowErrore.Cells.Add(CellErrore)
            TableErrore.Rows.Add(RowErrore)
            Return TableErrore
        End Try

    End Function

#End Region

#Region "FATTURAZIONE DI MASSA"


#Region "DATI FATTURAZIONE DI MASSA"
    ''' <summary>
    ''' Visualizzazione della finestra dati per la fatturazione di massa 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowDati_FattDiMassa()
        ' Opens the mass-invoicing data window with a fixed 460 by 230 size and content from
        ' GeneraWindowDati_FattDiMassa_Tabella, then registers key handling. Closing only switches
        ' off this window's key lists and posts no request. Exceptions are logged and swallowed.
        Try
            'creazione finestra elenco
            Dim Window As New WebWindow.WebWindow(Login, "windowfattdimassa_dati", True, Request("container2"))
            If Language.ContainsKey("fatturazionedimassa") Then
                Window.Title = Language("fatturazionedimassa")
            Else
                Window.Title = "fatturazionedimassa"
            End If

            Window.Width = 460
            Window.Height = 230
            GeneraWindowDati_FattDiMassa_Tabella(Window)


            'non pulisco nulla alla chiusura!!!


            Window.OnCloseWindow = "DeActivateActionKeyList('windowfattdimassa_dati');" &
                                "DeActivateFunctionKeyList('toolwindowfattdimassa_dati');"

            ' Here the window is added before its keyboard managers and containers, the reverse of
            ' the order used by the no-price window.
            Me.Controls.Add(Window)

            '
            ' creazione gestore pressione tasti
            '
            Dim KeyboardList As New KeyboardButtonsListAction
            With KeyboardList
                ' Enter again targets this control's _ButtonConferma element. The manager names
                ' match windowfattdimassa_dati as used in the close script.
                .EnterKey = ClientID & "_ButtonConferma"
            End With
            Dim Keyboard As New KeyboardManager(Login, KeyboardList, "windowfattdimassa_dati")
            Me.Controls.Add(Keyboard)

            Dim ToolBarKeyboardList As New KeyboardButtonsListFunction
            Dim ToolBarKeyboard As New KeyboardManager(Login, ToolBarKeyboardList, "toolwindowfattdimassa_dati")
            Me.Controls.Add(ToolBarKeyboard)

            Dim KeyboardContainer As New HtmlControls.HtmlGenericControl("DIV")
            KeyboardContainer.ID = "Container4"
            Me.Controls.Add(KeyboardContainer)

            'Pannello di errori e avvisi
            KeyboardContainer = New HtmlControls.HtmlGenericControl("DIV")
            KeyboardContainer.ID = "Container5"
            Me.Controls.Add(KeyboardContainer)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header strip for the mass-invoicing data window. It uses the same icon and title layout as
    ''' the no-price strip, but with 3-pixel cell spacing and a title cell without the BlueCell
    ''' class. On error it logs and the strip is left out.
    ''' </summary>
    Private Sub GeneraWindowDati_FattDiMassa_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim BlueTable As New Table
            BlueTable.CssClass = "WhiteTable"
            BlueTable.Width = Unit.Percentage(100)
            BlueTable.CellPadding = 3
            BlueTable.CellSpacing = 3

            Dim BlueTableRow = New TableRow
            Dim BlueTableCell = New TableCell
            BlueTableCell.Width = Unit.Pixel(60)
            Dim BlueImageDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            BlueImageDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            BlueTableCell.Controls.Add(BlueImageDiv)
            BlueTableRow.Cells.Add(BlueTableCell)

            BlueTableCell = New TableCell

            If Language.ContainsKey("int_datifattdimassa") Then
                BlueTableCell.Text = Language("int_datifattdimassa")
            Else
                BlueTableCell.Text = "int_datifattdimassa"
            End If

            BlueTableRow.Cells.Add(BlueTableCell)
            BlueTable.Rows.Add(BlueTableRow)
            Window.Controls.Add(BlueTable)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region

#End Region

End Class
