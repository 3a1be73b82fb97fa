' Builds two popup windows for a production order page: one to edit an order's product
' description, and one to list the reservations recorded against an hour registration. The
' description window shows a header and a text box. The text box is prefilled from the request or
' from the stored order. Its confirm button posts back by AJAX with confirmato=true and the typed
' text. ControllaDatiModificaDescProdotto returns an error key for bad request data, and
' ModificaDescrizioneProdotto writes the change in a transaction and then calls VaiSchedaOrdine
' with an ok or er key. The reservations window holds a header and a scrollable grid sorted by
' pick-up date, and all methods read their inputs from Request and Login.
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ' # Finestra modifica descrizione prodotto
    Private Sub GeneraWindowModificaDescrizioneProdotto_Tabella(ByRef Window As WebWindow.WebWindow)
        ' The connection is only used to load the order; the Finally block closes it even when an
        ' exception leaves it open.
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The header is added before the order lookup, so if the lookup fails the window still
            ' holds the header and nothing else.
            GeneraWindowModificaDescrizioneProdotto_Intestazione(Window)

            Dim Ordine As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, Request("chiaveordine"))
            ' A key of zero or less counts as not found; the exception is caught below and only
            ' logged, so the form is not added.
            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request("chiaveordine"))

            ' Inserisco la tabella
            Dim TableSelezione As New Table
            TableSelezione.CssClass = "PadTable"
            TableSelezione.Width = Unit.Percentage(100)

            Dim RowSelezione As New TableRow
            Dim CellSelezione As New TableCell
            CellSelezione.CssClass = "PadCell"
            Dim Table1 As New Table
            Table1.CssClass = "WhiteTable"
            Table1.Width = Unit.Percentage(100)
            Table1.CellPadding = 2
            Table1.CellSpacing = 0

            Dim Row1 As New TableRow
            Dim Cell1 As New TableCell
            Cell1.CssClass = "BlueCell"
            Cell1.Width = Unit.Percentage(20)
            Cell1.Text = Language.Translate("descrizione")
            Row1.Cells.Add(Cell1)

            Cell1 = New TableCell
            Cell1.Width = Unit.Percentage(80)
            Dim TextBox1 As New TextBox
            TextBox1.ID = "TextDescrizione"
            TextBox1.CssClass = "InputWhite"
            TextBox1.Width = Unit.Percentage(90)
            ' The 255-character cap applies only in the browser; the server-side checks only test
            ' for a blank description.
            TextBox1.MaxLength = 255
            ' Any descrizione parameter, even an empty one, takes precedence over the stored
            ' value; DescProd fills the box only when the parameter is absent and the stored text
            ' is not blank.
            If Not Request("descrizione") Is Nothing Then
                TextBox1.Text = If(Request("descrizione") Is Nothing, "", Request("descrizione"))
            Else
                If (If(Ordine.DescProd, "")).Trim <> "" Then TextBox1.Text = If(Ordine.DescProd, "")
            End If
            Cell1.Controls.Add(TextBox1)
            Row1.Cells.Add(Cell1)
            Table1.Rows.Add(Row1)

            Row1 = New TableRow
            Cell1 = New TableCell
            Cell1.Text = "&nbsp;"
            Row1.Cells.Add(Cell1)
            Table1.Rows.Add(Row1)

            Row1 = New TableRow
            Cell1 = New TableCell
            Cell1.ColumnSpan = 2
            Cell1.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Each request value is escaped for a JavaScript string because the finished URL is
            ' placed inside a single-quoted argument of the onclick script.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            ' This piece closes the JavaScript literal, appends the URI-encoded current value of
            ' the text box (element id ClientID & "_TextDescrizione") at click time, then reopens
            ' the literal.
            Url &= "&descrizione='+encodeURIComponent($('" & ClientID & "_TextDescrizione').value)+'"
            GeneraUrl(Url, True)
            ' When the translation table lacks the key, the plain literal is shown instead.
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            ' On click, the window's action keys and toolbar function keys are deactivated, and
            ' then AjaxExecute receives the URL plus confirmato=true, the container2 parameter,
            ' POST and the window id.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowmoddescprod');DeActivateFunctionKeyList('toolwindowmoddescprod');AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmoddescprod');")
            Cell1.Controls.Add(ButtonConferma)
            Row1.Cells.Add(Cell1)
            Table1.Rows.Add(Row1)

            CellSelezione.Controls.Add(Table1)
            RowSelezione.Cells.Add(CellSelezione)
            TableSelezione.Rows.Add(RowSelezione)

            Window.Controls.Add(TableSelezione)

            ' Closed here on success; the Finally block covers exception paths.
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Adds a header row with a 60-pixel icon cell and the translated title; any error is only
    ''' logged, and the caller goes on building.
    ''' </summary>
    Private Sub GeneraWindowModificaDescrizioneProdotto_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            ' Intestazione
            Dim TableIntestazione As New Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 0

            Dim RowIntestazione As New TableRow
            Dim CellIntestazione As New TableCell
            CellIntestazione.Width = Unit.Pixel(60)
            Dim DivIcona As New HtmlGenericControl("DIV")
            DivIcona.Attributes.Add("Class", "IconDivMedium Ingranaggio")
            CellIntestazione.Controls.Add(DivIcona)
            RowIntestazione.Cells.Add(CellIntestazione)
            CellIntestazione = New TableCell
            CellIntestazione.CssClass = "BlueCell"
            CellIntestazione.Text = Language.Translate("intestazionemodificadescrizioneprodotto")
            RowIntestazione.Cells.Add(CellIntestazione)
            TableIntestazione.Rows.Add(RowIntestazione)

            Window.Controls.Add(TableIntestazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the key of the first failed check, or an empty string when the input is valid. For
    ''' example, chiaveordine "abc", "0" or "-5" gives "at_chiaveordine", while a valid key with
    ''' descrizione "   " gives "at_descrizioneprodotto". The early returns leave closing the
    ''' connection to the Finally block.
    ''' </summary>
    Private Function ControllaDatiModificaDescProdotto() As String
        Dim DBData As New Odbc.OdbcConnection

        Try
            Dim Anagrafiche As New FunzioniAnagrafiche(Login)
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Chiave As Integer = 0
            ' AndAlso makes the range test run only after a successful parse; "-5" parses but
            ' fails Chiave > 0.
            If Not (Integer.TryParse(If(Request("chiaveordine"), ""), Chiave) AndAlso Chiave > 0) Then Return "at_chiaveordine"
            If (If(Request("descrizione"), "")).Trim = "" Then Return "at_descrizioneprodotto"

            DBData.Close()
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An unexpected error is reported as its own key, distinct from the validation keys,
            ' and is logged first.
            Return "er_ControllaDatiModificaDescProdotto"
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates the description inside one transaction. Any failure ends in the Catch block: a bad
    ''' key, a blank text, or a False result from ModificaDescrizioneProdottoODP. There the work is
    ''' rolled back and VaiSchedaOrdine gets the er key; on success it gets the ok key.
    ''' </summary>
    Private Sub ModificaDescrizioneProdotto()
        Dim DBData As New Odbc.OdbcConnection
        Dim Transaction As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Transaction = DBData.BeginTransaction

            Dim Chiave As Integer = 0
            ' The same checks as ControllaDatiModificaDescProdotto are repeated, but they throw,
            ' so invalid input ends in rollback and the error navigation.
            If Not (Integer.TryParse(If(Request("chiaveordine"), ""), Chiave) AndAlso Chiave > 0) Then Throw New Exception("er_chiaveordine")
            If (If(Request("descrizione"), "")).Trim = "" Then Throw New Exception("er_descrizioneprodotto")

            ' The raw request text is passed on, not trimmed; only the blank test above uses Trim.
            If Not FunzioniOrdiniProduzione.ModificaDescrizioneProdottoODP(DBData, Transaction, Chiave, Request("descrizione")) Then Throw New Exception("er_ModificaDescrizioneProdottoODP_" & Chiave)

            ' The commit comes before the navigation call, so the change is already saved when the
            ' order page is requested.
            Transaction.Commit()
            DBData.Close()

            VaiSchedaOrdine("ok_modificadescrizioneprodotto")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Transaction is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            VaiSchedaOrdine("er_modificadescrizioneprodotto")
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the window with id "windowprenotazioni" and width 1100, and fills it. It then adds
    ''' keyboard managers whose ids match the window and its toolbar, followed by two empty divs
    ''' with ids Container4 and Container5.
    ''' </summary>
    Private Sub GeneraWindowPrenotazioniRilevazione()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowprenotazioni", True, Request("container2"))
            Window.Title = Language.Translate("prenotazionirilevazione")
            Window.Width = 1100

            GeneraWindowPrenotazioniRilevazione_Tabella(Window)

            Controls.Add(Window)

            ' The typed Nothing selects the constructor overload taking a
            ' KeyboardButtonsListAction; a bare Nothing could not choose between this and the
            ' function-list overload used below.
            Dim KeyboardManagerAction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowprenotazioni")
            Me.Controls.Add(KeyboardManagerAction)
            Dim KeyboardManagerTool As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowprenotazioni")
            Me.Controls.Add(KeyboardManagerTool)

            Dim Div As New HtmlGenericControl("DIV")
            Div.ID = "Container4"
            Me.Controls.Add(Div)

            Div = New HtmlGenericControl("DIV")
            Div.ID = "Container5"
            Me.Controls.Add(Div)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the registration named by the kril parameter and its reservations, and sorts them. It
    ''' writes the header, then builds a scroll table whose header grid and body grid share the
    ''' column widths 40, 24, 10, 10, 8 and 8 percent, which total 100.
    ''' </summary>
    Private Sub GeneraWindowPrenotazioniRilevazione_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New OdbcConnection
        Dim Transaction As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Funzioni As New FunzioniOrdiniProduzione(Login)

            Dim Rilevazione As FunzioniOrdiniProduzione.RilevazioneOre = Funzioni.RecuperaRilevazioneOre(DBData, Request("kril"))
            ' The type filter is passed as -1 cast to the enum, and the last argument as 0.
            Dim ListaPrenotazioni As List(Of FunzioniOrdiniProduzione.PrenotazioneRilevazione) = Funzioni.RecuperaPrenotazioniRilevazione(DBData, Rilevazione.Chiave, CType(-1, FunzioniOrdiniProduzione.TipoPrenotazione), 0)
            ' The list is sorted by DataPrelievo ascending, so the earliest pick-up appears first.
            ListaPrenotazioni = (From P As FunzioniOrdiniProduzione.PrenotazioneRilevazione In ListaPrenotazioni Order By P.DataPrelievo).ToList

            GeneraWindowPrenotazioniRilevazione_Tabella_Intestazione(DBData, Window, Rilevazione, ListaPrenotazioni)

            Dim Altezza As Integer = 280
            ' The scroll table is added to the window before its Header and Body are set; if an
            ' error occurs later, the window keeps whatever parts were already assigned.
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, ClientID, "ScrollPrelievo", Altezza, True, 1000, True, True)
            Window.Controls.Add(ScrollTable)

            Dim Table As New Table
            Table.CssClass = "CoolGridSmall"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            Dim Row As TableRow = New TableRow
            Row.CssClass = "HeaderRow"
            Dim Cell As TableCell = New TableHeaderCell
            Cell.Width = Unit.Percentage(40)
            Cell.Text = Language.Translate("prodotto")
            Row.Cells.Add(Cell)
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(24)
            Cell.Text = Language.Translate("codicelotto")
            Row.Cells.Add(Cell)
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = Language.Translate("dataprelievo")
            Row.Cells.Add(Cell)
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(10)
            Cell.Text = Language.Translate("quantita")
            Row.Cells.Add(Cell)
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(8)
            Cell.Text = Language.Translate("tipo")
            Row.Cells.Add(Cell)
            Cell = New TableHeaderCell
            Cell.Width = Unit.Percentage(8)
            Cell.Text = Language.Translate("utilizzata")
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            ' Tabella prenotazioni
            ScrollTable.Header = Table

            Table = New Table
            Table.CssClass = "CoolGridSmall"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            ' Builds one row per reservation, and scrap reservations get the OrangeRow style.
            For Each P As FunzioniOrdiniProduzione.PrenotazioneRilevazione In ListaPrenotazioni
                Row = New TableRow
                If P.TipoPrenotazione = FunzioniOrdiniProduzione.TipoPrenotazione.Scarto Then
                    Row.CssClass = "OrangeRow"
                Else
                End If

                ' Prodotto
                Cell = New TableCell
                Cell.Width = Unit.Percentage(40)
                ' The product description is looked up from an_prod once per row, and each lookup
                ' is a separate database read.
                Cell.Text = P.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", P.CodiceProdotto, "CODICE", "DESCRIZIONE", True)
                Row.Cells.Add(Cell)

                ' Codice specifica
                Cell = New TableCell
                Cell.Width = Unit.Percentage(24)
                ' The lot cell stays empty when there is no lot key. If a key is set but the lot
                ' is not found, the exception stops the whole loop, so Body is never assigned and
                ' only the header grid shows.
                If P.ChiaveTestataLotto > 0 Then
                    Dim TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, P.ChiaveTestataLotto)
                    If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_" & P.ChiaveTestataLotto)
                    Cell.Text = TestataLotto.LottoInterno & " - " & TestataLotto.Descrizione
                End If
                Row.Cells.Add(Cell)

                ' Data prelievo
                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.HorizontalAlign = HorizontalAlign.Center
                ' The pick-up time is shown as day/month/year with a 24-hour clock.
                Cell.Text = P.DataPrelievo.ToString("dd/MM/yyyy HH:mm")
                Row.Cells.Add(Cell)

                ' Quantità
                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.HorizontalAlign = HorizontalAlign.Right
                ' The "N" format follows the current culture; for example, 1234.5 becomes
                ' "1,234.50" under en-US.
                Cell.Text = P.Quantita.ToString("N")
                Row.Cells.Add(Cell)

                ' Tipo
                Cell = New TableCell
                Cell.Width = Unit.Percentage(8)
                Cell.HorizontalAlign = HorizontalAlign.Center
                ' Any type other than Versamento or Scarto is shown as "?".
                Select Case P.TipoPrenotazione
                    Case FunzioniOrdiniProduzione.TipoPrenotazione.Versamento
                        Cell.Text = Language.Translate("versamento")
                    Case FunzioniOrdiniProduzione.TipoPrenotazione.Scarto
                        Cell.Text = Language.Translate("scarto")
                    Case Else
                        Cell.Text = "?"
                End Select
                Row.Cells.Add(Cell)

                ' Utilizzata
                Cell = New TableCell
                Cell.Width = Unit.Percentage(8)
                Cell.HorizontalAlign = HorizontalAlign.Center
                Dim ButtonUtilizzata As New HtmlInputButton
                ' The button has no click handler and serves only as an indicator: a tick when
                ' ChiaveVersamento is positive, a close icon otherwise, each with a translated
                ' tooltip.
                If P.ChiaveVersamento > 0 Then
                    ButtonUtilizzata.Attributes.Add("class", "ButtonTick")
                    ButtonUtilizzata.Attributes.Add("title", Language.Translate("utilizzata"))
                Else
                    ButtonUtilizzata.Attributes.Add("class", "ButtonClose")
                    ButtonUtilizzata.Attributes.Add("title", Language.Translate("nonutilizzata"))
                End If
                Cell.Controls.Add(ButtonUtilizzata)
                Row.Cells.Add(Cell)

                Table.Rows.Add(Row)
            Next

            ScrollTable.Body = Table

            DBData.Close()
        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the window header: an icon styled from Login.Icona, and a nested text table with the
    ''' translated title and the registration's product code and description. Errors are only
    ''' logged.
    ''' </summary>
    Private Sub GeneraWindowPrenotazioniRilevazione_Tabella_Intestazione(ByRef DBdata As OdbcConnection, ByRef Window As WebWindow.WebWindow, ByVal Rilevazione As FunzioniOrdiniProduzione.RilevazioneOre, ByVal Prenotazioni As List(Of FunzioniOrdiniProduzione.PrenotazioneRilevazione))
        Try
            ' Tabella prenotazioni
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            ' Intestazione
            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(60)
            Dim DivIcona As New HtmlGenericControl("DIV")
            DivIcona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(DivIcona)
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Dim TableTesto As New Table
            TableTesto.CssClass = "WhiteTable"
            TableTesto.CellPadding = 0
            TableTesto.CellSpacing = 0
            Dim RowTesto As New TableRow
            Dim CellTesto As New TableCell
            CellTesto.CssClass = "BlueCell"
            CellTesto.Text = Language.Translate("txtprenotazionirilevazione")
            RowTesto.Cells.Add(CellTesto)
            CellTesto = New TableCell
            TableTesto.Rows.Add(RowTesto)
            RowTesto.Cells.Add(CellTesto)
            TableTesto.Rows.Add(RowTesto)
            RowTesto = New TableRow
            CellTesto = New TableCell
            CellTesto.CssClass = "BlueCell"
            ' Uses the same an_prod code-to-description lookup as the grid rows, but here for the
            ' registration's own product.
            CellTesto.Text = Language.Translate("prodotto") & " : " & Rilevazione.CodiceProdotto & " - " & Utility.GetCodeValue(DBdata, "an_prod", Rilevazione.CodiceProdotto, "CODICE", "DESCRIZIONE", True)
            TableTesto.Rows.Add(RowTesto)
            RowTesto.Cells.Add(CellTesto)
            CellTesto = New TableCell
            CellTesto.CssClass = "BlueCell"
            TableTesto.Rows.Add(RowTesto)
            RowTesto.Cells.Add(CellTesto)
            TableTesto.Rows.Add(RowTesto)
            RowTesto = New TableRow
            CellTesto = New TableCell
            CellTesto.CssClass = "BlueCell"
            TableTesto.Rows.Add(RowTesto)
            RowTesto.Cells.Add(CellTesto)
            CellTesto = New TableCell
            CellTesto.CssClass = "BlueCell"
            RowTesto.Cells.Add(CellTesto)
            TableTesto.Rows.Add(RowTesto)
            RowTesto = New TableRow
            CellTesto = New TableCell
            CellTesto.ColumnSpan = 2
            ' A full-width spacer row closes the header text table.
            CellTesto.Text = "&nbsp;"
            RowTesto.Cells.Add(CellTesto)
            TableTesto.Rows.Add(RowTesto)
            Cell.Controls.Add(TableTesto)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
