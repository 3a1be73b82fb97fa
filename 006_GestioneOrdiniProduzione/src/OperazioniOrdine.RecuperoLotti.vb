' Builds the server-side tables for a lot recovery window on a production order, plus the routine
' that creates the window shell, its keyboard handlers and the popup containers. The body reads
' the chosen lot key from the request. For a production lot with a source order, it sums the
' transit-warehouse withdrawals of that order per component code and lot key. For each traceable
' recovery component of the current order, it renders rows holding a lot dropdown, a maximum
' quantity and a quantity. Maximum quantities travel to the browser as K<key> attributes on a
' header cell, and client script copies them into the row when a lot is picked. Every builder logs
' any exception and returns Nothing, or adds nothing, so callers must cope with a missing table.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports PWKernel
Imports PWKernel.FunzioniOrdiniProduzione


Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Ricerca versamenti da magazzino prodotti finiti"

#Region "Impostazione ore di programma"
    ''' <summary>
    ''' Builds a one-row banner with three cells: an icon cell spanning two columns, the localized
    ''' explanation text, and an empty blue cell. On any exception it logs through Utility.LogRecord
    ''' and returns Nothing.
    ''' </summary>
    Private Function GeneraWindowRecuperoLotti_Tabella_Header() As System.Web.UI.WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3
            Dim Riga As New TableRow
            Dim Cella As TableCell
            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)
            Cella.ColumnSpan = 2
            Dim ControlloIcona As Web.UI.HtmlControls.HtmlGenericControl
            ControlloIcona = New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' The class list joins the fixed IconDiv style with the per-login icon class taken
            ' from Login.Icona.
            ControlloIcona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(ControlloIcona)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            ' When a translation is missing, the lookup falls back to the key itself, so the
            ' window shows the raw key instead of failing.
            If Language.ContainsKey("spiegazionerecuperolotti") Then
                Cella.Text = Language("spiegazionerecuperolotti")
            Else
                Cella.Text = "spiegazionerecuperolotti"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the lot selector row and, when the request carries testatalotto, the source order
    ''' link and the grid of recovery components. DBData serves every lot, order, withdrawal and
    ''' quality lookup. Any thrown error, including the er_ codes below, is logged and turns the
    ''' whole result into Nothing.
    ''' </summary>
    Private Function GeneraWindowRecuperoLotti_Tabella_Body(ByRef DBData As Odbc.OdbcConnection, ByVal ObjRilevazione As RilevazioneOre, ByVal ObjOrdine As OrdineProduzione) As System.Web.UI.WebControls.Table
        Try
            Dim ParametriControlloQualitaDaCodiceProdotto As New Dictionary(Of String, FunzioniProdotti.ParametriControlloQualita)
            Dim ParametriControlloQualita As New FunzioniProdotti.ParametriControlloQualita
            Dim CodiceMagazzinoTransito As String = ""
            ' The transit warehouse code is mandatory. A missing key or a blank value throws
            ' er_MAGAZZINOTRANSITOPRODUZIONE, and the Catch then returns Nothing. Concatenating ""
            ' turns a Nothing value into an empty string before Trim.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                CodiceMagazzinoTransito = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
            End If
            Dim TabellaPrincipale As New Table
            TabellaPrincipale.CssClass = "PadTable"
            TabellaPrincipale.Width = Unit.Percentage(100)
            Dim RigaPrincipale As New TableRow
            Dim CellaPrincipale As New TableCell
            CellaPrincipale.CssClass = "PadCell"
            'creo la tabella delle info dell'ordine
            Dim TabellaInfo As New Table
            TabellaInfo.CssClass = "WhiteTable"
            TabellaInfo.CellSpacing = 0
            TabellaInfo.CellPadding = 3
            TabellaInfo.Width = Unit.Percentage(100)
            'titolo sezione
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(25)
            If Language.ContainsKey("lotto") Then
                Cella.Text = Language("lotto")
            Else
                Cella.Text = "lotto"
            End If
            If Language.ContainsKey("lottodasmontare") Then
                Cella.ToolTip = Language("lottodasmontare")
            Else
                Cella.ToolTip = "lottodasmontare"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            ' The search popup reads dt_lotti_head and renders into the client IDs
            ' <ClientID>_Container4 and _Container5, which are the DIVs that
            ' GeneraWindowImpostaOreProgramma adds to this control.
            Dim RicercaLotto As New PopUpRicerca.PopupRicerca(Login, "RicercaLotto", "dt_lotti_head", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ' Only lots of the order's product are offered. Single quotes are doubled so the code
            ' stays inside the SQL literal; for example, A'1 becomes A''1.
            RicercaLotto.Filter = "CODICEPRODOTTO='" & (ObjOrdine.CodiceProdotto & "").Replace("'", "''") & "'"
            ' With CHIAVE as the code field, the selected value is the lot key. It comes back as
            ' testatalotto and is passed to RecuperaTestataLotto.
            RicercaLotto.CodeField = "CHIAVE"
            RicercaLotto.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            RicercaLotto.HighLight = True
            RicercaLotto.Width = Unit.Percentage(90)
            ' Keeps the previously chosen lot selected when the window is rebuilt after a change.
            If (Request("testatalotto") & "").trim <> "" Then
                RicercaLotto.Value = Request("testatalotto")
            End If
            ' Each request value is JavaScript-string-encoded because the whole query string ends
            ' up inside a single-quoted argument of AjaxExecute in OnChangeValue.
            Dim Script = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Script &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Script &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            Script &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            Script &= "&chiaverilevazione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaverilevazione"))
            ' This fragment closes the JS literal and appends the URI-encoded value of the
            ' selector's hidden field, read at change time, so the reload posts the newly chosen
            ' lot.
            Script &= "&testatalotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLotto_Hidden').value)+'"
            GeneraUrl(Script, False, True, False)
            ' On change, the window's action and function keys are switched off, then the page is
            ' POSTed again into container2, which rebuilds this body for the new lot.
            RicercaLotto.OnChangeValue = "DeActivateActionKeyList('windowrecuperolotto');DeActivateFunctionKeyList('toolwindowrecuperolotto');AjaxExecute('" & Script & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowrecuperolotto');"
            Cella.Controls.Add(RicercaLotto)
            Riga.Cells.Add(Cella)
            ' Everything below the selector row is built only once a lot has been chosen;
            ' otherwise the Else branch only pads the row.
            If (Request("testatalotto") & "").trim <> "" Then
                Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Request("testatalotto"))
                ' A key of zero or less is treated as not found, and the message carries the
                ' requested lot value.
                If TestataLotto.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataLotto_" & Request("testatalotto"))
                End If
                'recupero ordine sorgente solo per i lotti di produzione
                Dim OrdineSorgente As New FunzioniOrdiniProduzione.OrdineProduzione
                Dim listadistinteordinesorgente As ArrayList = Nothing
                ' Maps component product code to (lot key to total quantity withdrawn). It is
                ' filled only for production lots with an origin order; otherwise it stays empty,
                ' and each component offers only the blank and new-lot options.
                Dim ColonneMagazzinoLotto As New Dictionary(Of String, Dictionary(Of Integer, Decimal))
                ' Only a production lot that points to an originating order has a source order
                ' whose material withdrawals can be recovered.
                If TestataLotto.TipoLotto = FunzioniControlloQualita.TipoLotto.Produzione AndAlso TestataLotto.ChiaveTestataRiferimentoOrigine > 0 Then
                    'sono sul lotto di produzione: carico l'ordinesorgente
                    OrdineSorgente = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, TestataLotto.ChiaveTestataRiferimentoOrigine)
                    If OrdineSorgente.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & TestataLotto.ChiaveTestataRiferimentoOrigine)
                    End If
                    'carico le distintie dell'ordine sorgente
                    listadistinteordinesorgente = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, OrdineSorgente.Chiave)
                    If listadistinteordinesorgente Is Nothing Then
                        Throw New Exception("er_RecuperaDistinteOrdine_" & OrdineSorgente.Chiave)
                    End If

                    ' For each bill line of the source order, this collects its ConsumoProduzione
                    ' withdrawals from the transit warehouse and totals them by lot key.
                    For Each ObjDistintaOrdineSorgente As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In listadistinteordinesorgente
                        Dim ColonneMagazzino As New Dictionary(Of Integer, Decimal)
                        'carico i prelievi del lotto per verificare le quantità descritte nel lotto sorgente da scaricare
                        Dim ListaPrelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(DBData, FunzioniControlloQualita.TipoDestinazionePrelievo.ConsumoProduzione, ObjDistintaOrdineSorgente.Chiave, CodiceMagazzinoTransito)
                        ' Only Nothing is an error; an empty list leaves ColonneMagazzino empty,
                        ' and the code is still registered below.
                        If ListaPrelievi Is Nothing Then
                            Throw New Exception("er_RecuperaPrelievi_" & ObjDistintaOrdineSorgente.Chiave & "_" & CInt(FunzioniControlloQualita.TipoDestinazionePrelievo.ConsumoProduzione))
                        End If
                        If ListaPrelievi.Count > 0 Then
                            For Each ObjPrelievo As FunzioniControlloQualita.Prelievo In ListaPrelievi
                                ' Totals by lot key: two withdrawals of lot 12 for 3 and 2 give 12
                                ' -> 5.
                                If ColonneMagazzino.ContainsKey(ObjPrelievo.ChiaveTestataLotto) Then
                                    ColonneMagazzino(ObjPrelievo.ChiaveTestataLotto) += ObjPrelievo.Quantita
                                Else
                                    ColonneMagazzino.Add(ObjPrelievo.ChiaveTestataLotto, ObjPrelievo.Quantita)
                                End If
                            Next
                        End If
                        ' Keyed by product code, so two source lines with the same code have
                        ' their withdrawals merged by lot key.
                        If ColonneMagazzinoLotto.ContainsKey(ObjDistintaOrdineSorgente.CodiceProdotto) Then
                            For Each ColonnaMagazzino As KeyValuePair(Of Integer, Decimal) In ColonneMagazzino
                                If ColonneMagazzinoLotto(ObjDistintaOrdineSorgente.CodiceProdotto).ContainsKey(ColonnaMagazzino.Key) Then
                                    ' Example: if one line already stored lot 12 -> 5 and a second
                                    ' line with the same code withdrew 4 from lot 12, the entry
                                    ' becomes 12 -> 9.
                                    ColonneMagazzinoLotto(ObjDistintaOrdineSorgente.CodiceProdotto)(ColonnaMagazzino.Key) += ColonnaMagazzino.Value
                                Else
                                    ColonneMagazzinoLotto(ObjDistintaOrdineSorgente.CodiceProdotto).Add(ColonnaMagazzino.Key, ColonnaMagazzino.Value)
                                End If
                            Next
                        Else
                            ' The first line for a code stores its own dictionary, and later lines
                            ' with that code add into it.
                            ColonneMagazzinoLotto.Add(ObjDistintaOrdineSorgente.CodiceProdotto, ColonneMagazzino)
                        End If
                    Next
                    'aggiungo cell info ordine sorgente
                    Cella = New TableCell
                    Cella.Width = Unit.Percentage(25)
                    Cella.Text = If(Language.ContainsKey("ordineorigine"), Language("ordineorigine"), "ordineorigine")
                    Riga.Cells.Add(Cella)
                    Cella = New TableCell
                    Cella.Width = Unit.Percentage(25)
                    Cella.CssClass = "LinkCell"
                    ' The link opens page 6 on the dettagli tab for the source order. The order
                    ' key is numeric, so it is appended without encoding.
                    Dim ScriptTab As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
                    ScriptTab &= "&page=6"
                    ScriptTab &= "&chiaveordine=" & OrdineSorgente.Chiave
                    ScriptTab &= "&tab=dettagli"
                    ' A double click switches tab through Utility.CreaScriptCambioTab, and the
                    ' cell shows the source order number.
                    Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & ScriptTab))
                    Cella.Text = OrdineSorgente.NumeroOrdine
                    Riga.Cells.Add(Cella)
                    'aggiungo riga principale
                    TabellaInfo.Rows.Add(Riga)
                    'aggiungo la griglia info alla cella
                    CellaPrincipale.Controls.Add(TabellaInfo)


                Else
                    'se il lotto non è di produzione, non devo selezionare un ordine origine
                    Cella = New TableCell
                    ' The single 50% cell takes the place of the two 25% cells (label and link)
                    ' that a production lot shows.
                    Cella.Width = Unit.Percentage(50)
                    Riga.Cells.Add(Cella)
                    'aggiungo riga principale
                    TabellaInfo.Rows.Add(Riga)
                    'aggiungo la griglia info alla cella
                    CellaPrincipale.Controls.Add(TabellaInfo)
                End If


                'creo la tabella dei componenti
                TabellaInfo = New Table
                ' The component grid has four columns: lot dropdown 45%, maximum 25%, quantity
                ' 25%, and add/remove buttons 5%.
                TabellaInfo.CssClass = "CoolGridSmall"
                TabellaInfo.CellSpacing = 0
                TabellaInfo.CellPadding = 3
                TabellaInfo.Width = Unit.Percentage(100)
                'titolo tabella dei componenti 
                Dim Testata As New TableRow
                Testata.CssClass = "HeaderRow"
                Dim Cell As New TableHeaderCell
                Cell.Width = Unit.Percentage(45)
                Cell.Text = If(Language.ContainsKey("lottodarecuperare"), Language("lottodarecuperare"), "lottodarecuperare")
                Testata.Cells.Add(Cell)
                Cell = New TableHeaderCell
                Cell.Width = Unit.Percentage(25)
                Cell.Text = If(Language.ContainsKey("maxqta"), Language("maxqta"), "maxqta")
                Testata.Cells.Add(Cell)
                Cell = New TableHeaderCell
                Cell.Width = Unit.Percentage(25)
                Cell.Text = If(Language.ContainsKey("qta"), Language("qta"), "qta")
                Testata.Cells.Add(Cell)
                Cell = New TableHeaderCell
                Cell.Width = Unit.Percentage(5)
                Cell.Text = ""
                Testata.Cells.Add(Cell)
                'aggiungo la riga di intestazione
                TabellaInfo.Rows.Add(Testata)
                'carico le distinte materiali dell'ordine di produzione
                Dim listadistinteordine As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, ObjOrdine.Chiave)
                If listadistinteordine Is Nothing Then
                    Throw New Exception("er_RecuperaDistinteOrdine_" & ObjOrdine.Chiave)
                End If
                For Each ObjDistintaOrdine As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In listadistinteordine
                    Dim ObjDistintaComponente As FunzioniOrdiniProduzione.DistintaOrdine = ObjDistintaOrdine
                    ' Only bill lines flagged for recovery get rows.
                    If Not ObjDistintaComponente.Recupero Then Continue For
                    'recupero i parametri di controllo qualita sui prodotti
                    If Not ParametriControlloQualitaDaCodiceProdotto.TryGetValue(ObjDistintaComponente.CodiceProdotto, ParametriControlloQualita) Then
                        ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBData, ObjDistintaComponente.CodiceProdotto)
                        ParametriControlloQualitaDaCodiceProdotto.Add(ObjDistintaComponente.CodiceProdotto, ParametriControlloQualita)
                    End If
                    ' Components without traceability get no rows, since lot selection only
                    ' applies to traced products.
                    If Not ParametriControlloQualita.Tracciabilita Then Continue For
                    'carico la lista delle opzioni della colonna
                    Dim ListaOpzioni As New List(Of Web.UI.WebControls.ListItem)
                    ' Option values: -1 is the empty choice, 0 asks for a new recovery lot, and
                    ' each positive value is a lot key taken from the withdrawals.
                    ListaOpzioni.Add(New Web.UI.WebControls.ListItem("", -1))
                    ListaOpzioni.Add(New Web.UI.WebControls.ListItem(If(Language.ContainsKey("nuovolottorecupero"), Language("nuovolottorecupero"), "nuovolottorecupero"), 0))
                    'inizializzo la riga
                    Riga = New TableRow
                    Riga.CssClass = "OrangeRow"
                    Cella = New TableCell
                    Cella.ColumnSpan = 4
                    ' This header cell's ID is the product code, and the client script reads the
                    ' K<value> attributes from it. K-1 is empty and K0 is 1, so the empty choice
                    ' shows no maximum and a new lot shows 1.
                    Cella.ID = ObjDistintaComponente.CodiceProdotto
                    Cella.Text = If(Language.ContainsKey("componente"), Language("componente"), "componente") & ": " & ObjDistintaComponente.CodiceProdotto & " - " & ObjDistintaComponente.DescrizioneProdotto
                    Cella.Attributes.Add("K-1", "")
                    Cella.Attributes.Add("K0", "1")
                    If ColonneMagazzinoLotto.ContainsKey(ObjDistintaComponente.CodiceProdotto) Then
                        For Each ColonneMagazzino As KeyValuePair(Of Integer, Decimal) In ColonneMagazzinoLotto(ObjDistintaComponente.CodiceProdotto)
                            Dim TestataLottoMagazzino As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, ColonneMagazzino.Key)
                            If TestataLottoMagazzino.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataLotto_" & ColonneMagazzino.Key)
                            End If
                            ListaOpzioni.Add(New Web.UI.WebControls.ListItem(TestataLottoMagazzino.LottoInterno, TestataLottoMagazzino.Chiave))
                            ' Each source lot adds its option and a K<key> attribute holding the
                            ' total withdrawn quantity, which is displayed as that lot's maximum.
                            Cella.Attributes.Add("K" & TestataLottoMagazzino.Chiave, CStr(ColonneMagazzino.Value))
                        Next
                    End If
                    Riga.Cells.Add(Cella)
                    TabellaInfo.Rows.Add(Riga)
                    Dim DropLotto As DropDownList = Nothing
                    Dim Add As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
                    ' There are Count-1 rows, one fewer than the options. With two withdrawn lots
                    ' there are 4 options, giving rows 0 to 2. With none there are 2 options,
                    ' giving one row with no add button.
                    For i As Integer = 0 To ListaOpzioni.Count - 2
                        Riga = New TableRow
                        Riga.ID = "Row_" & ObjDistintaComponente.CodiceProdotto & "_" & i
                        ' Only the first row starts visible; the Add buttons reveal the following
                        ' rows one at a time.
                        If i <> 0 Then
                            Riga.Style.Add("display", "none")
                        End If
                        Cella = New TableCell
                        Cella.HorizontalAlign = HorizontalAlign.Center
                        DropLotto = New DropDownList
                        DropLotto.Items.AddRange(ListaOpzioni.ToArray)
                        DropLotto.Width = Unit.Percentage(95)
                        DropLotto.ID = "Drop_" & ObjDistintaComponente.CodiceProdotto & "_" & i
                        ' The value read back here is posted under Drop<code>_<i>. A value that is
                        ' not among the options makes SelectedValue throw, and the whole body is
                        ' then logged and returned as Nothing.
                        If (Request("Drop" & ObjDistintaComponente.CodiceProdotto & "_" & i) & "").Trim <> "" Then
                            DropLotto.SelectedValue = Request("Drop" & ObjDistintaComponente.CodiceProdotto & "_" & i)
                        End If
                        ' On change, ChangeDropDownList gets this component's dropdown ID prefix
                        ' and this dropdown's ID. The Max cell then shows the header attribute
                        ' K+value; for example, choosing lot 12 shows its K12 total of 5.
                        DropLotto.Attributes.Add("onchange", "ChangeDropDownList('" & Me.ClientID & "_Drop_" & ObjDistintaComponente.CodiceProdotto & "_', '" & Me.ClientID & "_" & DropLotto.ID & "');" &
                                                 "$('" & Me.ClientID & "_Max" & ObjDistintaComponente.CodiceProdotto & "_" & i & "').innerHTML= $('" & Me.ClientID & "_" & ObjDistintaComponente.CodiceProdotto & "').attributes['K' + $('" & Me.ClientID & "_" & DropLotto.ID & "').value].value ")
                        Cella.Controls.Add(DropLotto)
                        Riga.Cells.Add(Cella)
                        Cella = New TableCell
                        ' The maximum cell is left empty on the server and is filled only by the
                        ' dropdown's onchange script.
                        Cella.ID = "Max" & ObjDistintaComponente.CodiceProdotto & "_" & i
                        Riga.Cells.Add(Cella)
                        Cella = New TableCell
                        Dim QtaRecupero As New TextBox
                        QtaRecupero.ID = "Qta_" & ObjDistintaComponente.CodiceProdotto & "_" & i
                        QtaRecupero.Width = Unit.Percentage(90)
                        QtaRecupero.CssClass = "InputRedRight"
                        ' The browser checks on each key press that the input is a decimal; the
                        ' server does not compare it with the maximum here.
                        QtaRecupero.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                        If (Request("Qta" & ObjDistintaComponente.CodiceProdotto & "_" & i) & "").Trim <> "" Then
                            QtaRecupero.Text = Request("Qta" & ObjDistintaComponente.CodiceProdotto & "_" & i)
                        End If
                        Cella.Controls.Add(QtaRecupero)
                        Riga.Cells.Add(Cella)
                        Cella = New TableCell
                        'gestisco i tasti inserisci  e rimuovi
                        If i < ListaOpzioni.Count - 2 Then
                            'inserisco il tasto inserisci solo se non sono già sull'ultima riga
                            Add = New System.Web.UI.HtmlControls.HtmlInputButton
                            ' Add shows the next row and hides this row's own Add and, after row
                            ' 0, its own Remove, so only the last visible row shows buttons.
                            Add.ID = "Add_" & ObjDistintaComponente.CodiceProdotto & "_" & i
                            Add.Attributes.Add("class", "ButtonAdd")
                            Add.Attributes.Add("onclick", "$('" & Me.ClientID & "_Row_" & ObjDistintaComponente.CodiceProdotto & "_" & i + 1 & "').show();$('" & Me.ClientID & "_Add_" & ObjDistintaComponente.CodiceProdotto & "_" & i & "').hide();" & If(i > 0, "$('" & Me.ClientID & "_Rem_" & ObjDistintaComponente.CodiceProdotto & "_" & i & "').hide();", ""))
                            Cella.Controls.Add(Add)
                        End If
                        ' Row 0 has no Remove button, so at least one selection row always stays
                        ' visible.
                        If i > 0 Then
                            'elimino la riga solo se non è la prima
                            Dim [Rem] As New System.Web.UI.HtmlControls.HtmlInputButton
                            [Rem].ID = "Rem_" & ObjDistintaComponente.CodiceProdotto & "_" & i
                            [Rem].Attributes.Add("class", "ButtonDelete")
                            ' Remove hides the row and resets its dropdown to -1 and its quantity
                            ' to empty, so a hidden row posts no selection. It then re-shows the
                            ' previous row's Add, and that row's Remove unless it is row 0.
                            [Rem].Attributes.Add("onclick", "$('" & Me.ClientID & "_Row_" & ObjDistintaComponente.CodiceProdotto & "_" & i & "').hide();$('" & Me.ClientID & "_Drop_" & ObjDistintaComponente.CodiceProdotto & "_" & i & "').value = -1;" &
                                          "$('" & Me.ClientID & "_Qta_" & ObjDistintaComponente.CodiceProdotto & "_" & i & "').value = '';$('" & Me.ClientID & "_Add_" & ObjDistintaComponente.CodiceProdotto & "_" & i - 1 & "').show();" & If(i - 1 > 0, "$('" & Me.ClientID & "_Rem_" & ObjDistintaComponente.CodiceProdotto & "_" & i - 1 & "').show();", ""))
                            Cella.Controls.Add([Rem])
                        End If
                        Riga.Cells.Add(Cella)
                        TabellaInfo.Rows.Add(Riga)
                    Next
                Next

                ' The component grid is placed in the same outer cell, below the info table.
                CellaPrincipale.Controls.Add(TabellaInfo)
            Else
                ' With no lot chosen, a blank 50% cell completes the selector row.
                Cella = New TableCell
                Cella.Width = Unit.Percentage(50)
                Riga.Cells.Add(Cella)
                'aggiungo riga principale
                TabellaInfo.Rows.Add(Riga)
                'aggiungo la griglia info alla cella
                CellaPrincipale.Controls.Add(TabellaInfo)
            End If

            ' The outer table has a single row and a single cell that holds both inner tables.
            RigaPrincipale.Cells.Add(CellaPrincipale)

            TabellaPrincipale.Rows.Add(RigaPrincipale)

            Return TabellaPrincipale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-cell footer with a confirm button that re-posts Url with confirmato=true into
    ''' container2. Url is inserted into a single-quoted JS literal as is, so the caller must pass a
    ''' string that is already safe there.
    ''' </summary>
    Private Function GeneraWindowRecuperoLotti_Tabella_Footer(ByVal Url As String) As System.Web.UI.WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3
            Dim Riga As New TableRow
            Dim Cella As TableCell
            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonConferma = New System.Web.UI.HtmlControls.HtmlInputButton
            ' The ID ButtonConferma is the one the Enter key is bound to in
            ' GeneraWindowImpostaOreProgramma.
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonGreen")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            ' The onclick script switches off the windoworeprogramma action keys and the
            ' toolwindoworeprogramma function keys before the POST.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windoworeprogramma');DeActivateFunctionKeyList('toolwindoworeprogramma');AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windoworeprogramma');")
            Cella.Controls.Add(ButtonConferma)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates the 500x200 windoworeprogramma window in container2 and lets
    ''' GeneraWindowImpostaOreProgramma_Tabella fill it. It then adds keyboard managers for the
    ''' window and its toolbar, and the two DIVs that popup searches render into. Errors are only
    ''' logged.
    ''' </summary>
    Private Sub GeneraWindowImpostaOreProgramma()
        Try
            Dim ControlloWindow As New WebWindow.WebWindow(Login, "windoworeprogramma", True, Request("container2"))
            If Language.ContainsKey("oreprogramma") Then
                ControlloWindow.Title = Language("oreprogramma")
            Else
                ControlloWindow.Title = "oreprogramma"
            End If
            ControlloWindow.Width = 500
            ControlloWindow.Height = 200
            GeneraWindowImpostaOreProgramma_Tabella(ControlloWindow)
            Me.Controls.Add(ControlloWindow)

            Dim TastiAzione As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction = Nothing
            ' Pressing Enter in this window triggers the element <ClientID>_ButtonConferma, which
            ' is the footer's confirm button under this control.
            TastiAzione.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, TastiAzione, "windoworeprogramma")
            Me.Controls.Add(KeyboardManager)

            ' The toolbar manager is registered with no function keys, under the
            ' toolwindoworeprogramma name that the confirm button switches off.
            Dim KeyboardManagerToolBar As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindoworeprogramma")
            Me.Controls.Add(KeyboardManagerToolBar)

            'container per le window
            Dim DivWindow As Web.UI.HtmlControls.HtmlGenericControl
            DivWindow = New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' Container4 and Container5 get client IDs <ClientID>_Container4 and _Container5,
            ' which match the targets given to the lot search popup.
            DivWindow.ID = "Container4"
            Me.Controls.Add(DivWindow)
            DivWindow = New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivWindow.ID = "Container5"
            Me.Controls.Add(DivWindow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#End Region

End Class
