' Builds the window for adding or editing one phase of a production order out of server-side
' WebControls, and checks the values that window posts back. GeneraWindowFaseProduzione_Tabella
' loads the order row, the phase being edited (chiavefase) and the phase master record
' (codicefase). It then adds the header from GeneraWindowFaseProduzione_Tabella_Intestazione and
' builds the parameter grid. Each field takes the posted value first, then the stored phase, then
' an order-level default. Every client action (changing the phase code, recalculating the end
' date, confirming) re-posts all current field values through AjaxExecute, so a rebuilt window
' keeps the user's edits. ControllaDatiModificaFase returns the message key of the first failed
' check, and every method logs its errors through Utility.LogRecord instead of rethrowing them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Drawing
Imports System.Data
Imports System.Data.Odbc
Imports System.Math
Imports System.Data.SqlClient
Imports TelnoVan.TelnoVan

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Strutture"

    'Struttura contenente i campi di Login
    'Utility standard
    'Lingua caricata
    'Variabile di PWKernel.FunzioniOrdiniProduzione
    'Variabile di PWKernel.FunzioniAnagrafiche
    'Numeri di decimali da utilizzare nella visualizzazione

#End Region

#Region "Dichiarazioni di funzioni"

#Region "WorkInProgress"

#Region "Window/Tool per aggiungi/modifica fase di produzione"

    ''' <summary>
    ''' Genera la tabella di parametri della fase di produzione
    ''' </summary>
    ''' <param name="Window">Finestra nella quale inserire i controlli</param>
    Private Sub GeneraWindowFaseProduzione_Tabella(ByRef Window As WebWindow.WebWindow)
        ' One ODBC connection on the company database serves every lookup in this method. It is
        ' closed at the end of the With block on success, and again in Finally if an exception
        ' leaves it open.
        Dim Connessione As New OdbcConnection
        Try
            With Connessione
                .ConnectionString = Login.DBAziendaString
                .Open()
                'Recupero riga ordine di produzione
                Dim RigaOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, CInt(Request.Item("chiaveordine")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Note)
                ' An order row with a non-positive key stops the build before anything is added to
                ' Window. The message key only reaches the Catch, which logs it, so the window
                ' stays empty.
                If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                'Recupero fase di produzione (se modificafaseproduzione)
                Dim FaseProduzione As New PWKernel.FunzioniOrdiniProduzione.FasediProduzione
                ' A non-blank chiavefase means an existing phase is being edited. Every later
                ' FaseProduzione.Chiave > 0 test relies on this load to tell editing from adding,
                ' and a key that loads no phase stops the build like the order check above.
                If Not Request.Item("chiavefase") Is Nothing AndAlso Request.Item("chiavefase").Trim <> "" Then
                    FaseProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione, CInt(Request.Item("chiavefase")))
                    If FaseProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")
                End If
                'Recupero anagrafica di fase di produzione (se aggiungifaseproduzione)
                Dim AnagraficaFase As New PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
                ' codicefase is posted when adding, and again each time the phase-code lookup
                ' changes. The master record is used below only as the last default for the
                ' instructions field. An unknown code stops the build, with the code appended to
                ' the message key.
                If Not Request.Item("codicefase") Is Nothing AndAlso Request.Item("codicefase").Trim <> "" Then
                    AnagraficaFase = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(Connessione, Request.Item("codicefase"))
                    If AnagraficaFase.Codice Is Nothing OrElse AnagraficaFase.Codice.Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & Request.Item("codicefase"))
                End If

                ' The header goes into Window before the grid, and the grid is attached only at
                ' its very end. An exception while building the grid therefore leaves just the
                ' header in the window.
                GeneraWindowFaseProduzione_Tabella_Intestazione(Window, RigaOrdine)

                'Tabella
                Dim Tabella As New Table
                With Tabella
                    .CssClass = "InTable"
                    .Width = Unit.Percentage(100)
                    .CellPadding = 1
                    .CellSpacing = 0

                    'Url di AjaxExecute
                    Dim UrlIns As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
                    UrlIns &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
                    UrlIns &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("azione"))
                    UrlIns &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiaveordine"))
                    UrlIns &= "&chiavefase=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("chiavefase"))
                    'Contenitore di destinazione di AjaxExecute
                    Dim Contenitore As String = System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2"))
                    ' The phase code can only be chosen when adding, so only then does the post
                    ' carry the hidden value of the RicercaCodiceFase lookup.
                    If Not Request.Item("azione") Is Nothing AndAlso Request.Item("azione").Trim = "aggiungifaseproduzione" Then
                        'Codice fase
                        UrlIns &= "&codicefase='+encodeURIComponent($('" & Me.ClientID & "_RicercaCodiceFase_Hidden').value)+'"
                    End If
                    'Sequenza
                    UrlIns &= "&sequenza='+encodeURIComponent($('" & Me.ClientID & "_TextSequenza').value)+'"
                    ' Element ids are written as ClientID, an underscore and the control or lookup
                    ' name. Renaming a control ID or lookup name further down must be mirrored in
                    ' these fragments, or the handler will not find the element.
                    UrlIns &= "&impiantoprevisto='+encodeURIComponent($('" & Me.ClientID & "_RicercaImpiantoPrevisto_Hidden').value)+'"
                    'Operazione esterna e soggetta a rilevazione
                    UrlIns &= "&operazioneesterna='+encodeURIComponent($('" & Me.ClientID & "_CheckOperazioneEsterna').checked)+'"
                    ' Checkbox states travel as the JavaScript words true or false, which
                    ' Boolean.Parse reads back when the window is rebuilt.
                    UrlIns &= "&soggettarilevazione='+encodeURIComponent($('" & Me.ClientID & "_CheckSoggettaRilevazione').checked)+'"
                    'Magazzini di prelievo e versamento
                    UrlIns &= "&magazzinoprelievo='+encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzinoPrelievo_Hidden').value)+'"
                    UrlIns &= "&magazzinoversamento='+encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzinoVersamento_Hidden').value)+'"
                    'Quantita
                    UrlIns &= "&quantita='+encodeURIComponent($('" & Me.ClientID & "_TextQuantita').value)+'"
                    'Inizio e fine fase
                    UrlIns &= "&datainizio='+PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Giorno').value, 2)+'"
                    ' Each date is sent as year, month and day, left-padded to 4, 2 and 2 digits
                    ' and joined into an eight-digit yyyymmdd string. The end-date recalculation
                    ' below converts that string to Integer, and ControllaDatiModificaFase
                    ' compares two of them as integers.
                    UrlIns &= "&datafine='+PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Giorno').value, 2)+'"
                    ' Instructions are always posted, so on a rebuild the request holds whatever
                    ' the text box contained, even when that text is blank.
                    UrlIns &= "&istruzioni='+ encodeURIComponent($('" & Me.ClientID & "_TextIstruzioni').value) +'"
                    ' UrlIns is complete here and is handed to GeneraUrl. The phase-code lookup,
                    ' the refresh button and the confirm button all reuse this same string,
                    ' differing only in the confermato value they append.
                    GeneraUrl(UrlIns, True, True, False)

                    Dim w As New TableRow
                    w.CssClass = "HeaderRow"
                    Dim wc As New TableHeaderCell
                    wc.ColumnSpan = 12
                    wc.Width = Unit.Percentage(100)
                    wc.Text = "Parametri della fase"
                    w.Cells.Add(wc)
                    .Rows.Add(w)
                    Dim c As TableCell
                    Dim x As PopUpRicerca.PopupRicerca
                    If Not Request.Item("azione") Is Nothing AndAlso Request.Item("azione").Trim = "aggiungifaseproduzione" Then
                        w = New TableRow
                        'Codice fase (se aggiungifaseproduzione)
                        c = New TableCell
                        c.Width = Unit.Percentage(20)
                        c.CssClass = "BlueCell"
                        If Language.ContainsKey("codicefase") Then
                            c.Text = Language.Item("codicefase")
                        Else
                            c.Text = "codicefase"
                        End If
                        w.Cells.Add(c)
                        c = New TableCell
                        c.ColumnSpan = 3
                        ' Every lookup and date selector in the grid uses the same _Container4 and
                        ' _Container5 targets, both derived from ClientID.
                        x = New PopUpRicerca.PopupRicerca(Login, "RicercaCodiceFase", "an_prz_fasi", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False)
                        x.Width = Unit.Percentage(90)
                        x.HighLight = True
                        ' A posted code is shown again after a rebuild. In edit mode this row is
                        ' not rendered at all.
                        If Not Request.Item("codicefase") Is Nothing AndAlso Request.Item("codicefase").Trim <> "" Then
                            x.Value = Request.Item("codicefase")
                        End If
                        ' Picking a code disables the window's key lists and re-posts the whole
                        ' form without confermato. The window is then rebuilt around the new
                        ' master record, while every other field keeps what the user typed.
                        x.OnChangeValue = "DeActivateActionKeyList('windowfaseproduzione');DeActivateFunctionKeyList('toolwindowfaseproduzione');AjaxExecute('" & UrlIns & "','" & Contenitore & "','POST','windowfaseproduzione');"
                        c.Controls.Add(x)
                        w.Cells.Add(c)
                        .Rows.Add(w)
                    End If
                    'Operazione esterna
                    Dim chk As HtmlInputCheckBox
                    w = New TableRow
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("operazioneesterna") Then
                        c.Text = Language.Item("operazioneesterna")
                    Else
                        c.Text = "operazioneesterna"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    chk = New HtmlInputCheckBox
                    chk.ID = "CheckOperazioneEsterna"
                    ' The posted state comes first so a rebuild keeps what the user ticked, and
                    ' the stored phase applies only when editing; with neither, the box stays
                    ' unchecked. Boolean.Parse throws on text other than true or false, and that
                    ' exception ends the build.
                    If Not Request.Item("operazioneesterna") Is Nothing AndAlso Request.Item("operazioneesterna").Trim <> "" Then
                        'Se jn param operazioneesterna allora settare il valore in fase di cambio
                        chk.Checked = Boolean.Parse(Request.Item("operazioneesterna"))
                    ElseIf FaseProduzione.Chiave > 0 Then
                        'Se jn chiavefase allora settare trovato in db
                        chk.Checked = FaseProduzione.OperazioneEsterna
                    End If
                    c.Controls.Add(chk)
                    w.Cells.Add(c)
                    'Soggetta a rilevazione
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("soggettarilevazione") Then
                        c.Text = Language.Item("soggettarilevazione")
                    Else
                        c.Text = "soggettarilevazione"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    chk = New HtmlInputCheckBox
                    chk.ID = "CheckSoggettaRilevazione"
                    ' Same order of sources as the external-operation box: posted value, then the
                    ' stored phase when editing, else unchecked.
                    If Not Request.Item("soggettarilevazione") Is Nothing AndAlso Request.Item("soggettarilevazione").Trim <> "" Then
                        'Se jn param soggettarilevazione allora settare il valore in fase di cambio
                        chk.Checked = Boolean.Parse(Request.Item("soggettarilevazione"))
                    ElseIf FaseProduzione.Chiave > 0 Then
                        'Se jn chiavefase allora settare trovato in db
                        chk.Checked = FaseProduzione.SoggettaRilevazione
                    End If
                    c.Controls.Add(chk)
                    w.Cells.Add(c)
                    .Rows.Add(w)
                    'Magazzino prelievo
                    w = New TableRow
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("magazzinoprelievo") Then
                        c.Text = Language.Item("magazzinoprelievo")
                    Else
                        c.Text = "magazzinoprelievo"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    x = New PopUpRicerca.PopupRicerca(Login, "RicercaMagazzinoPrelievo", "an_magazzini", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False)
                    x.Width = Unit.Percentage(80)
                    ' Both store lookups carry the same TIPOMAGAZZINO filter, so picking and
                    ' depositing offer the same list of stores.
                    x.Filter = "TIPOMAGAZZINO='INT'"
                    ' A posted store wins, then the stored phase when editing. For a new phase
                    ' with nothing posted, the lookup starts empty.
                    If Not Request.Item("magazzinoprelievo") Is Nothing AndAlso Request.Item("magazzinoprelievo").Trim <> "" Then
                        'Se jn param magazzinoprelievo allora settare il valore in fase di cambio
                        x.Value = Request.Item("magazzinoprelievo")
                    ElseIf FaseProduzione.Chiave > 0 Then
                        'Se jn chiavefase allora settare trovato in db
                        x.Value = FaseProduzione.MagazzinoPrelievo
                    End If
                    c.Controls.Add(x)
                    w.Cells.Add(c)
                    'Magazzino versamento
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("magazzinoversamento") Then
                        c.Text = Language.Item("magazzinoversamento")
                    Else
                        c.Text = "magazzinoversamento"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    x = New PopUpRicerca.PopupRicerca(Login, "RicercaMagazzinoVersamento", "an_magazzini", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False)
                    x.Width = Unit.Percentage(80)
                    x.Filter = "TIPOMAGAZZINO='INT'"
                    If Not Request.Item("magazzinoversamento") Is Nothing AndAlso Request.Item("magazzinoversamento").Trim <> "" Then
                        'Se jn param magazzinoversamento allora settare il valore in fase di cambio
                        x.Value = Request.Item("magazzinoversamento")
                    ElseIf FaseProduzione.Chiave > 0 Then
                        'Se jn chiavefase allora settare trovato in db
                        x.Value = FaseProduzione.MagazzinoVersamento
                    End If
                    c.Controls.Add(x)
                    w.Cells.Add(c)
                    .Rows.Add(w)
                    'Centro di lavoro
                    w = New TableRow
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("impiantoprevisto") Then
                        c.Text = Language.Item("impiantoprevisto")
                    Else
                        c.Text = "impiantoprevisto"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    x = New PopUpRicerca.PopupRicerca(Login, "RicercaImpiantoPrevisto", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False)
                    x.Width = Unit.Percentage(80)
                    x.CodeField = "CODICE"
                    x.DescriptionField = "DESCRIZIONE"
                    ' The order's production line is matched as a substring, and single quotes are
                    ' doubled so the value stays inside the SQL literal. A line that is Nothing
                    ' becomes empty through & "", giving LIKE'%%', which matches every row whose
                    ' LINEAPRODUZIONE is not null.
                    x.Filter = "LINEAPRODUZIONE LIKE'%" & (RigaOrdine.LineaProduzione & "").Replace("'", "''") & "%'"
                    ' Unlike the other lookups, the stored work centre is used whenever it is
                    ' non-blank, with no test of the phase key.
                    If Not Request.Item("impiantoprevisto") Is Nothing AndAlso Request.Item("impiantoprevisto").Trim <> "" Then
                        'Se jn param impiantoprevisto allora settare il valore in fase di cambio
                        x.Value = Request.Item("impiantoprevisto")
                    ElseIf Not FaseProduzione.CentroDiLavoroPrevisto Is Nothing AndAlso FaseProduzione.CentroDiLavoroPrevisto.Trim <> "" Then
                        'Se jn chiavefase allora settare trovato in db
                        x.Value = FaseProduzione.CentroDiLavoroPrevisto
                    End If
                    c.Controls.Add(x)
                    w.Cells.Add(c)
                    'Quantita
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("quantita") Then
                        c.Text = Language.Item("quantita")
                    Else
                        c.Text = "quantita"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    Dim y As New TextBox
                    y.ID = "TextQuantita"
                    y.CssClass = "InputRedRight"
                    y.Width = Unit.Percentage(80)
                    ' The onkeyup check runs only in the browser. Server code that parses the
                    ' quantity still has to cope with any text.
                    y.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                    ' Quantity comes from the posted text, then the stored phase, then the whole
                    ' order quantity for a new phase. Stored values are formatted with
                    ' NumeroDecimali places: with 2 places, 1234.5 shows as 1,234.50 under an
                    ' English culture, and that group separator travels back in later posts.
                    If Not Request.Item("quantita") Is Nothing AndAlso Request.Item("quantita").Trim <> "" Then
                        'Se jn param quantita allora settare il valore in fase di cambio
                        y.Text = Request.Item("quantita")
                    ElseIf FaseProduzione.Chiave > 0 Then
                        'Se jn chiavefase allora settare trovato in db
                        y.Text = FaseProduzione.Quantita.ToString("N" & NumeroDecimali)
                    Else
                        'se ne chiavefase ne param quantita allora prendere quella in dt_ordini_produzione.Quantita
                        y.Text = RigaOrdine.Quantita.ToString("N" & NumeroDecimali)
                    End If
                    c.Controls.Add(y)
                    w.Cells.Add(c)
                    .Rows.Add(w)
                    'Data inizio
                    w = New TableRow
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("datainizio") Then
                        c.Text = Language.Item("datainizio")
                    Else
                        c.Text = "datainizio"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    Dim SelDataInizio As New SelezionaData.SelezionaData(Login, "SelDataInizio", Me.ClientID & "_Container5")
                    SelDataInizio.Width = Unit.Percentage(80)
                    SelDataInizio.HighLight = True
                    ' Start date comes from the posted value, then the phase's progress start,
                    ' then its planned start, then the order's planned production start. The & ""
                    ' turns a missing value into an empty string before the check, and when no
                    ' source is valid the selector is not parsed into at all.
                    If Utility.IsDate(Request.Item("datainizio") & "") Then
                        'Se jn param datainizio allora settare il valore in fase di cambio
                        SelDataInizio.Parse(Request.Item("datainizio"))
                    ElseIf Utility.IsDate(FaseProduzione.DataInizioProgr & "") Then
                        'Se ci sono cicli allora settare la data del primo ciclo in dt_ordini_produzione_fasi.DataInizioProgr
                        SelDataInizio.Parse(FaseProduzione.DataInizioProgr)
                    ElseIf Utility.IsDate(FaseProduzione.DataInizioPrevista & "") Then
                        'ElseIf trovata chiavefase allora settare il dt_ordini_produzione_fasi.DataInizioPrevista
                        SelDataInizio.Parse(FaseProduzione.DataInizioPrevista)
                    ElseIf Utility.IsDate(RigaOrdine.DataInizioProdPrevista & "") Then
                        'Else prendere dt_ordini_produzione.DataInizioProdPrevista
                        SelDataInizio.Parse(RigaOrdine.DataInizioProdPrevista)
                    End If
                    c.Controls.Add(SelDataInizio)
                    ' The recalculation button appears only when editing, because the
                    ' recalculation below reads the product and phase codes from the loaded phase.
                    ' It posts the form with confermato=ricalcoladatafine.
                    If FaseProduzione.Chiave > 0 Then
                        Dim btnRefresh As New HtmlInputButton
                        btnRefresh.Attributes.Add("class", "ButtonRefresh")
                        If Language.ContainsKey("ricalcoladatafine") Then
                            btnRefresh.Attributes.Add("title", Language.Item("ricalcoladatafine"))
                        Else
                            btnRefresh.Attributes.Add("title", "ricalcoladatafine")
                        End If
                        btnRefresh.Attributes.Add("onclick", "DeActivateActionKeyList('windowfaseproduzione');DeActivateFunctionKeyList('toolwindowfaseproduzione');AjaxExecute('" & UrlIns & "&confermato=ricalcoladatafine','" & Contenitore & "','POST','windowfaseproduzione');")

                        c.Controls.Add(btnRefresh)

                    End If

                    w.Cells.Add(c)
                    'Data fine
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("datafine") Then
                        c.Text = Language.Item("datafine")
                    Else
                        c.Text = "datafine"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    Dim SelDataFine As New SelezionaData.SelezionaData(Login, "SelDataFine", Me.ClientID & "_Container5")
                    SelDataFine.Width = Unit.Percentage(80)
                    SelDataFine.HighLight = True
                    'Calcola e inserisci la data fine se necessario
                    If Request.Item("confermato") IsNot Nothing AndAlso Request.Item("confermato").ToString.Trim = "ricalcoladatafine" AndAlso Utility.IsDate(Request.Item("datainizio")) Then
                        Dim DataInizio As Integer = CInt(Request.Item("datainizio"))
                        Dim DataFine As Integer = 0
                        ' Quantitaloc ends up as the posted quantity when one is sent, else the
                        ' stored phase quantity. Decimal.Parse uses the current culture and
                        ' accepts group separators, so a value formatted with N above parses back,
                        ' while non-numeric text throws and ends the build.
                        Dim Quantitaloc As Decimal = FaseProduzione.Quantita
                        If Not Request.Item("quantita") Is Nothing AndAlso Request.Item("quantita").Trim <> "" Then
                            Quantitaloc = Decimal.Parse(Request.Item("quantita") & "")
                        Else
                            Quantitaloc = FaseProduzione.Quantita
                        End If

                        ' DataFine starts at 0 and reaches SelDataFine only after the calculation
                        ' returns True. A False result stops the build with its own message key.
                        If Not FunzioniOrdiniProduzione.CalcolaDataInizioFineFaseProdDaDataInizio(Connessione, Nothing, FaseProduzione.CodiceProdotto, Quantitaloc, FaseProduzione.CodiceFase, DataInizio, DataFine) Then Throw New Exception("er_CalcolaDataInizioFineFaseProdDaDataInizio")
                        SelDataFine.Parse(DataFine)
                    ElseIf Utility.IsDate(Request.Item("datafine") & "") Then
                        'Se jn param datafine allora settare il valore in fase di cambio

                        SelDataFine.Parse(Request.Item("datafine"))
                    ElseIf Utility.IsDate(FaseProduzione.DataFineProgr & "") Then
                        'Se jn chiavefase Then settare la data dell'ultimo ciclo in dt_ordini_produzione_fasi.DataFineProgr
                        SelDataFine.Parse(FaseProduzione.DataFineProgr)
                    ElseIf Utility.IsDate(FaseProduzione.DataFinePrevista & "") Then
                        'Elseif Trovata chiavefase allora settare il dt_ordini_produzione_fasi.DataFinePrevista
                        SelDataFine.Parse(FaseProduzione.DataFinePrevista)
                    ElseIf Utility.IsDate(RigaOrdine.DataInizioProdPrevista & "") Then
                        'Else prendere dt_ordini_produzione.DataInizioProdPrevista
                        SelDataFine.Parse(RigaOrdine.DataInizioProdPrevista)
                    End If
                    ' The end-date fallbacks mirror the start-date chain, except the last one,
                    ' which also uses the order's planned start date. So for a new phase with
                    ' nothing posted, both selectors show the same day.
                    c.Controls.Add(SelDataFine)
                    w.Cells.Add(c)
                    .Rows.Add(w)
                    'Sequenza
                    w = New TableRow
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("sequenza") Then
                        c.Text = Language.Item("sequenza")
                    Else
                        c.Text = "sequenza"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    y = New TextBox
                    y.ID = "TextSequenza"
                    y.Width = Unit.Percentage(80)
                    y.CssClass = "InputRedRight"
                    y.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                    ' Sequence comes from the posted text, then the stored phase when editing,
                    ' else a value computed from the order's existing phases.
                    If Not Request.Item("sequenza") Is Nothing AndAlso Request.Item("sequenza").Trim <> "" Then
                        'Se jn param sequenza allora settare il valore in fase di cambio
                        y.Text = Request.Item("sequenza")
                    ElseIf FaseProduzione.Chiave > 0 Then
                        'Se jn chiavefase allora settare trovato in db
                        y.Text = FaseProduzione.Sequenza
                    Else
                        'se ne chiavefase ne param sequenza allora esegui select del massimo valore in dt_ordini_produzione_fasi.Sequenza + 10
                        Dim Sequenza As Integer = 0
                        ' For a new phase the default sequence is the current maximum minus 1,
                        ' plus 10. With phases up to 30 the field shows 39. With no phases
                        ' MAX returns NULL, so the field shows 10. The DBNull branch is
                        ' skipped only if the scalar comes back as DBNull.
                        Dim SqlStr As String = "SELECT MAX(SEQUENZA) FROM dt_ordprz_fasi WHERE CHIAVEORDINE=" & RigaOrdine.Chiave
                        ' RigaOrdine.Chiave is known to be positive here because the check after
                        ' loading the order would otherwise have stopped the build.
                        Dim MaxSequenza As New OdbcCommand(SqlStr, Connessione)
                        Dim Dr As Object = MaxSequenza.ExecuteScalar
                        If Dr IsNot DBNull.Value Then
                            Sequenza = Integer.Parse(Dr)
                            'diminuisco la sequenza dell'oggetto in modo da isolare l'eventuale primo ciclo, ovvero gli do la sequenza 10 di default
                            Sequenza -= 1
                        End If
                        y.Text = Sequenza + 10
                    End If
                    c.Controls.Add(y)
                    w.Cells.Add(c)
                    'Istruzioni
                    c = New TableCell
                    c.Width = Unit.Percentage(20)
                    c.CssClass = "BlueCell"
                    If Language.ContainsKey("istruzioni") Then
                        c.Text = Language.Item("istruzioni")
                    Else
                        c.Text = "istruzioni"
                    End If
                    w.Cells.Add(c)
                    c = New TableCell
                    c.Width = Unit.Percentage(30)
                    y = New TextBox
                    y.ID = "TextIstruzioni"
                    y.Width = Unit.Percentage(80)
                    y.CssClass = "InputWhite"
                    ' MaxLength limits typing in the browser only. A rebuilt window trims the
                    ' posted text but does not shorten it.
                    y.MaxLength = 50
                    If Not Request.Item("istruzioni") Is Nothing AndAlso Request.Item("istruzioni").Trim <> "" Then
                        'Se jn param istruzioni allora settare il valore in fase di cambio
                        y.Text = Request.Item("istruzioni").Trim
                    ElseIf FaseProduzione.Chiave > 0 Then
                        'Se jn chiavefase allora settare trovato in db
                        y.Text = (FaseProduzione.Istruzioni & "").Trim
                    ElseIf Not AnagraficaFase.Codice Is Nothing AndAlso AnagraficaFase.Codice.Trim <> "" Then
                        ' The master record's NomePrgPrz fills the instructions only when nothing
                        ' was posted and no phase is being edited. Since every post carries the
                        ' current text box value, a code change refills the box only if it was
                        ' left blank.
                        y.Text = (AnagraficaFase.NomePrgPrz & "").Trim
                    End If
                    c.Controls.Add(y)
                    w.Cells.Add(c)
                    .Rows.Add(w)
                    w = New TableRow
                    c = New TableCell
                    c.ColumnSpan = 4
                    c.HorizontalAlign = HorizontalAlign.Right
                    ' A blank spacer row separates the fields from the confirm button.
                    c.Text &= "&nbsp;"
                    w.Cells.Add(c)
                    .Rows.Add(w)
                    w = New TableRow
                    c = New TableCell
                    c.ColumnSpan = 4
                    c.HorizontalAlign = HorizontalAlign.Right
                    Dim bConferma As New HtmlInputButton
                    bConferma.ID = "ButtonConferma"
                    bConferma.Attributes.Add("class", "ButtonBlue")
                    ' Confirm posts the same set of fields as every other action in this window,
                    ' marked with confermato=true.
                    bConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowfaseproduzione');DeActivateFunctionKeyList('toolwindowfaseproduzione');AjaxExecute('" & UrlIns & "&confermato=true','" & Contenitore & "','POST','windowfaseproduzione');")
                    If Language.ContainsKey("conferma") Then
                        bConferma.Value = Language.Item("conferma")
                    Else
                        bConferma.Value = "conferma"
                    End If
                    c.Controls.Add(bConferma)
                    w.Cells.Add(c)
                    .Rows.Add(w)

                    ' The grid becomes visible only here, after every field has been built without
                    ' error.
                    Window.Controls.Add(Tabella)
                End With
                .Close()
            End With
        Catch ex As Exception
            ' Exceptions are logged with the current user and swallowed, so the caller gets no
            ' signal beyond whatever was already added to Window.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Genera la tabella di intestazione della fase di produzione
    ''' </summary>
    ''' <param name="Window">Tabella dove inserire la tabella</param>
    ''' <param name="Ordine">Riga dell'ordine</param>
    Private Sub GeneraWindowFaseProduzione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        ' Builds a single row with three cells: the user's icon, an explanation for the current
        ' azione, and the order number with its quantity.
        Try
            Dim Tabella As New Table
            With Tabella
                .CssClass = "WhiteTable"
                .Width = Unit.Percentage(100)
                .CellPadding = 3
                .CellSpacing = 3

                Dim w As New TableRow
                Dim wc As New TableCell
                'Immagine
                wc.Width = Unit.Pixel(60)
                Dim imgdiv As New HtmlGenericControl("DIV")
                ' The icon's CSS class is IconDiv followed by Login.Icona, so the icon depends on
                ' the logged-in user.
                imgdiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
                wc.Controls.Add(imgdiv)
                w.Cells.Add(wc)
                'Spiegazione azione
                wc = New TableCell
                ' Only the modify and add azione values get text, each looked up in Language with
                ' the key itself as fallback. Any other value leaves the middle cell empty.
                If Not Request.Item("azione") Is Nothing AndAlso Request.Item("azione").Trim = "modificafaseproduzione" Then
                    If Language.ContainsKey("spiegazionemodificafase") Then
                        wc.Text = Language.Item("spiegazionemodificafase")
                    Else
                        wc.Text = "spiegazionemodificafase"
                    End If
                ElseIf Not Request.Item("azione") Is Nothing AndAlso Request.Item("azione").Trim = "aggiungifaseproduzione" Then
                    If Language.ContainsKey("spiegazioneaggiungifase") Then
                        wc.Text = Language.Item("spiegazioneaggiungifase")
                    Else
                        wc.Text = "spiegazioneaggiungifase"
                    End If
                End If
                w.Cells.Add(wc)
                'Ordine di produzione
                wc = New TableCell
                wc.CssClass = "BlueCell"
                ' Number and quantity are wrapped in font tags inside Text, which the cell renders
                ' as markup rather than plain text.
                wc.Text = " Ord. " & "<font color=#000>" & Ordine.NumeroOrdine & "</font> "
                If Language.ContainsKey("qta") Then
                    wc.Text &= Language.Item("qta")
                Else
                    wc.Text &= "qta"
                End If
                ' N0 rounds away the decimals, so an order quantity of 12.6 shows as 13, unlike
                ' the grid, which uses NumeroDecimali places.
                wc.Text &= ": " & "<font color=#000>" & Ordine.Quantita.ToString("N0") & "</font>"
                w.Cells.Add(wc)

                .Rows.Add(w)

                Window.Controls.Add(Tabella)
            End With
        Catch ex As Exception
            ' Errors are only logged. The caller still goes on to build the parameter grid below
            ' whatever part of the header was added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Effettua il controllo dei dati inseriti durante l'aggiunta o la modifica di una fase
    ''' </summary>
    Private Function ControllaDatiModificaFase() As String
        ' Checks run in a fixed order and the first failure returns its message key. When every
        ' check passes, the function returns an empty string.
        Try
            'Controllo che non sia vuota la quantita'
            If Request.Item("quantita") Is Nothing OrElse Request.Item("quantita").Trim = "" OrElse Decimal.Parse(Request.Item("quantita") & "") <= 0 Then
                Return "at_quantitanonvalida"
            End If
            'Controllo date
            If Not Utility.IsDate(Request.Item("datainizio")) Then
                Return "at_datainizio"
            ElseIf Not Utility.IsDate(Request.Item("datafine")) Then
                Return "at_datafine"
            ElseIf Integer.Parse(Request.Item("datainizio")) > Integer.Parse(Request.Item("datafine")) Then
                Return "at_datainizio"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, such as an unparsable quantity or date, yields this er_ key instead
            ' of one of the at_ keys above.
            Return "er_ControllaDatiModificaFase"
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
