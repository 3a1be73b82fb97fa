' Builds the read-only header card of a sales invoice as a web user control: a toolbar of action
' buttons, then a scrolling table with one boxed section each for header data, VAT exemptions,
' advances, due dates, customs tariff totals and, when enabled and present, accruals and
' deferrals. The toolbar is built first and added to Controls before the table, so it renders
' above it. Every button posts an AJAX request whose query string names an azione on page 3. Both
' methods only read the fields declared below, so those fields must already be populated before
' either is called. Any exception is logged with the current user and swallowed, leaving whatever
' controls were already added.
Imports PWKernel
Imports TelnoVan
Imports PWReport
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports COMMON = PWKernel.FunzioniCommon.FunzioniCommon


Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl


#Region "Property"
    ''' <summary>
    ''' Passed to every ControlliGrafici constructor, and its Utente is the user recorded when an
    ''' exception is logged.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Only used here to log exceptions caught by the two methods below.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Label lookup keyed by fixed lowercase keys; every caller falls back to showing the key
    ''' itself when it is missing.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Function flags read as strings; "GESTISCIRATEIRISCONTI" must parse with Boolean.Parse,
    ''' otherwise the toolbar build throws and is only logged.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' The toolbar gets buttons only when this equals Modifica; in any other mode it is added
    ''' empty.
    ''' </summary>
    Private ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda
    ''' <summary>
    ''' Supplies Chiave for the accruals lookup and the PreFattura and SentContabilita flags that
    ''' hide toolbar buttons.
    ''' </summary>
    Private TestataFatturaVendita As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
    ''' <summary>
    ''' Used only to fetch the accruals and deferrals list for this invoice key.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Module flags; "RATEIRISCONTI" gates both the accruals section of the table and its toolbar
    ''' button, and is parsed the same way as ListaFunzioni.
    ''' </summary>
    Private ListaModuliConta As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Only the value Allowed enables the edit-type buttons; the accruals button does not depend on
    ''' it.
    ''' </summary>
    Private AbilitaModifica As TelnoVan.TelnoVan.stResult
#End Region

#Region "Testata"

    ''' <summary>
    ''' Lays out every header section as a row of TabellaDettagli, each holding its own white table
    ''' with a 30px icon column, and hands the finished table to the scroll table as its body.
    ''' </summary>
    Private Sub StampaTabellaTestata(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)

        Try
            ' Called first so the toolbar is added to Controls ahead of the scroll table and
            ' appears above it.
            StampaTabellaTestata_ToolBar(ObjCausale)


            'Creo struttura della tabella -copiata da dettaglio fatture
            Dim objTable As New ControlliGrafici.ScrollTable(Login, ClientID, "ScroolTableTestata", 100, False, 0, True, True)
            ' The scroll table is attached now but its Body is only set at the end, so a failure
            ' in any section leaves it in the page without content.
            Controls.Add(objTable)

            ' Outer container: one row per section, each row wrapping a PadCell that holds that
            ' section's own table.
            Dim TabellaDettagli As New Table
            TabellaDettagli.CssClass = "PadTable"
            TabellaDettagli.Width = Unit.Percentage(100)

            '---------------------------------------------------------------------------------------
            ' Stampo tabella principale dati testata 
            '---------------------------------------------------------------------------------------
            Dim RowCD As New TableRow
            Dim C As New TableCell
            C.CssClass = "PadCell"

            Dim CentralTable As New Table
            CentralTable.CssClass = "PadWhiteTableOver"
            CentralTable.Width = Unit.Percentage(100)
            CentralTable.CellPadding = 3
            CentralTable.CellSpacing = 0

            Dim Row As New TableRow
            Dim Cell As New TableCell
            ' The fixed 30px icon cell is repeated in every section so the content columns of all
            ' sections line up.
            Cell.Width = Unit.Pixel(30)
            Cell.CssClass = "CellaBordataInferiore"
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.VerticalAlign = VerticalAlign.Top
            Dim div As New HtmlGenericControl("DIV")
            div.Attributes.Add("class", "IconDivSmall FattureVendita")
            Cell.Controls.Add(div)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferiore"
            ' The header data itself comes from StampaTabellaTestata_RigheDati with the same
            ' connection and causale; unlike the other sections there is no title row here.
            Cell.Controls.Add(StampaTabellaTestata_RigheDati(DBData, ObjCausale))
            Row.Cells.Add(Cell)

            CentralTable.Rows.Add(Row)

            C.Controls.Add(CentralTable)
            RowCD.Cells.Add(C)
            TabellaDettagli.Rows.Add(RowCD)


            '---------------------------------------------------------------------------------------
            ' Stampo tabella gestione esenzioni testata fattura
            '---------------------------------------------------------------------------------------
            RowCD = New TableRow
            C = New TableCell
            C.CssClass = "PadCell"

            CentralTable = New Table
            CentralTable.CssClass = "PadWhiteTableOver"
            CentralTable.Width = Unit.Percentage(100)
            CentralTable.CellPadding = 3
            CentralTable.CellSpacing = 0

            Row = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Pixel(30)
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.VerticalAlign = VerticalAlign.Top
            div = New HtmlGenericControl("DIV")
            div.Attributes.Add("class", "IconDivSmall FattureVendita")
            Cell.Controls.Add(div)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            ' Missing translations fall back to the key, e.g. without an "esenzioneiva" entry the
            ' title cell shows the literal text esenzioneiva.
            If Me.Language.ContainsKey("esenzioneiva") Then
                Cell.Text = Me.Language("esenzioneiva")
            Else
                Cell.Text = "esenzioneiva"
            End If
            Row.Cells.Add(Cell)
            CentralTable.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            ' Empty cell under the icon column so the content row sits under the title text rather
            ' than under the icon.
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferiore"
            ' The exemptions table is the only section besides the header data that also receives
            ' the causale.
            Cell.Controls.Add(StampaTabella_Esenzioni(DBData, ObjCausale))
            Row.Cells.Add(Cell)
            CentralTable.Rows.Add(Row)

            C.Controls.Add(CentralTable)
            RowCD.Cells.Add(C)
            TabellaDettagli.Rows.Add(RowCD)


            '---------------------------------------------------------------------------------------
            ' Stampo tabella Elenco acconti
            '---------------------------------------------------------------------------------------
            RowCD = New TableRow
            C = New TableCell
            C.CssClass = "PadCell"

            CentralTable = New Table
            CentralTable.CssClass = "PadWhiteTableOver"
            CentralTable.Width = Unit.Percentage(100)
            CentralTable.CellPadding = 3
            CentralTable.CellSpacing = 0

            Row = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Pixel(30)
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.VerticalAlign = VerticalAlign.Top
            div = New HtmlGenericControl("DIV")
            div.Attributes.Add("class", "IconDivSmall FattureVendita")
            Cell.Controls.Add(div)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("acconti") Then
                Cell.Text = Me.Language("acconti")
            Else
                Cell.Text = "acconti"
            End If
            Row.Cells.Add(Cell)
            CentralTable.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferiore"
            ' Advances are built from the connection alone; the invoice they belong to is not
            ' passed in this call.
            Cell.Controls.Add(StampaTabella_Acconti(DBData))
            Row.Cells.Add(Cell)
            CentralTable.Rows.Add(Row)

            C.Controls.Add(CentralTable)
            RowCD.Cells.Add(C)
            TabellaDettagli.Rows.Add(RowCD)

            '---------------------------------------------------------------------------------------
            ' Stampo tabella Elenco Scadenze
            '---------------------------------------------------------------------------------------
            RowCD = New TableRow
            C = New TableCell
            C.CssClass = "PadCell"

            CentralTable = New Table
            CentralTable.CssClass = "PadWhiteTableOver"
            CentralTable.Width = Unit.Percentage(100)
            CentralTable.CellPadding = 3
            CentralTable.CellSpacing = 0

            Row = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Pixel(30)
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.VerticalAlign = VerticalAlign.Top
            div = New HtmlGenericControl("DIV")
            div.Attributes.Add("class", "IconDivSmall FattureVendita")
            Cell.Controls.Add(div)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("scadenze") Then
                Cell.Text = Me.Language("scadenze")
            Else
                Cell.Text = "scadenze"
            End If
            Row.Cells.Add(Cell)
            CentralTable.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferiore"
            ' Due dates, like advances, get only the connection.
            Cell.Controls.Add(StampaTabella_Scadenze(DBData))
            Row.Cells.Add(Cell)
            CentralTable.Rows.Add(Row)

            C.Controls.Add(CentralTable)
            RowCD.Cells.Add(C)
            TabellaDettagli.Rows.Add(RowCD)

            '---------------------------------------------------------------------------------------
            ' Stampo tabella Totali Tariffe doganali
            '---------------------------------------------------------------------------------------
            RowCD = New TableRow
            C = New TableCell
            C.CssClass = "PadCell"

            CentralTable = New Table
            CentralTable.CssClass = "PadWhiteTableOver"
            CentralTable.Width = Unit.Percentage(100)
            CentralTable.CellPadding = 3
            CentralTable.CellSpacing = 0

            Row = New TableRow
            Cell = New TableCell
            Cell.Width = Unit.Pixel(30)
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.VerticalAlign = VerticalAlign.Top
            div = New HtmlGenericControl("DIV")
            div.Attributes.Add("class", "IconDivSmall FattureVendita")
            Cell.Controls.Add(div)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Me.Language.ContainsKey("totalipertariffadoganale") Then
                Cell.Text = Me.Language("totalipertariffadoganale")
            Else
                Cell.Text = "totalipertariffadoganale"
            End If
            Row.Cells.Add(Cell)
            CentralTable.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.CssClass = "CellaBordataInferiore"
            ' Customs tariff totals section, built the same way and always shown regardless of
            ' content.
            Cell.Controls.Add(StampaTabella_TariffeDoganali(DBData))
            Row.Cells.Add(Cell)
            CentralTable.Rows.Add(Row)

            C.Controls.Add(CentralTable)
            RowCD.Cells.Add(C)
            TabellaDettagli.Rows.Add(RowCD)

            '---------------------------------------------------------------------------------------
            ' Stampo tabella Rate e Risconti solo se ho il modulo Ratei e Risconti abilitato e solo se esistono rate/risconti
            '---------------------------------------------------------------------------------------
            If Me.ListaModuliConta.ContainsKey("RATEIRISCONTI") AndAlso Boolean.Parse(Me.ListaModuliConta("RATEIRISCONTI")) Then
                ' Fetched here rather than inside the section builder so the list can decide
                ' whether the section appears at all.
                Dim ListaRatei As ArrayList = Me.FunzioniFattureVendita.RecuperaListaRateiRiscontiDaKFatt(DBData, Me.TestataFatturaVendita.Chiave)

                ' A Nothing or empty list adds no section, so an invoice without accruals shows
                ' five sections instead of six.
                If Not ListaRatei Is Nothing AndAlso ListaRatei.Count > 0 Then
                    RowCD = New TableRow
                    C = New TableCell
                    C.CssClass = "PadCell"

                    CentralTable = New Table
                    CentralTable.CssClass = "PadWhiteTableOver"
                    CentralTable.Width = Unit.Percentage(100)
                    CentralTable.CellPadding = 3
                    CentralTable.CellSpacing = 0

                    Row = New TableRow
                    Cell = New TableCell
                    Cell.Width = Unit.Pixel(30)
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Cell.VerticalAlign = VerticalAlign.Top
                    div = New HtmlGenericControl("DIV")
                    div.Attributes.Add("class", "IconDivSmall FattureVendita")
                    Cell.Controls.Add(div)
                    Row.Cells.Add(Cell)

                    Cell = New TableCell
                    ' This title uses BoldBlueCell, unlike the BlueCell titles of the other
                    ' sections.
                    Cell.CssClass = "BoldBlueCell"
                    If Me.Language.ContainsKey("rateorisconto") Then
                        Cell.Text = Me.Language("rateorisconto")
                    Else
                        Cell.Text = "rateorisconto"
                    End If
                    Row.Cells.Add(Cell)
                    CentralTable.Rows.Add(Row)

                    Row = New TableRow
                    Cell = New TableCell
                    Row.Cells.Add(Cell)
                    Cell = New TableCell
                    Cell.CssClass = "CellaBordataInferiore"
                    ' The list already fetched above is passed on, so it is read from the database
                    ' once.
                    Cell.Controls.Add(StampaTabella_RateiRisconti(DBData, ListaRatei))
                    Row.Cells.Add(Cell)
                    CentralTable.Rows.Add(Row)

                    C.Controls.Add(CentralTable)
                    RowCD.Cells.Add(C)
                    TabellaDettagli.Rows.Add(RowCD)
                End If
            End If

            ' Only reached when every section built without throwing.
            objTable.Body = TabellaDettagli

        Catch ex As Exception
            ' Errors are logged with the current user and not rethrown, so the caller gets no
            ' signal that the card is incomplete.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Builds the action toolbar; which buttons appear depends on the card mode, edit permission,
    ''' causale type, invoice flags and module/function flags, and each button is bound to a
    ''' function key.
    ''' </summary>
    Private Sub StampaTabellaTestata_ToolBar(ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)

        Try

            ' The toolbar is created in every mode and added at the end even when no button was
            ' added to it.
            Dim Tool As New ControlliGrafici.ToolBar(Login, "toolschedafattura_testata", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)

            If Me.ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then

                Dim strJsApp As String = ""
                Dim strName As String = ""

                '---------------------------------------------------------------------
                ' Modifica
                '---------------------------------------------------------------------
                If Me.AbilitaModifica = TelnoVan.TelnoVan.stResult.Allowed Then

                    ' Every button repeats this pattern: with Request("app") equal to x, the
                    ' string becomes app=x&page=3&azione=modificatestata before GeneraUrl is
                    ' applied to it.
                    strJsApp = "app=" & Request("app")
                    strJsApp &= "&page=3"
                    strJsApp &= "&azione=modificatestata"
                    GeneraUrl(strJsApp, True, True, True, True)
                    strName = ""
                    ' Label fallback as elsewhere: a missing "modificatestata" entry shows the key
                    ' as the button text.
                    If Me.Language.ContainsKey("modificatestata") Then
                        strName = Me.Language("modificatestata")
                    Else
                        strName = "modificatestata"
                    End If

                    ' Both the URL and the container2 request value are placed inside
                    ' single-quoted JavaScript literals in the click handler.
                    ' The URL's GeneraUrl fragments run there; JavaScriptStringEncode keeps a
                    ' quote or backslash in the container from ending the literal early.
                    Tool.AddButton("AjaxExecute('" & strJsApp & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonModify", strName, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)

                    '---------------------------------------------------------------------
                    ' Legaordini
                    '---------------------------------------------------------------------
                    If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.FatturaDifferita Then

                        ' Only for deferred invoices; it shares F6 with the advances button, but
                        ' that one requires a non-deferred causale, so the two never appear
                        ' together.
                        strJsApp = "app=" & Request("app")
                        strJsApp &= "&page=3"
                        strJsApp &= "&azione=gestionelegamiordine"
                        GeneraUrl(strJsApp, True, True, True, True)
                        strName = ""
                        If Me.Language.ContainsKey("legaordini") Then
                            strName = Me.Language("legaordini")
                        Else
                            strName = "legaordini"
                        End If

                        Tool.AddButton("AjaxExecute('" & strJsApp & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonCopy", strName, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key, Nothing)

                    End If

                    '---------------------------------------------------------------------
                    ' Gestione Acconti
                    '---------------------------------------------------------------------
                    If Not Me.TestataFatturaVendita.PreFattura Then
                        ' Se si tratta di una Fattura Differita non è prevista la gestione acconti
                        If ObjCausale.TipoCausale <> PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.FatturaDifferita Then

                            ' Shown only when the invoice is not a pre-invoice and the causale is
                            ' not a deferred invoice.
                            strJsApp = "app=" & Request("app")
                            strJsApp &= "&page=3"
                            strJsApp &= "&azione=gestioneacconti"
                            GeneraUrl(strJsApp, True, True, True, True)
                            strName = ""
                            If Me.Language.ContainsKey("gestioneacconti") Then
                                strName = Me.Language("gestioneacconti")
                            Else
                                strName = "gestioneacconti"
                            End If

                            Tool.AddButton("AjaxExecute('" & strJsApp & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonCoins", strName, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key, Nothing)

                        End If

                        '---------------------------------------------------------------------
                        ' Gestione Scadenze
                        '---------------------------------------------------------------------
                        strJsApp = "app=" & Request("app")
                        ' Due dates depend only on the invoice not being a pre-invoice, so
                        ' deferred invoices keep this button while losing the advances one.
                        strJsApp &= "&page=3"
                        strJsApp &= "&azione=gestionescadenzefat"
                        GeneraUrl(strJsApp, True, True, True, True)
                        strName = ""
                        If Me.Language.ContainsKey("gestionescadenzefat") Then
                            strName = Me.Language("gestionescadenzefat")
                        Else
                            strName = "gestionescadenzefat"
                        End If

                        Tool.AddButton("AjaxExecute('" & strJsApp & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonClock", strName, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)

                    End If

                    '---------------------------------------------------------------------
                    ' Fornitura automatica fatture
                    '---------------------------------------------------------------------
                    If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.AccreditoFornituraAutomatica Then

                        ' Only for the automatic-supply credit causale; it uses F8 and sits inside
                        ' the AbilitaModifica check.
                        strJsApp = "app=" & Request("app")
                        strJsApp &= "&page=3"
                        strJsApp &= "&azione=gestionefornautofatt"
                        GeneraUrl(strJsApp, True, True, True, True)
                        strName = ""
                        If Me.Language.ContainsKey("gestionefornautofatt") Then
                            strName = Me.Language("gestionefornautofatt")
                        Else
                            strName = "gestionefornautofatt"
                        End If

                        Tool.AddButton("AjaxExecute('" & strJsApp & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonUser", strName, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F8Key, Nothing)

                    End If

                End If

                '----------------------------------------------------------------------
                ' Rate e risconti solo se il modulo è abilitato
                '----------------------------------------------------------------------
                If Me.ListaModuliConta.ContainsKey("RATEIRISCONTI") AndAlso Boolean.Parse(Me.ListaModuliConta("RATEIRISCONTI")) Then

                    '----------------------------------------------------------------------
                    ' Rate e risconti solo se la funzione è abilitata
                    '----------------------------------------------------------------------
                    If Me.ListaFunzioni.ContainsKey("GESTISCIRATEIRISCONTI") AndAlso Boolean.Parse(Me.ListaFunzioni("GESTISCIRATEIRISCONTI")) Then

                        ' Requires Modifica mode, the module flag and the function flag, but not
                        ' AbilitaModifica; it disappears once the invoice is marked as sent to
                        ' accounting.
                        If Not Me.TestataFatturaVendita.SentContabilita Then

                            ' Same URL pattern with azione=gestionerateorisconto, bound to F9.
                            strJsApp = "app=" & Request("app")
                            strJsApp &= "&page=3"
                            strJsApp &= "&azione=gestionerateorisconto"
                            GeneraUrl(strJsApp, True, True, True, True)
                            strName = ""
                            If Me.Language.ContainsKey("gestionerateorisconto") Then
                                strName = Me.Language("gestionerateorisconto")
                            Else
                                strName = "gestionerateorisconto"
                            End If

                            Tool.AddButton("AjaxExecute('" & strJsApp & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonCalendar", strName, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F9Key, Nothing)
                        End If
                    End If

                End If

                ' Second check of the same permission so this button is added after the accruals
                ' button and always comes last, on F10.
                If Me.AbilitaModifica = TelnoVan.TelnoVan.stResult.Allowed Then

                    '---------------------------------------------------------------------
                    ' bottone per l'aggiornamento dello stato della fattura
                    '---------------------------------------------------------------------
                    strJsApp = "app=" & Request("app")
                    strJsApp &= "&page=3"
                    strJsApp &= "&azione=aggiornatestatafattura"
                    GeneraUrl(strJsApp, True, True, True, True)
                    strName = ""
                    If Me.Language.ContainsKey("aggiornatestatafattura") Then
                        strName = Me.Language("aggiornatestatafattura")
                    Else
                        strName = "aggiornatestatafattura"
                    End If

                    Tool.AddButton("AjaxExecute('" & strJsApp & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonRefresh", strName, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F10Key, Nothing)

                End If
            End If

            ' Added even with no buttons, so the toolbar container is always present above the
            ' table.
            Me.Controls.Add(Tool)

        Catch ex As Exception
            ' Any failure while building buttons is logged and swallowed; buttons added before it
            ' are lost because the toolbar is never added.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

End Class
