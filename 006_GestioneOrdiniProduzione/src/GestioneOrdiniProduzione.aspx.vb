' Builds the contents of popup windows for subcontract work orders that come from a production
' phase, and checks stock before such an order is created. The listing method opens one ODBC
' connection and adds three things to the window in order: a toolbar, an icon-and-text header,
' then a table of the phase's subcontract order lines with an optional in-transit line. The phase
' always comes from Request("chiavefase"). ControllaPrelieviCreaContoLavoroDaFase returns an empty
' string when the transit warehouse holds enough of every open bill-of-material line of the phase,
' and a message key otherwise. Text comes from the Language dictionary; when a key is missing, the
' key itself is shown.
Imports System.Globalization
Imports System.Web.UI

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl
#Region "Ordini contolavoro da fase"
    ''' <summary>
    ''' Fills Window with the subcontract orders linked to the phase. Errors are logged and
    ''' swallowed, so on failure the window still shows whatever was added before the exception.
    ''' </summary>
    Private Sub GeneraWindowOrdiniContoLavoroDaFase_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Dbc As New Odbc.OdbcConnection

        Try
            Dbc.ConnectionString = Login.DBAziendaString
            Dbc.Open()

            ' Toolbar and header are added before the table and so render above it. The table
            ' itself is only attached at the end, so a failure while loading the phase or its rows
            ' leaves the window with just these two parts.
            GeneraWindowOrdiniContoLavoroDaFase_Tabella_ToolBar(Window)
            GeneraWindowOrdiniContoLavoroDaFase_Tabella_Intestazione(Window)

            'inserisco la tabella delle fasi aperte
            Dim TableOrdini As New Web.UI.WebControls.Table
            TableOrdini.CssClass = "CoolGridSmall"
            TableOrdini.Width = Web.UI.WebControls.Unit.Percentage(100)
            TableOrdini.CellPadding = 1
            TableOrdini.CellSpacing = 0

            'creo le colonne
            Dim RowHeadOrdini As New Web.UI.WebControls.TableRow
            RowHeadOrdini.CssClass = "HeaderRow"

            'CREO le colonne
            Dim TableHeadCellNumeroFase As New Web.UI.WebControls.TableHeaderCell
            TableHeadCellNumeroFase.Width = Web.UI.WebControls.Unit.Pixel(80)
            If Language.ContainsKey("numero") Then TableHeadCellNumeroFase.Text = Language("numero") Else TableHeadCellNumeroFase.Text = "Numero"
            RowHeadOrdini.Cells.Add(TableHeadCellNumeroFase)

            TableHeadCellNumeroFase = New Web.UI.WebControls.TableHeaderCell
            TableHeadCellNumeroFase.Width = Web.UI.WebControls.Unit.Pixel(80)
            If Language.ContainsKey("data") Then TableHeadCellNumeroFase.Text = Language("data") Else TableHeadCellNumeroFase.Text = "data"
            RowHeadOrdini.Cells.Add(TableHeadCellNumeroFase)

            TableHeadCellNumeroFase = New Web.UI.WebControls.TableHeaderCell
            TableHeadCellNumeroFase.Width = Web.UI.WebControls.Unit.Pixel(370)
            If Language.ContainsKey("fornitore") Then TableHeadCellNumeroFase.Text = Language("fornitore") Else TableHeadCellNumeroFase.Text = "fornitore"
            RowHeadOrdini.Cells.Add(TableHeadCellNumeroFase)

            TableHeadCellNumeroFase = New Web.UI.WebControls.TableHeaderCell
            TableHeadCellNumeroFase.Width = Web.UI.WebControls.Unit.Pixel(80)
            ' This column uses a fixed label instead of a Language lookup, so it is not
            ' translated.
            TableHeadCellNumeroFase.Text = "Dt. consegna rich."
            RowHeadOrdini.Cells.Add(TableHeadCellNumeroFase)

            TableHeadCellNumeroFase = New Web.UI.WebControls.TableHeaderCell
            TableHeadCellNumeroFase.Width = Web.UI.WebControls.Unit.Pixel(80)
            If Language.ContainsKey("quantita") Then TableHeadCellNumeroFase.Text = Language("quantita") Else TableHeadCellNumeroFase.Text = "quantita"
            RowHeadOrdini.Cells.Add(TableHeadCellNumeroFase)

            TableHeadCellNumeroFase = New Web.UI.WebControls.TableHeaderCell
            TableHeadCellNumeroFase.Width = Web.UI.WebControls.Unit.Pixel(80)
            If Language.ContainsKey("qricevuta") Then TableHeadCellNumeroFase.Text = Language("qricevuta") Else TableHeadCellNumeroFase.Text = "qricevuta"
            RowHeadOrdini.Cells.Add(TableHeadCellNumeroFase)

            TableHeadCellNumeroFase = New Web.UI.WebControls.TableHeaderCell
            TableHeadCellNumeroFase.Width = Web.UI.WebControls.Unit.Pixel(30)
            ' Blank header over the column that holds each row's view button.
            TableHeadCellNumeroFase.Text = ""
            RowHeadOrdini.Cells.Add(TableHeadCellNumeroFase)

            TableOrdini.Rows.Add(RowHeadOrdini)

            'recupero il contolavoro
            Dim FaseProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Dbc, Request("chiavefase"))
            ' A key of zero or less means the phase was not found. The thrown message key only
            ' reaches the log through the Catch below, and no table is shown.
            If FaseProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")
            Dim FunzioniOrdiniContoLavoro As New PWKernel.FunzioniOrdiniContoLavoro(Login)
            ' One entry per subcontract order line attached to the phase key. An empty list yields
            ' a table with only the header row, plus the transit row if there is one.
            Dim ElencoOrdiniContoLavoro As ArrayList = FunzioniOrdiniContoLavoro.RecuperaRigheOrdineContoLavotoDaChiaveFaseProduzione(Dbc, FaseProduzione.Chiave)
            For Each RigaContolavoro As PWKernel.FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro In ElencoOrdiniContoLavoro
                RowHeadOrdini = New Web.UI.WebControls.TableRow

                'creo le colonne
                Dim TableCellOrdini As New Web.UI.WebControls.TableCell
                TableCellOrdini.Text = RigaContolavoro.NumeroOrdine
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                ' Dates are stored as yyyyMMdd strings and shown as dd/MM/yyyy. When
                ' Utility.IsDate rejects the value, the cell stays empty instead of throwing.
                If Utility.IsDate(RigaContolavoro.DataOrdine) Then
                    TableCellOrdini.Text = (Date.ParseExact(RigaContolavoro.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")
                End If
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                ' Shows the supplier code followed by its business name, read from an_enti (CODICE
                ' to RAGIONE). The trailing & "" turns a Nothing result into an empty string.
                TableCellOrdini.Text = RigaContolavoro.Fornitore & " - " & Utility.GetCodeValue(Dbc, "an_enti", RigaContolavoro.Fornitore, "CODICE", "RAGIONE", True) & ""
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                If Utility.IsDate(RigaContolavoro.DataConsegnaRichiesta) Then
                    TableCellOrdini.Text = (Date.ParseExact(RigaContolavoro.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")
                End If
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                ' Decimal.Parse uses the current culture and throws on an empty or non-numeric
                ' string, which aborts the whole table. N0 rounds to a whole number with group
                ' separators, so 1234.6 appears as 1,235 in an English culture.
                TableCellOrdini.Text = Decimal.Parse(RigaContolavoro.Quantita).ToString("N0")
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                TableCellOrdini.Text = Decimal.Parse(RigaContolavoro.QuantitaRicevuta).ToString("N0")
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                'creo il pulsante
                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                Dim InputVisualizza As New HtmlControls.HtmlInputButton
                InputVisualizza.Attributes.Add("class", "ButtonInfo")
                ' The button opens page 6 of the subcontract orders application for this order,
                ' identified by its key.
                Dim Actions2 As String = "app=GestioneOrdiniContoLavoro"
                Actions2 &= "&page=6"
                Actions2 &= "&chiaveordine=" & RigaContolavoro.ChiaveOrdine
                If Language.ContainsKey("visualizzaordinecontolavoro") Then
                    InputVisualizza.Attributes.Add("title", Language("visualizzaordinecontolavoro"))
                Else
                    InputVisualizza.Attributes.Add("title", "visualizzaordinecontolavoro")
                End If
                ' The onclick handler is the script Utility.CreaScriptCambioTab builds for the
                ' default.aspx URL.
                InputVisualizza.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & Actions2))
                TableCellOrdini.Controls.Add(InputVisualizza)
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableOrdini.Rows.Add(RowHeadOrdini)
            Next


            'eventuale riga del contolavoro in transito
            Dim RigaContolavoroInTransito As PWKernel.FunzioniOrdiniContoLavoro.RigaOrdineInTransito = FunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavotoInTransitoDaChiaveFaseProduzione(Dbc, FaseProduzione.Chiave)
            ' A key greater than zero means there is material in transit for this phase that is
            ' not yet on an order. It gets one extra row marked "T", with no order date and a
            ' received quantity fixed at "0".
            If RigaContolavoroInTransito.Chiave > 0 Then
                RowHeadOrdini = New Web.UI.WebControls.TableRow

                'creo le colonne
                Dim TableCellOrdini As New Web.UI.WebControls.TableCell
                TableCellOrdini.Text = "T"
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                TableCellOrdini.Text = ""
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.Text = RigaContolavoroInTransito.CodiceFornitore & " - " & Utility.GetCodeValue(Dbc, "an_enti", RigaContolavoroInTransito.CodiceFornitore, "CODICE", "RAGIONE", True) & ""
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                If Utility.IsDate(RigaContolavoroInTransito.DataConsegnaRichiesta) Then
                    TableCellOrdini.Text = (Date.ParseExact(RigaContolavoroInTransito.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")
                End If
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                TableCellOrdini.Text = Decimal.Parse(RigaContolavoroInTransito.Quantita).ToString("N0")
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                TableCellOrdini.Text = "0"
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                'creo il pulsante
                TableCellOrdini = New Web.UI.WebControls.TableCell
                TableCellOrdini.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                Dim InputVisualizza As New HtmlControls.HtmlInputButton
                InputVisualizza.Attributes.Add("class", "ButtonInfo")
                Dim Actions2 As String = "app=GestioneOrdiniContoLavoro"
                ' Page 4 receives supplier, currency, requested delivery date, references and
                ' reference date, not an order key.
                Actions2 &= "&page=4"
                ' Each fragment closes a JavaScript string, appends encodeURIComponent of the
                ' JavaScript-encoded value, and reopens the string. The URL is therefore assembled
                ' in the browser and is only valid JavaScript when placed inside a single-quoted
                ' literal. The & "" guards against Nothing.
                Actions2 &= "&fornitore='+encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(RigaContolavoroInTransito.CodiceFornitore & "") & "')+'"
                Actions2 &= "&valuta='+encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(RigaContolavoroInTransito.Valuta & "") & "')+'"
                Actions2 &= "&dataconsegnarichiesta='+encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(RigaContolavoroInTransito.DataConsegnaRichiesta & "") & "')+'"
                Actions2 &= "&riferimenti='+encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(RigaContolavoroInTransito.Riferimenti & "") & "')+'"
                Actions2 &= "&datariferimenti='+encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(RigaContolavoroInTransito.DataRiferimenti & "") & "')+'"

                If Language.ContainsKey("visualizzarigheintransitocontolavoro") Then
                    InputVisualizza.Attributes.Add("title", Language("visualizzarigheintransitocontolavoro"))
                Else
                    InputVisualizza.Attributes.Add("title", "visualizzarigheintransitocontolavoro")
                End If
                InputVisualizza.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & Actions2))
                TableCellOrdini.Controls.Add(InputVisualizza)
                RowHeadOrdini.Cells.Add(TableCellOrdini)

                TableOrdini.Rows.Add(RowHeadOrdini)
            End If

            ' The table is attached only after all rows are built.
            Window.Controls.Add(TableOrdini)

            ' Closing here and again in Finally (only if still open) makes sure the connection is
            ' released on both the normal path and the exception path.
            Dbc.Close()
        Catch ex As Exception
            ' Exceptions are logged against the current user and not rethrown.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Dbc.State <> ConnectionState.Closed Then Dbc.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Adds a toolbar with a single button that posts the creacontolavorodafase action to page 2 of
    ''' the current app. The action carries the phase key and the fasiaperte value taken from the
    ''' current request.
    ''' </summary>
    Private Sub GeneraWindowOrdiniContoLavoroDaFase_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            Dim _Toolbar As ControlliGrafici.ToolBar = New ControlliGrafici.ToolBar(Login, "toowindowordinicontolavorodafase", False)

            Dim Value As String = ""
            'creo il link
            Dim Actions As String = "app=" & Request("app")
            Actions &= "&page=2"
            Actions &= "&azione=creacontolavorodafase"
            Actions &= "&chiavefase=" & Request("chiavefase")
            Actions &= "&fasiaperte=" & Request("fasiaperte")
            ' The AjaxExecute script below embeds Actions as it stands after this GeneraUrl call.
            GeneraUrl(Actions, True, True, False)

            'recupero testo
            If Language.ContainsKey("creacontolavorodafase") Then
                Value = Language("creacontolavorodafase")
            Else
                Value = "creacontolavorodafase"
            End If

            'creo il pulsante
            _Toolbar.AddButton("DeActivateActionKeyList('windowordinicontolavorodafase');DeActivateFunctionKeyList('toolwindowordinicontolavorodafase');AjaxExecute('" + Actions + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") + "','POST','windowordinicontolavorodafase');", "ButtonProductDeposit", Value, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.NONE, Nothing)

            Window.Controls.Add(_Toolbar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a one-row header: an icon cell 60 pixels wide and a localized explanation of the
    ''' listing.
    ''' </summary>
    Private Sub GeneraWindowOrdiniContoLavoroDaFase_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            'creo le colonne
            Dim Riga As New Web.UI.WebControls.TableRow
            Dim Cella As Web.UI.WebControls.TableCell

            'Creo immagine
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(60)
            Dim ImgWidth As New HtmlControls.HtmlGenericControl("DIV")
            ImgWidth.Attributes.Add("Class", "IconDiv OrdiniContoLavoro")
            Cella.Controls.Add(ImgWidth)
            Riga.Cells.Add(Cella)

            'Creo spiegazione
            Cella = New Web.UI.WebControls.TableCell
            If Language.ContainsKey("spiegazioneordinicontolavorodafase") Then
                Cella.Text = Language("spiegazioneordinicontolavorodafase")
            Else
                Cella.Text = "spiegazioneordinicontolavorodafase"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Returns "" when every open bill-of-material line of the order that belongs to this phase has
    ''' enough quantity available in the transit warehouse. Returns
    ''' "at_quantitaprelevatanonsufficiente" at the first line that falls short. Any exception,
    ''' including the specific ones thrown below, is logged and replaced by
    ''' "er_ControllaPrelieviCreaContoLavoroDaFase", so callers never see which check failed.
    ''' </summary>
    Private Function ControllaPrelieviCreaContoLavoroDaFase() As String
        Dim Dbc As New Odbc.OdbcConnection
        Try
            Dbc.ConnectionString = Login.DBAziendaString
            Dbc.Open()

            'recupero il contolavoro
            Dim fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Dbc, Request("chiavefase"))
            If fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")

            'recupero la causale legata al comnportamento
            Dim Causale As PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(Dbc, PWKernel.FunzioniMagazzino.ComportamentoCausale.SCARICO_C_LAVORO_DA_FASE_PRODUZIONE)
            ' If() turns a Nothing code into an empty string, so a missing causal and a blank
            ' causal both fail here.
            If If(Causale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale")

            'recupero magazzino transito SE NON VUOTO
            Dim MagazzinoTransito As String = ""
            ' The company parameter must exist and be non-blank. Both movement lookups below are
            ' restricted to this warehouse.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                MagazzinoTransito = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                'manca il parametro societario o c'è vuoto
                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
            End If

            'controllo che siano presenti tutte le quantità necessarie in magazzino
            Dim ElencoDistinte As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Dbc, fase.ChiaveOrdine)
            ' Checks each line of the order's bill of materials; only lines that are still open
            ' and tied to this phase's code are examined.
            For Each distinta As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In ElencoDistinte
                'salto le distinte che sono saldate
                If distinta.SaldaRigaDistinta Then Continue For
                'e le distinte che non hanno stesa fase associata
                If Not distinta.FaseProduzioneAssociata = fase.CodiceFase Then Continue For

                'qta presente
                Dim qtapresente As Decimal = 0

                'controllo che esista la quantità prelevata nel magazzino differenziata per tracciabilità
                Dim ParametriControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Dbc, distinta.CodiceProdotto)
                ' For traceable products, the available quantity is the sum of picks recorded
                ' against this exact line for the phase-subcontract destination in the transit
                ' warehouse. No other line is deducted on this path.
                If ParametriControlloQualita.Tracciabilita Then
                    'Controllo che esistano prelievi
                    Dim ElencoPrelieviDestinazione As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(Dbc, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.SCARICO_C_LAVORO_DA_FASE_PRODUZIONE, distinta.Chiave, MagazzinoTransito, 0)
                    For Each PrelievoDest As PWKernel.FunzioniControlloQualita.Prelievo In ElencoPrelieviDestinazione
                        qtapresente += PrelievoDest.Quantita
                    Next
                Else
                    'prelevare la quantita prelevata a magazzino SE differenziata per lotti
                    Dim Dc As New Specialized.StringCollection
                    ' Single quotes are doubled so the values stay inside their SQL string
                    ' literals.
                    Dc.Add("MAGAZZINO='" + MagazzinoTransito.Replace("'", "''") + "'")
                    Dc.Add("CAUSALE='" + Causale.Codice.Replace("'", "''") + "'")
                    Dc.Add("TIPOORDINE='" & "P" & "'") 'recupero solo ordini di produzione
                    Dc.Add("CHIAVEORDINE=" & distinta.ChiaveOrdine)

                    ' The sum covers every movement of this product in the transit warehouse with
                    ' this causal on this production order. What the other open lines of the order
                    ' with the same product still need is taken off that total below.
                    Dim quantita As Object = Utility.GetCodeValue(Dbc, "dt_maga_mov", distinta.CodiceProdotto, "PRODOTTO", "SUM(QUANTITA)", True, Dc)
                    ' When there are no matching movements the sum comes back as Nothing or
                    ' DBNull, and the available quantity stays 0.
                    If Not quantita Is Nothing AndAlso Not DBNull.Value.Equals(quantita) Then
                        qtapresente = Decimal.Parse(quantita)
                    End If

                    'tolgo quanto serve alle altre righe aperte dell'ordine con lo stesso prodotto
                    For Each altra As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In ElencoDistinte
                        If altra.Chiave = distinta.Chiave OrElse altra.SaldaRigaDistinta Then Continue For
                        If altra.CodiceProdotto <> distinta.CodiceProdotto Then Continue For
                        qtapresente -= Math.Max(altra.Quantita - altra.QuantitaPrelevata, 0)
                    Next
                End If

                'eseguo il controllo qta differenza richiesta - prelevata
                Dim daprelevare As Decimal = distinta.Quantita - distinta.QuantitaPrelevata

                ' Both sides are rounded to two decimals so that tiny fractional leftovers cannot
                ' flip the comparison. Math.Round here uses the default midpoint-to-even rule.
                daprelevare = Math.Round(daprelevare, 2)
                qtapresente = Math.Round(qtapresente, 2)

                'se la quantità ad oggi prelevata non è sufficiente ad evadere ritorno con messaggio
                If qtapresente < daprelevare Then
                    ControllaPrelieviCreaContoLavoroDaFase = "at_quantitaprelevatanonsufficiente"
                    Exit Function
                End If
            Next

            Dbc.Close()

            'ritorno VUOTO = OK ho tutto
            ControllaPrelieviCreaContoLavoroDaFase = ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ControllaPrelieviCreaContoLavoroDaFase = "er_ControllaPrelieviCreaContoLavoroDaFase"
        Finally
            If Dbc.State <> ConnectionState.Closed Then Dbc.Close()
        End Try
    End Function
    ''' <summary>
    ''' Creates the 700x400 creation window inside the container named by Request("container2") and
    ''' fills it through GeneraWindowCreaContoLavoroDaFase_Tabella. It then registers keyboard
    ''' handling and adds two modal containers. Errors are logged and swallowed.
    ''' </summary>
    Private Sub GeneraWindowCreaContoLavoroDaFase()
        Try
            Dim Window As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windowcreacontolavorodafase", True, Request("container2"))
            If Language.ContainsKey("creacontolavorodafase") Then
                Window.Title = Language("creacontolavorodafase")
            Else
                Window.Title = "creacontolavorodafase"
            End If
            Window.Width = 700
            Window.Height = 400
            GeneraWindowCreaContoLavoroDaFase_Tabella(Window)
            ' Closing the window deactivates the same two keyboard lists registered below,
            ' identified by window name and toolbar name.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowcreacontolavorodafase');DeActivateFunctionKeyList('toolwindowcreacontolavorodafase');"
            ' Initial focus goes to the element whose client id ends in _RicercaFornitore_Text.
            Window.AttivaFocus = Me.ClientID & "_RicercaFornitore_Text"
            Me.Controls.Add(Window)

            'Creo i keyboard shortcut
            Dim Action As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the element with this control's client id plus _ButtonConferma.
            Action.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim _KeyboardManagerAction As New ControlliGrafici.KeyboardManager(Login, Action, "windowcreacontolavorodafase")
            Me.Controls.Add(_KeyboardManagerAction)

            ' The toolbar list is registered with no function keys.
            Dim _KeyboardManagerToolbar As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowcreacontolavorodafase")
            Me.Controls.Add(_KeyboardManagerToolbar)

            'Inserisco 2 divs che conterranno le modali
            Dim Divmodale As New HtmlControls.HtmlGenericControl("DIV")
            ' Fixed IDs Container4 and Container5 give modal dialogs a place in this control to
            ' load into.
            Divmodale.ID = "Container4"
            Me.Controls.Add(Divmodale)

            Divmodale = New HtmlControls.HtmlGenericControl("DIV")
            Divmodale.ID = "Container5"
            Me.Controls.Add(Divmodale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the same icon-and-text header as the listing window, but with the explanation key for
    ''' creating from a phase.
    ''' </summary>
    Private Sub GeneraWindowCreaContoLavoroDaFase_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            'creo le colonne
            Dim Riga As New Web.UI.WebControls.TableRow
            Dim Cella As Web.UI.WebControls.TableCell

            'Creo immagine
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(60)
            Dim ImgWidth As New HtmlControls.HtmlGenericControl("DIV")
            ImgWidth.Attributes.Add("Class", "IconDiv OrdiniContoLavoro")
            Cella.Controls.Add(ImgWidth)
            Riga.Cells.Add(Cella)

            'Creo spiegazione
            Cella = New Web.UI.WebControls.TableCell
            If Language.ContainsKey("spiegazionecreacontolavorodafase") Then
                Cella.Text = Language("spiegazionecreacontolavorodafase")
            Else
                Cella.Text = "spiegazionecreacontolavorodafase"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
End Class
