' Builds a window that lists sales invoices eligible for a virtual stamp, so the user can tick
' invoices and post their keys back. It also runs two expense-reapportioning operations inside
' transactions. The table routine opens one ODBC connection and resolves a comma-separated list of
' invoice keys from the request, choosing how by the "azione" parameter. It passes that connection
' and list to the body builder, which filters each invoice and adds a row with a checkbox. The
' header and footer are built on their own; the footer's button re-posts every form field, the
' ticked keys and confirmation flags through an Ajax call. The reapportioning routines each open
' their own connection and transaction, commit on success, roll back on failure, and navigate with
' an ok_ or er_ message code.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports System.Web
Imports System.IO

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    '---------------------------------------------------------------------------------
    'Routine per generare la lista delle fatture in cui cliccare sul bollo virtuale
    '---------------------------------------------------------------------------------
    Private Sub GeneraWindowAppBolloVirt_Tabella(ByRef Window As WebWindow.WebWindow)
        ' Created outside the Try so the Finally block can check its state even when opening
        ' fails.
        Dim DBData As New OdbcConnection

        Try
            ' This one connection serves every key lookup below and is also handed to the body
            ' builder; it is closed before Catch or in Finally.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Called before the scroll table is added, so whatever it puts into Window comes
            ' before the table in Controls order.
            GeneraWindowAppBolloVirt_Tabella_Intestazione(Window)

            ' The table is added to the window before its header, body and footer are assigned at
            ' the end; if a lookup throws first, the Catch only logs and the table stays without
            ' those parts.
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "TabellaAppBolloVirt", 250, True, Window.Width, True, True)
            Window.Controls.Add(ScrollTable)

            ' Collects keys as text such as "12,15,20"; if no action branch matches, it stays
            ' empty and the body table gets no rows.
            Dim ListaChiaviFatt As String = ""
            ' Starts False, but each branch that uses it sets it to True first, so excluding
            ' already-transferred invoices is the default unless "escludigiatrasferite" says
            ' otherwise.
            Dim ExcludeIsInSede As Boolean = False
            Dim MyQuery As String = ""
            Dim MyCommand As OdbcCommand = Nothing
            Dim DataAdapter As OdbcDataAdapter = Nothing
            Dim MyDataTable As DataTable = Nothing
            Dim MyEnumerator As IEnumerator = Nothing

            ' Request values may be Nothing, so each is coalesced to "" before Trim; the action
            ' decides where the invoice keys come from.
            If If(Request("azione"), "").Trim() = "fattelettronicadaa" Then
                'richiesta lista chiavi fattura per file elettronici xml (dt_fatven_head.daainviare = 1  ordinati per chiave)
                ExcludeIsInSede = True
                ' Boolean.Parse accepts only "True"/"False" (case-insensitive); any other text
                ' throws FormatException, which the Catch only logs.
                If If(Request("escludigiatrasferite"), "").Trim() <> "" Then ExcludeIsInSede = Boolean.Parse(Request("escludigiatrasferite"))
                Dim ElencoChiaviFatt As ArrayList = FunzioniFattureVendita.RecuperaChiaviDaDate(DBData, Request("datafatturada"), Request("datafatturaa"), ExcludeIsInSede, False)
                ' A Nothing result is treated as a failed lookup, and the error code carries both
                ' requested dates.
                If (ElencoChiaviFatt Is Nothing) Then Throw New Exception("er_RecuperaChiaviDaDate_" & Request("datafatturada") & "_" & Request("datafatturaa"))
                For Each ChiaveFatt As Integer In ElencoChiaviFatt
                    If ChiaveFatt > 0 Then ListaChiaviFatt &= ChiaveFatt & ","
                Next
                ListaChiaviFatt = ListaChiaviFatt.TrimEnd(",")

            ElseIf If(Request("azione"), "").Trim() = "fattelettronica" OrElse If(Request("azione"), "").Trim() = "transfercontabilita" Then
                'richiesta lista chiavi fattura per file elettronici xml e transfers in contabilita
                ListaChiaviFatt = If(Request("listachiavifatt"), "").Trim()

            ElseIf If(Request("azione"), "").Trim() = "transfercontabilitadaa" Then
                'richiesta lista chiavi fattura per transfers in contabilita (dt_fatven_head.sentcontabilita = 0 SE SESCLUDIGIATRASFERITE E' 1, ordinati per datafattura crescente)
                ExcludeIsInSede = True
                Dim DataDa As Integer = 0
                Dim DataA As Integer = 0
                Dim Codice As String = ""
                Dim Causale As String = ""
                Dim RegistroIva As String = ""
                ' Dates are kept as yyyyMMdd integers, as the ParseExact in the body builder also
                ' expects, so numeric comparison follows date order; a bound left at 0 is not
                ' added to the query.
                If Utility.IsDate(If(Request("datafatturada"), "")) Then DataDa = Integer.Parse(Request("datafatturada"))
                If Utility.IsDate(If(Request("datafatturaa"), "")) Then DataA = Integer.Parse(Request("datafatturaa"))
                If If(Request("codice"), "").Trim() <> "" Then Codice = If(Request("codice"), "").Trim()
                If If(Request("causale"), "").Trim() <> "" Then Causale = If(Request("causale"), "").Trim()
                If If(Request("registroiva"), "").Trim() <> "" Then RegistroIva = If(Request("registroiva"), "").Trim()
                If If(Request("escludigiatrasferite"), "").Trim() <> "" Then ExcludeIsInSede = Boolean.Parse(Request("escludigiatrasferite"))
                ' -1 stands for "no sale causal type" and is what is passed on when no causale was
                ' requested.
                Dim TipoCausale As FunzioniAnagrafiche.TipoCausaleVendita = -1
                Dim CausaleVendita As New FunzioniAnagrafiche.CausaleVendita
                If If(Causale, "").Trim() <> "" Then
                    CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, If(Causale, "").Trim())
                    ' An empty Codice in the returned structure means the causale was not found.
                    If If(CausaleVendita.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & If(Causale, "").Trim())
                    TipoCausale = CausaleVendita.TipoCausale
                End If

                Dim ListaCausaliTrasferibili As String = FunzioniContabilita.RecuperaCausaliTrasferibili(DBData, FunzioniAnagrafiche.TipoCausale.Vendita, TipoCausale, RegistroIva)
                ' Accepts rows with no company or with the logged-in company, and only rows whose
                ' STATO is empty or null.
                MyQuery = "SELECT CHIAVE FROM dt_fatven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                MyQuery &= " AND CAUSALE IN ('" & ListaCausaliTrasferibili.Replace(",", "','") & "')"
                If DataDa > 0 Then MyQuery &= " AND DATAFATTURA >= " & DataDa
                If DataA > 0 Then MyQuery &= " AND DATAFATTURA <= " & DataA
                If If(Codice, "").Trim() <> "" Then MyQuery &= " AND NUMEROFATTURA LIKE '%" & Utility.ValidateString(Codice, MatchType.Contain) & "%'"
                If If(Causale, "").Trim() <> "" Then MyQuery &= " AND CAUSALE LIKE '" & Utility.ValidateString(Causale, MatchType.Contain) & "'"
                ' Only final invoices are taken, never pre-invoices.
                MyQuery &= " AND PREFATTURA=0"
                ' With exclusion on, only invoices not yet sent to accounting are kept.
                If ExcludeIsInSede Then MyQuery &= " AND SENTCONTABILITA=0"
                MyCommand = New OdbcCommand(MyQuery, DBData)
                DataAdapter = New OdbcDataAdapter(MyCommand)
                MyDataTable = New DataTable()
                DataAdapter.Fill(MyDataTable)
                MyEnumerator = MyDataTable.Rows.GetEnumerator()
                While MyEnumerator.MoveNext()
                    ' Rows whose CHIAVE is not positive are left out of the list.
                    If MyEnumerator.Current("CHIAVE") > 0 Then ListaChiaviFatt &= MyEnumerator.Current("CHIAVE") & ","
                End While
                ListaChiaviFatt = ListaChiaviFatt.TrimEnd(",")

            ElseIf If(Request("azione"), "").Trim() = "anteprimapdf" OrElse If(Request("azione"), "").Trim() = "archiviapdf" OrElse If(Request("azione"), "").Trim() = "archiviapdfinviamail" OrElse If(Request("azione"), "").Trim() = "stampadocumento" OrElse If(Request("azione"), "").Trim() = "inviamail" OrElse If(Request("azione"), "").Trim() = "anteprimaxml" OrElse If(Request("azione"), "").Trim() = "xmlsemplificato" Then
                'ricerca su dati della fattura (non devono essere in avanzamento)
                ListaChiaviFatt = If(Request("chiavefattura"), "").Trim()

            ElseIf If(Request("azione"), "").Trim() = "stampafattureinblocco" Then
                'richiesta lista chiavi fattura in base ai dati digitati 
                Dim ParametriQuery As New List(Of OdbcParameter)
                ' Same company and empty-STATO filter as the accounting branch.
                MyQuery = "SELECT CHIAVE FROM dt_fatven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                If If(Request("tipo"), "").Trim() = "docselezionati" Then
                    'in base a chiavi documenti selezionati
                    Dim DocSelezionati As String = If(Request("chiavifatture"), "").Trim()
                    Dim ChiaviSelezionate As New List(Of String)
                    ' Each entry is parsed as an integer and entries that fail are dropped, so
                    ' only numbers reach the IN list, e.g. "5, x,8" gives "5,8".
                    For Each ChiaveSelezionata As String In DocSelezionati.Split(","c)
                        Dim ChiaveNumerica As Integer
                        If Integer.TryParse(ChiaveSelezionata.Trim(), ChiaveNumerica) Then ChiaviSelezionate.Add(ChiaveNumerica.ToString())
                    Next
                    MyQuery &= " AND CHIAVE IN (" & String.Join(",", ChiaviSelezionate) & ")"
                    ' Checks the raw posted text, so an empty selection raises an error code
                    ' before the query runs.
                    If DocSelezionati = "" Then Throw New Exception("er_NoChiaviFatture")
                Else
                    'in base ai criteri di ricerca
                    If Utility.IsDate(If(Request("datafatturada"), "").Trim()) Then MyQuery &= " AND DATAFATTURA>=" & Request("datafatturada")
                    ' Date bounds are appended only after IsDate accepts the text.
                    If Utility.IsDate(If(Request("datafatturaa"), "").Trim()) Then MyQuery &= " AND DATAFATTURA<=" & Request("datafatturaa")
                    If Utility.IsDate(If(Request("datacompetenzada"), "").Trim()) Then MyQuery &= " AND DATACOMPETENZA>=" & Request("datacompetenzada")
                    If Utility.IsDate(If(Request("datacompetenzaa"), "").Trim()) Then MyQuery &= " AND DATACOMPETENZA<=" & Request("datacompetenzaa")
                    If If(Request("numeroda"), "").Trim() <> "" Then
                        ' Number, printed and sent filters use ? placeholders; ODBC binds them by
                        ' position, so the Add calls must stay in the same order as the
                        ' placeholders in the SQL.
                        MyQuery &= " AND NUMEROFATTURA>=?"
                        ParametriQuery.Add(New OdbcParameter("numeroda", Request("numeroda")))
                    End If
                    If If(Request("numeroa"), "").Trim() <> "" Then
                        MyQuery &= " AND NUMEROFATTURA<=?"
                        ParametriQuery.Add(New OdbcParameter("numeroa", Request("numeroa")))
                    End If
                    If If(Request("stampato"), "").Trim() <> "" Then
                        MyQuery &= " AND STAMPATO=?"
                        ParametriQuery.Add(New OdbcParameter("stampato", Request("stampato")))
                    End If
                    If If(Request("inviato"), "").Trim() <> "" Then
                        MyQuery &= " AND INVIATO=?"
                        ParametriQuery.Add(New OdbcParameter("inviato", Request("inviato")))
                    End If
                    ' The "sezione" value picks pre-invoices or final invoices; any value other
                    ' than "prefatture" means final.
                    If If(Request("sezione"), "").Trim() = "prefatture" Then MyQuery &= " AND PREFATTURA=1" Else MyQuery &= " AND PREFATTURA=0"
                End If
                ' The ordering applies to both sub-modes, so rows appear from the highest invoice
                ' number down.
                MyQuery &= " ORDER BY NUMEROFATTURA DESC" 'ordinato dal più recente al meno recente
                MyCommand = New OdbcCommand(MyQuery, DBData)
                ' The parameter list is empty in the selected-documents mode, where no
                ' placeholders are used.
                MyCommand.Parameters.AddRange(ParametriQuery.ToArray())
                DataAdapter = New OdbcDataAdapter(MyCommand)
                MyDataTable = New DataTable()
                DataAdapter.Fill(MyDataTable)
                MyEnumerator = MyDataTable.Rows.GetEnumerator()
                While MyEnumerator.MoveNext()
                    If MyEnumerator.Current("CHIAVE") > 0 Then ListaChiaviFatt &= MyEnumerator.Current("CHIAVE") & ","
                End While
            End If
            ' Normalizes the trailing comma for every branch before the list is split by the body
            ' builder.
            If If(ListaChiaviFatt, "").Trim().EndsWith(",") Then ListaChiaviFatt = If(ListaChiaviFatt, "").Trim().TrimEnd(",")

            ' The header and footer do not depend on the keys; only the body uses the connection
            ' and the key list.
            ScrollTable.Header = GeneraWindowAppBolloVirt_Tabella_Header()
            ' If the body builder fails, it logs the error and returns Nothing, which becomes the
            ' Body.
            ScrollTable.Body = GeneraWindowAppBolloVirt_Tabella_dati(DBData, ListaChiaviFatt)
            ScrollTable.Footer = GeneraWindowAppBolloVirt_Tabella_Footer()

            DBData.Close()
        Catch ex As Exception
            ' Errors are only logged; no message is shown to the user from here.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Four columns at 30/20/40/10 percent, matching the widths of the body cells so the columns
    ''' line up.
    ''' </summary>
    Private Function GeneraWindowAppBolloVirt_Tabella_Header() As Table
        Try
            Dim Table As New Table
            Table.CssClass = "HeaderTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 0
            Table.CellSpacing = 0

            Dim TR As New TableRow
            TR.CssClass = "HeaderRow"
            Dim TH As New TableHeaderCell 'TABLE HEADER CELL
            TH.HorizontalAlign = HorizontalAlign.Center
            TH.Width = Unit.Percentage(30)
            ' Labels come from the Language dictionary, and the key itself is shown when no
            ' translation exists.
            If Language.ContainsKey("num") Then TH.Text = Language("num") Else TH.Text = "num"
            TR.Cells.Add(TH)

            TH = New TableHeaderCell 'TABLE HEADER CELL
            TH.HorizontalAlign = HorizontalAlign.Center
            TH.Width = Unit.Percentage(20)
            If Language.ContainsKey("data") Then TH.Text = Language("data") Else TH.Text = "data"
            TR.Cells.Add(TH)

            TH = New TableHeaderCell 'TABLE HEADER CELL
            TH.HorizontalAlign = HorizontalAlign.Center
            TH.Width = Unit.Percentage(40)
            If Language.ContainsKey("intestatario") Then TH.Text = Language("intestatario") Else TH.Text = "intestatario"
            TR.Cells.Add(TH)

            TH = New TableHeaderCell 'TABLE HEADER CELL
            TH.HorizontalAlign = HorizontalAlign.Center
            TH.Width = Unit.Percentage(10)
            ' The last column is left blank; it sits above the checkbox column.
            TH.Text = " "
            TR.Cells.Add(TH)

            Table.Rows.Add(TR)

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returns Nothing on error, after logging it.
            Return Nothing
        End Try
    End Function

    Private Function GeneraWindowAppBolloVirt_Tabella_dati(ByRef DBdata As OdbcConnection, ByVal ListaChiaviFatt As String) As Table
        Try
            Dim Table As New Table
            ' The footer script finds the checkboxes through ClientID & "_TableBollo", so changing
            ' this ID stops the ticked keys from being collected.
            Table.ID = "TableBollo"
            Table.CssClass = "CoolGridSmall"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0

            Dim TR As TableRow = Nothing
            Dim TD As TableCell = Nothing
            Dim DescrRow As String = ""
            '--------------------------------
            Dim TestataFatt As New FunzioniFattureVendita.TestataFatturaVendita 'Testate della fattura
            Dim AnagraficaCliFatt As New FunzioniElementi.AnagraficaElementi
            Dim CheckBox As HtmlControls.HtmlInputCheckBox = Nothing

            ' RemoveEmptyEntries makes an empty list produce no rows and skips doubled commas.
            For Each ChiaveFatt As String In ListaChiaviFatt.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                ' A Chiave of 0 or less means the invoice was not found; the throw aborts the
                ' whole body, which is then returned as Nothing.
                TestataFatt = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBdata, ChiaveFatt)
                If TestataFatt.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFatt)

                ' Only invoices whose sending and e-invoicing states are both InviatoTransitato,
                ' and that have not gone to accounting, are considered.
                If TestataFatt.Inviato <> FunzioniDocumentale.StatoInvioDocumento.InviatoTransitato OrElse TestataFatt.StatoFattElettronica <> FunzioniFattureVendita.StatoFatturazioneElettronica.InviatoTransitato OrElse TestataFatt.SentContabilita Then Continue For

                '--------------------------------------------------------
                'Routine per verificare i soggetti e gli importi idonei a ricevere o bollo virtuale
                '--------------------------------------------------------
                If TestataFatt.EsenzioneIva > 0 OrElse FunzioniFattureVendita.VerificaPresenzaIvaBolloVirtInFatt(DBdata, TestataFatt.Chiave) = stResult.Presente Then
                    ' The total in company currency must be strictly greater than
                    ' ImportoFatturaMinBollo, so a total equal to it is excluded, and the invoice
                    ' must not already carry the virtual stamp.
                    If TestataFatt.TotaleValAzienda > ImportoFatturaMinBollo AndAlso TestataFatt.BolloVirtuale = False Then
                        '--------------------------------------------------------------------
                        AnagraficaCliFatt = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, TestataFatt.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.Standard, False, False, False, False, False)
                        If AnagraficaCliFatt.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFatt.IntestatarioOriginale)
                        '--------------------------------------------------------------------
                        TR = New TableRow
                        TD = New TableCell
                        TD.HorizontalAlign = HorizontalAlign.Left
                        TD.Width = Unit.Percentage(30)
                        TD.CssClass = "LinkCell"
                        ' Double-clicking opens the invoice card in a tab; the key is escaped for
                        ' JavaScript and URI-encoded when the script runs.
                        TD.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneFattureVendita&page=6&chiavefattura='+ encodeURIComponent('" & Utility.ValidateString(TestataFatt.Chiave, MatchType.Js) & "') + '&modalitascheda=visualizza", ""))
                        TD.Text = TestataFatt.NumeroFattura
                        TR.Cells.Add(TD)

                        TD = New TableCell
                        TD.HorizontalAlign = HorizontalAlign.Center
                        TD.Width = Unit.Percentage(20)
                        ' DataFattura must be in yyyyMMdd form; any other text throws and aborts
                        ' the body.
                        TD.Text = Date.ParseExact(TestataFatt.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                        TR.Cells.Add(TD)

                        TD = New TableCell
                        TD.HorizontalAlign = HorizontalAlign.Left
                        TD.CssClass = "textTruncate LinkCell"
                        TD.Width = Unit.Percentage(40)
                        TD.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice='+ encodeURIComponent('" & Utility.ValidateString(AnagraficaCliFatt.Codice, MatchType.Js) & "') + '&tipo=" & AnagraficaCliFatt.Tipo & "&modalitascheda=visualizza", ""))
                        ' The cell shows "code - RAGIONE" taken from an_enti, and the same text is
                        ' used as the tooltip for truncated names.
                        DescrRow = AnagraficaCliFatt.Codice & " - " & Utility.GetCodeValue(DBdata, "an_enti", AnagraficaCliFatt.Codice, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                        TD.Text = DescrRow
                        TD.ToolTip = DescrRow
                        TR.Cells.Add(TD)

                        TD = New TableCell
                        TD.HorizontalAlign = HorizontalAlign.Center
                        TD.Width = Unit.Percentage(10)
                        CheckBox = New HtmlControls.HtmlInputCheckBox
                        ' The ID and the kfattbollo attribute both hold the invoice key; the
                        ' footer's CheckedDataToString reads kfattbollo from the ticked boxes.
                        CheckBox.ID = TestataFatt.Chiave
                        CheckBox.Attributes.Add("kfattbollo", TestataFatt.Chiave)
                        TD.Controls.Add(CheckBox)
                        TR.Cells.Add(TD)
                        Table.Rows.Add(TR)
                    End If
                End If
            Next

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Private Function GeneraWindowAppBolloVirt_Tabella_Footer() As Table
        Try
            Dim Table As New Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)

            Dim TR As New TableRow
            Dim TD As New TableCell
            TD.CssClass = "PadCell"
            Dim TableWhite As New Table
            TableWhite.CssClass = "WhiteTable"
            TableWhite.Width = Unit.Percentage(100)
            TableWhite.CellPadding = 1
            TableWhite.CellSpacing = 5
            Dim TRWhite As New TableRow 'TABLE ROW
            Dim TDWhite As New TableCell 'TABLE CELL
            TDWhite.Width = Unit.Percentage(100)
            TDWhite.HorizontalAlign = HorizontalAlign.Right
            '-------------
            'Routine per mantenerre i dati in fase di caricamento della window
            '-------------
            Dim StringaAzione As String = ""
            Dim TastoPremuto As HtmlControls.HtmlInputButton
            ' Every posted form field is copied into the Ajax query string, so the next request
            ' keeps the same action and criteria; keys and values are escaped for JavaScript and
            ' values are URI-encoded on the client.
            For Each key As String In Request.Form.AllKeys
                StringaAzione &= "&" & Utility.ValidateString(If(key, ""), MatchType.Js) & "='+ encodeURIComponent('" & Utility.ValidateString(If(Request(key), ""), MatchType.Js) & "')+'"
            Next
            '-------------
            StringaAzione &= "&kfattbollo='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TableBollo','kfattbollo')) + '"
            ' After the ticked keys are appended, confermato3=true marks that the stamp selection
            ' step has been confirmed.
            StringaAzione &= "&confermato3=true"
            ' confermato is added only when it was not posted, because a posted value is already
            ' copied by the loop above.
            If If(Request("confermato"), "").Trim() = "" Then StringaAzione &= "&confermato=true"

            TastoPremuto = New HtmlControls.HtmlInputButton 'bottone stampa
            TastoPremuto.ID = "ButtonConferma"
            If Language.ContainsKey("conferma") Then TastoPremuto.Value = Language("conferma") Else TastoPremuto.Value = "conferma"
            TastoPremuto.Attributes.Add("class", "ButtonBlue")
            ' The click disables the window's key lists, then posts the collected string to the
            ' container named in "container2".
            TastoPremuto.Attributes.Add("onclick", "DeActivateActionKeyList('windowappbollovirt');DeActivateFunctionKeyList('toolwindowappbollovirt');AjaxExecute('" & StringaAzione & "','" & Utility.ValidateString(If(Request("container2"), ""), MatchType.Js) & "','POST','windowappbollovirt')")
            TDWhite.Controls.Add(TastoPremuto)

            TRWhite.Cells.Add(TDWhite)
            TableWhite.Rows.Add(TRWhite)
            TD.Controls.Add(TableWhite)
            TR.Cells.Add(TD)
            Table.Rows.Add(TR)

            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------
    'prime note intestatario e corrispettivo (riproporzione spese in transito)
    '-------------------------------------------------------------------------------------------------
    Private Sub RiproprozionaSpeseInTransito()
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, so the Catch rolls back only when a
        ' transaction exists.
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            '--------------------------------------
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Transazione = DBAzienda.BeginTransaction()

            Dim MyCausale As String = If(Request("causale"), "")
            ' When the NONFILTRAREPERCAUSALEVENDITA parameter is true, the causale filter is
            ' cleared; a non-boolean value throws and goes to the rollback path.
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then MyCausale = ""
            ' A False result is turned into an exception so that a single Catch handles both
            ' rollback and the error message.
            If Not FunzioniFattureVendita.RiproprozionaSpeseInTransito(DBAzienda, Transazione, Request("cliefatt"), MyCausale) Then Throw New Exception("er_RiproprozionaSpeseInTransito")

            Transazione.Commit()

            ' Navigation with the success code happens only after the commit.
            VaiAreaTransitoRigheFattura("ok_riproprozionaspeseintransito")

            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Undoes any partial reapportioning before the error code is shown.
            If Not Transazione Is Nothing Then Transazione.Rollback()
            VaiAreaTransitoRigheFattura("er_riproprozionaspeseintransito")
        Finally
            ' Closes the connection when the Try block was left early.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub
    '-------------------------------------------------------------------------------------------------
    'prime note intestatario e corrispettivo (riproporzione spese)
    '-------------------------------------------------------------------------------------------------
    Private Sub RiproprozionaSpese()
        Dim DBAzienda As New System.Data.Odbc.OdbcConnection
        Dim Transazione As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            '--------------------------------------
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Transazione = DBAzienda.BeginTransaction()

            ' CInt throws on a non-numeric key, which leads to the rollback and error path like a
            ' False result.
            If Not FunzioniFattureVendita.RiproprozionaSpeseInFattura(DBAzienda, Transazione, CInt(Request("chiavefattura")), True) Then Throw New Exception("er_RiproprozionaSpeseInFattura_" & Request("chiavefattura"))

            Transazione.Commit()

            ' The invoice card is reopened with the success code after the commit.
            VaiSchedaFattura("ok_riproprozionaspese")

            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Transazione Is Nothing Then Transazione.Rollback()
            ' On failure the card is reopened with the error code after the rollback.
            VaiSchedaFattura("er_riproprozionaspese")
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

End Class
