' Builds the header part of a proforma invoice card out of server controls: a toolbar of edit
' commands, then a scrollable table that stacks four blocks for header data, VAT exemptions,
' totals per customs tariff and due dates. StampaTabellaTestata calls StampaTabellaTestata_ToolBar
' first, so the toolbar lands in the control collection ahead of the scroll table. It then fills
' each block with a table built by a separate method, handing the same ODBC connection to each.
' Every visible label is looked up in Language and falls back to the key itself when absent. Both
' methods log any exception with the current user instead of rethrowing, so a failure leaves in
' place whatever controls were already added.
Option Explicit On


Imports System.Data.Odbc
Imports System.Web.UI.WebControls

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl

#Region "Funzioni tabella scadenze"

    ''' <summary>
    ''' Funzione che stampa la tabella delle testate perle righe della pagina
    ''' </summary>
    Private Sub StampaTabellaTestata(ByRef DBData As OdbcConnection)
        ' The toolbar must be created before the scroll table so that it is rendered above it,
        ' because both go into the same Controls collection in call order.
        Try


            StampaTabellaTestata_ToolBar()

            ' Creo uno scroll table sugli indici, dato che sono potenzialmente molti
            Dim FatturaScrollTable As New ControlliGrafici.ScrollTable(Me.Login, Me.ClientID, "ScroolTableTestata", 100, False, 0, True, True)
            Me.Controls.Add(FatturaScrollTable)

            ' Creo una tabella principale che conterran
            Dim MainTable As New Table
            MainTable.CssClass = "PadTable"
            MainTable.Width = Unit.Percentage(100)


            ' Creo una riga per  i dati della scheda
            Dim TableRowDatiTestata As New TableRow
            Dim TableCellDatiTestata As New TableCell
            TableCellDatiTestata.CssClass = "PadCell"
            Dim TableDati As New Table
            TableDati.CssClass = "PadWhiteTableOver"
            TableDati.Width = Unit.Percentage(100)
            TableDati.CellPadding = 3
            TableDati.CellSpacing = 0

            ' The first block has no title row: a single row pairs the icon cell with the cell
            ' holding the header data from StampaTabellaTestata_RigheDati.
            Dim TableRowImmagine As New TableRow
            Dim TableCellImmagine As New TableCell
            TableCellImmagine.Width = Unit.Pixel(30)
            TableCellImmagine.CssClass = "CellaBordataInferiore"
            TableCellImmagine.HorizontalAlign = HorizontalAlign.Center
            TableCellImmagine.VerticalAlign = VerticalAlign.Top
            Dim DivIcon As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("class", "FattureVenditaSmall")
            TableCellImmagine.Controls.Add(DivIcon)
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableCellImmagine = New TableCell
            TableCellImmagine.CssClass = "CellaBordataInferiore"
            ' The inner table is built by StampaTabellaTestata_RigheDati with the shared
            ' connection, and the control it returns is nested as is.
            TableCellImmagine.Controls.Add(StampaTabellaTestata_RigheDati(DBData))
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableDati.Rows.Add(TableRowImmagine)
            TableCellDatiTestata.Controls.Add(TableDati)
            TableRowDatiTestata.Cells.Add(TableCellDatiTestata)
            MainTable.Rows.Add(TableRowDatiTestata)


            ' Creo una riga per  i dati della scheda
            TableRowDatiTestata = New TableRow
            TableCellDatiTestata = New TableCell
            TableCellDatiTestata.CssClass = "PadCell"
            TableDati = New Table
            TableDati.CssClass = "PadWhiteTableOver"
            TableDati.Width = Unit.Percentage(100)
            TableDati.CellPadding = 3
            TableDati.CellSpacing = 0

            ' From the second block onward each block has two rows: a title row (icon plus blue
            ' label) and a content row. The icon cell here has no bottom border class, unlike the
            ' first block's.
            TableRowImmagine = New TableRow
            TableCellImmagine = New TableCell
            TableCellImmagine.Width = Unit.Pixel(30)
            TableCellImmagine.HorizontalAlign = HorizontalAlign.Center
            TableCellImmagine.VerticalAlign = VerticalAlign.Top
            DivIcon = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("class", "FattureVenditaSmall")
            TableCellImmagine.Controls.Add(DivIcon)
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableCellImmagine = New TableCell
            TableCellImmagine.CssClass = "BlueCell"
            ' A missing translation shows the raw key, so the title is never blank; for example,
            ' with no "esenzioneiva" entry the cell reads "esenzioneiva".
            If Language.ContainsKey("esenzioneiva") Then
                TableCellImmagine.Text = Language("esenzioneiva")
            Else
                TableCellImmagine.Text = "esenzioneiva"
            End If
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableDati.Rows.Add(TableRowImmagine)
            ' The content row starts with an empty cell so that the exemptions table sits under
            ' the title, to the right of the icon column.
            TableRowImmagine = New TableRow
            TableCellImmagine = New TableCell
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableCellImmagine = New TableCell
            TableCellImmagine.CssClass = "CellaBordataInferiore"
            ' The exemptions table comes from StampaTabella_Esenzioni, which reads through the
            ' same connection passed into this method.
            TableCellImmagine.Controls.Add(StampaTabella_Esenzioni(DBData))
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableDati.Rows.Add(TableRowImmagine)
            TableCellDatiTestata.Controls.Add(TableDati)
            TableRowDatiTestata.Cells.Add(TableCellDatiTestata)
            MainTable.Rows.Add(TableRowDatiTestata)


            ' Creo una riga per  i dati della scheda
            TableRowDatiTestata = New TableRow
            TableCellDatiTestata = New TableCell
            TableCellDatiTestata.CssClass = "PadCell"
            TableDati = New Table
            TableDati.CssClass = "PadWhiteTableOver"
            TableDati.Width = Unit.Percentage(100)
            TableDati.CellPadding = 3
            TableDati.CellSpacing = 0

            TableRowImmagine = New TableRow
            TableCellImmagine = New TableCell
            TableCellImmagine.Width = Unit.Pixel(30)
            TableCellImmagine.HorizontalAlign = HorizontalAlign.Center
            TableCellImmagine.VerticalAlign = VerticalAlign.Top
            DivIcon = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' This block's icon carries the two classes "IconDivSmall FattureVendita" rather than
            ' the single "FattureVenditaSmall" used by the other blocks.
            DivIcon.Attributes.Add("class", "IconDivSmall FattureVendita")
            TableCellImmagine.Controls.Add(DivIcon)
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableCellImmagine = New TableCell
            TableCellImmagine.CssClass = "BlueCell"
            ' Same lookup with fallback as the other titles, keyed on "totalipertariffadoganale".
            If Language.ContainsKey("totalipertariffadoganale") Then
                TableCellImmagine.Text = Language("totalipertariffadoganale")
            Else
                TableCellImmagine.Text = "totalipertariffadoganale"
            End If
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableDati.Rows.Add(TableRowImmagine)
            TableRowImmagine = New TableRow
            TableCellImmagine = New TableCell
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableCellImmagine = New TableCell
            TableCellImmagine.CssClass = "CellaBordataInferiore"
            ' The customs tariff totals come from StampaTabella_TariffeDoganali and fill the
            ' content cell under the title.
            TableCellImmagine.Controls.Add(StampaTabella_TariffeDoganali(DBData))
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableDati.Rows.Add(TableRowImmagine)
            TableCellDatiTestata.Controls.Add(TableDati)
            TableRowDatiTestata.Cells.Add(TableCellDatiTestata)
            MainTable.Rows.Add(TableRowDatiTestata)


            ' The fourth block lists the due dates and follows the same title row plus content row
            ' layout as the two before it.
            TableRowDatiTestata = New TableRow
            TableCellDatiTestata = New TableCell
            TableCellDatiTestata.CssClass = "PadCell"
            TableDati = New Table
            TableDati.CssClass = "PadWhiteTableOver"
            TableDati.Width = Unit.Percentage(100)
            TableDati.CellPadding = 3
            TableDati.CellSpacing = 0

            TableRowImmagine = New TableRow
            TableCellImmagine = New TableCell
            TableCellImmagine.Width = Unit.Pixel(30)
            TableCellImmagine.HorizontalAlign = HorizontalAlign.Center
            TableCellImmagine.VerticalAlign = VerticalAlign.Top
            DivIcon = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("class", "FattureVenditaSmall")
            TableCellImmagine.Controls.Add(DivIcon)
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableCellImmagine = New TableCell
            TableCellImmagine.CssClass = "BlueCell"
            If Language.ContainsKey("scadenze") Then
                TableCellImmagine.Text = Language("scadenze")
            Else
                TableCellImmagine.Text = "scadenze"
            End If
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableDati.Rows.Add(TableRowImmagine)
            TableRowImmagine = New TableRow
            TableCellImmagine = New TableCell
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableCellImmagine = New TableCell
            TableCellImmagine.CssClass = "CellaBordataInferiore"
            ' The due dates table is built by StampaTabella_Scadenze with the shared connection.
            TableCellImmagine.Controls.Add(StampaTabella_Scadenze(DBData))
            TableRowImmagine.Cells.Add(TableCellImmagine)

            TableDati.Rows.Add(TableRowImmagine)
            TableCellDatiTestata.Controls.Add(TableDati)
            TableRowDatiTestata.Cells.Add(TableCellDatiTestata)
            MainTable.Rows.Add(TableRowDatiTestata)

            TableCellDatiTestata.Controls.Add(TableDati)
            TableRowDatiTestata.Cells.Add(TableCellDatiTestata)
            MainTable.Rows.Add(TableRowDatiTestata)


            ' The body is attached only after all four blocks are complete, so the scroll table
            ' receives the finished table in one assignment.
            FatturaScrollTable.Body = MainTable
        Catch ex As Exception
            ' The error is logged and not rethrown, so the page still renders with whatever
            ' controls were added before the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub StampaTabellaTestata_ToolBar()
        Try
            ' Always created and added. Its buttons come only from the edit-mode branch below; in
            ' any other mode the toolbar is added with no buttons.
            Dim OperationToolBar As New ControlliGrafici.ToolBar(Me.Login, "toolschedafattura_testata", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)

            ' Only in Modifica mode do the three command buttons (edit header, prepare proforma,
            ' manage due dates) appear, bound to F2, F3 and F4.
            If Me.ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then

                ' The command is a query string of the current app value, page 10 and an action
                ' name; it goes through GeneraUrl before it is placed into the client script.
                Dim UrlCommand As String = "app=" & Request("app")
                UrlCommand &= "&page=10"
                UrlCommand &= "&azione=modificatestataproforma"
                GeneraUrl(UrlCommand, True, True, True)
                Dim TestoToolTip As String = ""
                If Language.ContainsKey("modificatestata") Then
                    TestoToolTip = Language("modificatestata")
                Else
                    TestoToolTip = "modificatestata"
                End If
                ' The container2 request value is JavaScript-encoded; the command goes as it is into
                ' the single-quoted literal of the onclick script, where its GeneraUrl fragments run.
                OperationToolBar.AddButton("AjaxExecute('" & UrlCommand & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonModify", TestoToolTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)
                ' The second button uses the same pattern with the "preparazioneproforma" action,
                ' the ButtonPageEdit style and the F3 key.
                UrlCommand = "app=" & Request("app")
                UrlCommand &= "&page=10"
                UrlCommand &= "&azione=preparazioneproforma"
                GeneraUrl(UrlCommand, True, True, True)
                TestoToolTip = ""
                If Language.ContainsKey("preparazioneproforma") Then
                    TestoToolTip = Language("preparazioneproforma")
                Else
                    TestoToolTip = "preparazioneproforma"
                End If
                OperationToolBar.AddButton("AjaxExecute('" & UrlCommand & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonPageEdit", TestoToolTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key, Nothing)

                ' The third button opens due date management through the "gestionescadenzefat"
                ' action, with the ButtonClock style and the F4 key.
                UrlCommand = "app=" & Request("app")
                UrlCommand &= "&page=10"
                UrlCommand &= "&azione=gestionescadenzefat"
                GeneraUrl(UrlCommand, True, True, True)
                TestoToolTip = ""
                If Language.ContainsKey("gestionescadenzefat") Then
                    TestoToolTip = Language("gestionescadenzefat")
                Else
                    TestoToolTip = "gestionescadenzefat"
                End If
                ' As with the other two buttons, AjaxExecute gets the command, the target
                ' container taken from the container2 request value, and POST as its method.
                OperationToolBar.AddButton("AjaxExecute('" & UrlCommand & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonClock", TestoToolTip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)

            End If

            ' The toolbar is added after any buttons are attached, in both edit and non-edit mode.
            Me.Controls.Add(OperationToolBar)

        Catch ex As Exception
            ' A failure is logged with the current user; the toolbar is then not added to
            ' Controls, and StampaTabellaTestata still goes on to build the tables.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
