' Builds the server-rendered parts of the order operations control that handle three things:
' production programs with no plant, background job progress, and order line references. The
' builders create WebForms tables and windows and add them to this control or to a given
' container. Buttons and scripts call AjaxExecute with query strings built from the current
' request and passed through GeneraUrl, so keys such as app, page and the container names carry
' over into the next request. Most methods catch exceptions, log them with Utility.LogRecord, and
' then either return Nothing or add nothing to the page.
Imports ControlliGrafici.ControlliWEB
Imports System.Web.UI
Imports PWKernel.PwQueryBuilder
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before encoding. The result is escaped for a
    ''' single-quoted JavaScript literal, not URL-encoded, so characters such as &amp; and = pass
    ''' through unchanged.
    ''' </summary>
    Private Function TestoJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function

    ''' <summary>
    ''' Builds the rows of the no-plant programs grid, one row per program returned by
    ''' RecuperaListaProgrammiOrdiniMESSenzaImpianto. Any failure, including a single program whose
    ''' order cannot be read, discards the whole table and returns Nothing after logging.
    ''' </summary>
    Private Function GeneraWindowOrdiniSenzaImpianto_Tabella_Body() As Table
        Dim MyConn As New Odbc.OdbcConnection
        Try
            MyConn.ConnectionString = Login.DBAziendaString
            MyConn.Open()
            Dim Lista As ArrayList = FunzioniOrdiniProduzione.RecuperaListaProgrammiOrdiniMESSenzaImpianto(MyConn)
            ' A Nothing list is treated as a read failure, while an empty list gives a table with
            ' no rows.
            If Lista Is Nothing Then Throw New Exception("er_RecuperaListaProgrammiOrdiniMESSenzaImpianto")

            Dim CurrentTable As New Table
            CurrentTable.CssClass = "CoolGrid"
            CurrentTable.Width = Unit.Percentage(100)
            CurrentTable.CellPadding = 0
            CurrentTable.CellSpacing = 0

            ' The flexible line column takes whatever width is left. That is 20+20+55+5 = 100
            ' percent, or 20+20+20+35+5 = 100 when the job-order column is shown.
            Dim Size As Integer = 55

            If MOSTRA_COMMESSA Then Size -= 20

            ' Caches line descriptions by trimmed line code, so each distinct line is looked up in
            ' an_prz_linee once per table build.
            Dim HashLineeProduzione As New Hashtable
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing
            Dim ButtonAssembly As HtmlControls.HtmlInputButton = Nothing
            Dim Url As String = ""

            ' The assign-plant command is built once, before the loop, and each row's button only
            ' appends its own program key to it.
            Url = "app=" & TestoJs(Request("app"))
            Url &= "&page=" & 2
            Url &= "&azione=assegnaimpianto"
            GeneraUrl(Url, , False)

            Dim Commessa As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            For Each Programma As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In Lista

                ' Each program's order is reloaded on the shared connection. A key of zero or less
                ' stops the whole build through the catch.
                Commessa = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(MyConn, Programma.ChiaveOrdine, )
                If Commessa.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Programma.ChiaveOrdine)
                End If
                Riga = New TableRow

                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)
                Cella.Text = "" & Commessa.NumeroOrdine
                Cella.Text = Cella.Text.Trim
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' DataOrdine is stored as eight digits in yyyyMMdd form and is shown as
                ' dd/MM/yyyy. The slashes in the output pattern are the current culture's date
                ' separator. An invalid value leaves the cell empty.
                If Utility.IsDate(Commessa.DataOrdine) Then
                    Cella.Text = Date.ParseExact(Commessa.DataOrdine, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")
                End If

                Riga.Cells.Add(Cella)

                ' This column is conditional. The Size adjustment above must stay in step with it,
                ' or the widths no longer add up to 100.
                If MOSTRA_COMMESSA Then
                    Cella = New TableCell
                    Cella.Width = Unit.Percentage(20)
                    Cella.Text = "" & Commessa.CodiceCommessa
                    Cella.Text = Cella.Text.Trim
                    Riga.Cells.Add(Cella)

                End If

                Cella = New TableCell
                Cella.Width = Unit.Percentage(Size)
                Cella.CssClass = "textTruncate"
                ' For line "L1 " the cell shows "L1 - " plus its description. The first row with
                ' L1 queries the description and later rows read it from the hashtable. An empty
                ' line code leaves the cell blank.
                If ("" & Programma.LineaProduzione).Trim <> "" Then
                    Cella.Text = "" & Programma.LineaProduzione
                    Cella.Text = Cella.Text.Trim
                    If HashLineeProduzione.ContainsKey(("" & Programma.LineaProduzione).Trim) Then
                        Cella.Text &= " - " & HashLineeProduzione.Item(("" & Programma.LineaProduzione).Trim)
                    Else
                        Dim Descrizione As String = "" & Utility.GetCodeValue(MyConn, "an_prz_linee", ("" & Programma.LineaProduzione).Trim)
                        Cella.Text &= " - " & Descrizione
                        HashLineeProduzione.Add(("" & Programma.LineaProduzione).Trim, "" & Descrizione)
                    End If

                End If
                ' The cell uses the textTruncate class, so the tooltip repeats the full text that
                ' may be cut off on screen.
                Cella.ToolTip = Cella.Text

                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(5)
                ButtonAssembly = New HtmlControls.HtmlInputButton
                ButtonAssembly.Attributes.Add("class", "ButtonAssembly")
                ' The result of the click loads into the element named by the container3 request
                ' value.
                ButtonAssembly.Attributes.Add("onclick", "AjaxExecute('" & Url & "&chiave=" & TestoJs(CStr(Programma.Chiave)) & "', '" & TestoJs(Request("container3")) & "', 'POST');")
                Cella.Controls.Add(ButtonAssembly)

                ' Falls back to the raw key when the language table has no entry. Most captions in
                ' this control follow the same pattern.
                If Language.ContainsKey("assegnaimpianto") Then
                    ButtonAssembly.Attributes.Add("title", Language.Item("assegnaimpianto"))
                Else
                    ButtonAssembly.Attributes.Add("title", "assegnaimpianto")
                End If

                Riga.Cells.Add(Cella)

                CurrentTable.Rows.Add(Riga)

            Next

            ' The connection is closed on success here, and the Finally block closes it on the
            ' error path.
            MyConn.Close()
            Return CurrentTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyConn.State <> ConnectionState.Closed Then MyConn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Emits a script that closes the no-plant window and hides its container. It then reloads the
    ''' page-10 table into container1 and rebuilds the no-plant window into container2.
    ''' </summary>
    Private Sub RiapriWindowOrdiniSenzaImpianti(ByVal Informazioni As String)
        Try

            Dim Script As New HtmlControls.HtmlGenericControl("script")
            Script.InnerHtml = "DeActivateActionKeyList('windowordinisenzaimpianto');DeActivateFunctionKeyList('toolwindowordinisenzaimpianto');"
            ' The keyboard lists are deactivated and the window is destroyed before either reload
            ' is issued, so the window is removed first.
            Script.InnerHtml &= "$('" & TestoJs(Request("container2")) & "').style.display = 'none';DestroyWindow('windowordinisenzaimpianto');"
            Dim Url As String = ""

            Url = "app=" & TestoJs(Request("app"))
            Url &= "&page=" & 10
            Url &= "&azione=caricatabella"
            GeneraUrl(Url, True, True, False)
            Script.InnerHtml &= "AjaxExecute('" & Url & "','" & TestoJs(Request("container1")) & "','POST');"

            Url = "app=" & TestoJs(Request("app"))
            Url &= "&page=" & TestoJs(Request("page"))
            Url &= "&azione=ordinisenzaimpianto"
            GeneraUrl(Url, True, True, False)
            ' Uses the current page value, unlike the first reload, which always targets page 10.
            Script.InnerHtml &= "AjaxExecute('" & Url & "','" & TestoJs(Request("container2")) & "','POST');"

            Me.Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Emits a script that reloads the page-10 table into container1 and passes Informazioni along
    ''' as the informazioni value.
    ''' </summary>
    Private Sub VaiGestioneMES(ByVal Informazioni As String)
        Try
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String
            Url = "app=" & TestoJs(Request("app"))
            Url &= "&page=" & 10
            Url &= "&azione=caricatabella"
            Url &= "&informazioni=" & TestoJs(Informazioni)
            GeneraUrl(Url, True, True, False)

            Script.InnerHtml = "AjaxExecute('" & Url & "','" & TestoJs(Request("container1")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a progress window for the job with key chiaveJob into container2. Its title is the
    ''' localized text for the operazioneorigine request value.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento(ByVal chiaveJob As Integer)

        Try
            Dim job As PWKernel.FunzioniPegasoWeb.jobMonitor = FunzioniPegasoWeb.RecuperajobMonitor(chiaveJob)
            Dim pw As New WebWindow.ProgressWindow(Login, ListaFunzioni, "progwindow", Request("container2"), Request, Language)
            pw.Title = If(Language.ContainsKey(Request("operazioneorigine") & ""), Language(Request("operazioneorigine") & ""), Request("operazioneorigine") & "")
            pw.Progress = job.Avanzamento
            ' The window polls again every three seconds until the job completes, and then
            ' OnComplete runs.
            pw.ReloadInterval = New TimeSpan(0, 0, 3)
            ' A job record with key zero or less is shown in the undefined state instead of its
            ' stored state.
            pw.JobState = If(job.Chiave <= 0, TelnoVan.TelnoVan.jobsState.nondefinito, job.statoJob)

            pw.OnComplete = AddressOf OnComplete
            ' Dettagli
            If job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.inattesadiavvio OrElse job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.terminato Then
                ' A job that is waiting to start or has finished shows the localized azionerif
                ' text, plus its outcome note in bold when the note is not empty. Any other state
                ' shows only the note.
                pw.Details = If(Language.ContainsKey(Request("azionerif") & ""), Language(Request("azionerif") & ""), Request("azionerif") & "")
                If (job.noteEsito & "").Trim <> "" Then
                    pw.Details &= "<br><b>" & (job.noteEsito & "").Trim & "</b>"
                End If
            Else
                pw.Details = (job.noteEsito & "").Trim
            End If
            Me.Controls.Add(pw)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the job key from the chiavejob request value, using 0 when it does not parse, and
    ''' reloads the job to get its current outcome note.
    ''' </summary>
    Private Sub OnComplete(ByVal Container As Control)
        Dim ChiaveJob As Integer = 0
        Integer.TryParse(Request("chiavejob") & "", ChiaveJob)
        GeneraWindowAvanzamentoCompletato(Container, (FunzioniPegasoWeb.RecuperajobMonitor(ChiaveJob).noteEsito & "").Trim)
    End Sub

    ''' <summary>
    ''' Adds a completion confirm window to Container. Its OK action depends on the
    ''' operazioneorigine request value.
    ''' </summary>
    Private Sub GeneraWindowAvanzamentoCompletato(ByVal Container As Control, ByVal NotaEsitoJob As String)
        Try
            Dim windowMessage As New WebWindow.ConfirmWindow(Login, "WindowProcessoCompletato")
            windowMessage.Width = 300
            windowMessage.Height = 100
            windowMessage.Icon = WebWindow.ConfirmWindow.IconType.Information
            windowMessage.Title = If(Language.ContainsKey("importcompleto"), Language.Item("importcompleto"), "importcompleto")
            windowMessage.Message = If(Language.ContainsKey("importcompleto"), Language.Item("importcompleto"), "importcompleto")
            ' This pair overwrites the two assignments above, so the window always shows the
            ' processocompletato text.
            windowMessage.Title = If(Language.ContainsKey("processocompletato"), Language.Item("processocompletato"), "processocompletato")
            windowMessage.Message = If(Language.ContainsKey("processocompletato"), Language.Item("processocompletato"), "processocompletato")
            Dim ActionOnOk = ""

            ' reportxlsrilevazioniproduzione only opens the file. importapianificazione only posts
            ' elaborapianificazioneproduzione into container2. generareportpianificazione and any
            ' other value open the file and reload the page-1 table into container1.
            Select Case Request("operazioneorigine")
                Case "reportxlsrilevazioniproduzione"
                    ' The file path and MIME type come from the indirizzofile and format request
                    ' values, trimmed.
                    ActionOnOk = "window.open('fileviewer.aspx?file=" & TestoJs((Request("indirizzofile") & "").Trim) & "&mime=" & TestoJs((Request("format") & "").Trim) & "')"
                Case "generareportpianificazione"
                    ActionOnOk = "window.open('fileviewer.aspx?file=" & TestoJs((Request("indirizzofile") & "").Trim) & "&mime=" & TestoJs((Request("format") & "").Trim) & "');"
                    ' GeneraUrl runs on the text built so far, which already starts with
                    ' "AjaxExecute('". The closing arguments are appended only after that call.
                    ActionOnOk &= "AjaxExecute('app=" & TestoJs(Request("app"))
                    ActionOnOk &= "&page=" & 1
                    ActionOnOk &= "&azione=caricatabella"
                    GeneraUrl(ActionOnOk, False, True, False)
                    ActionOnOk &= "','" & TestoJs(Request("container1")) & "','POST');"
                    windowMessage.ActionOnOk = ActionOnOk
                Case "importapianificazione"
                    ActionOnOk = "AjaxExecute('app=" & TestoJs(Request("app"))
                    ActionOnOk &= "&page=" & TestoJs(Request("page"))
                    ActionOnOk &= "&azione=elaborapianificazioneproduzione"
                    GeneraUrl(ActionOnOk, False, True, False)
                    ActionOnOk &= "','" & TestoJs(Request("container2")) & "','POST');"
                Case Else
                    ActionOnOk = "window.open('fileviewer.aspx?file=" & TestoJs((Request("indirizzofile") & "").Trim) & "&mime=" & TestoJs((Request("format") & "").Trim) & "');"
                    ActionOnOk &= "AjaxExecute('app=" & TestoJs(Request("app"))
                    ActionOnOk &= "&page=" & 1
                    ActionOnOk &= "&azione=caricatabella"
                    GeneraUrl(ActionOnOk, False, True, False)
                    ActionOnOk &= "','" & TestoJs(Request("container1")) & "','POST');"
            End Select
            ' This assignment runs for every branch, so it is what sets the OK action.
            windowMessage.ActionOnOk = ActionOnOk
            Container.Controls.Add(windowMessage)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the reference window in container2 to edit or insert a reference. The reference
    ''' belongs to a sales order line when tiporeferenza is "ordinevendita", and to a production
    ''' order otherwise.
    ''' </summary>
    Private Sub GeneraWindowOperazioniReferenze()
        Try
            Dim newWindow As New WebWindow.WebWindow(Login, "windowreferenze", True, Request("container2"))
            newWindow.Width = 775
            newWindow.Height = 260

            Dim ReferenzaProduzione As PWKernel.FunzioniOrdiniProduzione.ReferenzaRiga = Nothing
            Dim ReferenzaVendita As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = Nothing
            ' Only one of the two references is fetched. The sales one is keyed by
            ' chiaverigaordinevendita and the production one by chiaveordine.
            If (Request("tiporeferenza") & "").Trim = "ordinevendita" Then
                ReferenzaVendita = FunzioniOrdiniVendita.RecuperaReferenzaRiga(Request("chiaverigaordinevendita"))
            Else
                ReferenzaProduzione = FunzioniOrdiniProduzione.RecuperaReferenzaRiga(Request("chiaveordine"))
            End If

            ' The title is "modifica" when either reference exists, and "inserisci" otherwise.
            If ReferenzaProduzione.Chiave > 0 OrElse ReferenzaVendita.Chiave > 0 Then
                newWindow.Title = If(Language.ContainsKey("modifica"), Language.Item("modifica"), "modifica")
            Else
                newWindow.Title = If(Language.ContainsKey("inserisci"), Language.Item("inserisci"), "inserisci")
            End If


            GeneraWindowOperazioniReferenze_Tabella(newWindow, ReferenzaProduzione, ReferenzaVendita)

            newWindow.OnCloseWindow = "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');"
            Me.Controls.Add(newWindow)
            ' Enter targets the element whose id ends in _ButtonConferma inside the
            ' windowreferenze key list.
            Dim controllerKeyboard As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction() With {.EnterKey = Me.ClientID & "_ButtonConferma"}, "windowreferenze")
            Me.Controls.Add(controllerKeyboard)
            Dim controllerKeyboardAction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowreferenze")
            Me.Controls.Add(controllerKeyboardAction)
            ' These two divs are where the labels search popup, built with these ids, renders its
            ' content.
            Dim container4 As New HtmlControls.HtmlGenericControl("DIV")
            container4.ID = "Container4"
            Me.Controls.Add(container4)
            container4 = New HtmlControls.HtmlGenericControl("DIV")
            container4.ID = "Container5"
            Me.Controls.Add(container4)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the reference window with the form: code, description, labels and additional
    ''' description. Each field takes the posted value first, then the production reference, then
    ''' the sales reference.
    ''' </summary>
    Private Sub GeneraWindowOperazioniReferenze_Tabella(ByRef Window As WebWindow.WebWindow, ByVal ReferenzaProduzione As PWKernel.FunzioniOrdiniProduzione.ReferenzaRiga, ByVal ReferenzaVendita As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga)
        Try
            GeneraWindowOperazioniReferenze_Tabella_Intestazione(Window)
            Dim tabellaEsterna As New Table
            tabellaEsterna.CssClass = "PadTable"
            tabellaEsterna.Width = Unit.Percentage(100)
            Dim firstRow As New TableRow
            Dim firstCell As New TableCell
            firstCell.CssClass = "PadCell"

            Dim tabella As New Table
            tabella.CssClass = "WhiteTable"
            tabella.CellSpacing = 0
            tabella.CellPadding = 3
            tabella.Width = Unit.Percentage(100)

            Dim riga As New TableRow
            Dim cella1 As New TableCell
            ' When only a sales reference exists, a red notice row goes above the fields to say
            ' the values come from the sales order.
            If ReferenzaProduzione.Chiave <= 0 AndAlso ReferenzaVendita.Chiave > 0 Then
                riga = New TableRow
                cella1 = New TableCell
                cella1.CssClass = "RedCell"
                cella1.ColumnSpan = 2
                cella1.Text = If(Language.ContainsKey("referenzaordinevenditadescrizione"), Language.Item("referenzaordinevenditadescrizione"), "referenzaordinevenditadescrizione")
                riga.Cells.Add(cella1)
                tabella.Rows.Add(riga)

            End If
            riga = New TableRow
            ' codice
            cella1 = New TableCell
            cella1.Width = Unit.Percentage(20)
            cella1.CssClass = "BlueCell"
            cella1.Text = If(Language.ContainsKey("codice"), Language.Item("codice"), "codice")
            cella1.VerticalAlign = VerticalAlign.Top
            riga.Cells.Add(cella1)

            cella1 = New TableCell
            cella1.Width = Unit.Percentage(80)
            Dim txtCampo As New TextBox
            txtCampo.ID = "TextCodeRefProd"
            txtCampo.Width = Unit.Percentage(90)
            txtCampo.CssClass = "InputRed"
            txtCampo.MaxLength = 50
            ' This test is not trimmed, so a posted code made only of spaces still wins over the
            ' stored code.
            If (Request("coderefprod") & "") <> "" Then
                txtCampo.Text = Request("coderefprod")
            ElseIf ReferenzaProduzione.Chiave > 0 Then
                txtCampo.Text = ReferenzaProduzione.CodiceReferenza
            ElseIf ReferenzaVendita.Chiave > 0 Then
                txtCampo.Text = ReferenzaVendita.CodiceReferenza
            End If
            cella1.Controls.Add(txtCampo)
            riga.Cells.Add(cella1)
            tabella.Rows.Add(riga)

            riga = New TableRow
            'Descrizione
            cella1 = New TableCell
            cella1.Width = Unit.Percentage(20)
            cella1.CssClass = "BlueCell"
            cella1.Text = If(Language.ContainsKey("descrizione"), Language.Item("descrizione"), "descrizione")
            cella1.VerticalAlign = VerticalAlign.Top
            riga.Cells.Add(cella1)

            cella1 = New TableCell
            cella1.Width = Unit.Percentage(80)
            txtCampo = New TextBox
            txtCampo.ID = "TextDescRefProd"
            txtCampo.Width = Unit.Percentage(90)
            txtCampo.CssClass = "InputWhite"
            txtCampo.MaxLength = 255
            If (Request("descrefprod") & "") <> "" Then
                txtCampo.Text = Request("descrefprod")
            ElseIf ReferenzaProduzione.Chiave > 0 Then
                txtCampo.Text = ReferenzaProduzione.DescrizioneReferenza
            ElseIf ReferenzaVendita.Chiave > 0 Then
                txtCampo.Text = ReferenzaVendita.DescrizioneReferenza
            End If
            cella1.Controls.Add(txtCampo)
            riga.Cells.Add(cella1)
            tabella.Rows.Add(riga)

            riga = New TableRow
            ' etichette
            cella1 = New TableCell
            cella1.CssClass = "BlueCell"
            cella1.Text = If(Language.ContainsKey("etichette"), Language.Item("etichette"), "etichette")
            riga.Cells.Add(cella1)

            cella1 = New TableCell
            ' The lookup allows multiple selection. Its chosen values are read on the client from
            ' the hidden field whose id ends in _RicercaEtichette_Hidden.
            Dim myLookup As New PopUpRicerca.PopupRicerca(Login, "RicercaEtichette", "an_formatifoglio", Me.ClientID & "_" & "Container4", Login.DBAziendaString, Application, Me.ClientID & "_" & "Container5", False, Nothing)
            myLookup.Width = Unit.Percentage(90)
            myLookup.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            myLookup.WidthWindow = 800
            ' This test and the additional description test trim first, so a posted value of only
            ' spaces falls back to the stored reference.
            If (Request("etichette") & "").Trim() <> "" Then
                myLookup.Value = Request("etichette")
            ElseIf ReferenzaProduzione.Chiave > 0 Then
                myLookup.Value = ReferenzaProduzione.Etichette
            ElseIf ReferenzaVendita.Chiave > 0 Then
                myLookup.Value = ReferenzaVendita.Etichette
            End If

            cella1.Controls.Add(myLookup)
            riga.Cells.Add(cella1)
            tabella.Rows.Add(riga)
            riga = New TableRow


            ' Descrizione aggiuntiva
            cella1 = New TableCell
            cella1.CssClass = "BlueCell"
            cella1.Text = If(Language.ContainsKey("descraggiuntiva"), Language.Item("descraggiuntiva"), "descraggiuntiva")
            cella1.ToolTip = If(Language.ContainsKey("descrizioneaggiuntiva"), Language.Item("descrizioneaggiuntiva"), "descrizioneaggiuntiva")

            riga.Cells.Add(cella1)

            cella1 = New TableCell
            txtCampo = New TextBox
            txtCampo.ID = "TextDescrizioneAggiuntiva"
            txtCampo.Width = Unit.Percentage(90)
            txtCampo.MaxLength = 255
            If (Request("descrizioneaggiuntiva") & "").Trim() <> "" Then
                txtCampo.Text = Request("descrizioneaggiuntiva")
            ElseIf ReferenzaProduzione.Chiave > 0 Then
                txtCampo.Text = ReferenzaProduzione.DescrizioneAggiuntiva
            ElseIf ReferenzaVendita.Chiave > 0 Then
                txtCampo.Text = ReferenzaVendita.DescrizioneAggiuntiva
            End If
            cella1.Controls.Add(txtCampo)
            riga.Cells.Add(cella1)
            tabella.Rows.Add(riga)




            riga = New TableRow
            cella1 = New TableCell
            cella1.ColumnSpan = 2
            cella1.Text = "&nbsp;"
            riga.Cells.Add(cella1)
            tabella.Rows.Add(riga)

            Dim action As String = ""

            riga = New TableRow

            cella1 = New TableCell
            cella1.HorizontalAlign = HorizontalAlign.Left
            ' The production reference key wins when both exist. For example, production 0 and
            ' sales 17 gives chiaveRef 17, which shows the delete button and sends
            ' confermato=modifica with chiavereferenza=17.
            Dim chiaveRef As Integer = 0
            If ReferenzaProduzione.Chiave > 0 Then
                chiaveRef = ReferenzaProduzione.Chiave
            ElseIf ReferenzaVendita.Chiave > 0 Then
                chiaveRef = ReferenzaVendita.Chiave
            End If
            ' The delete button appears only for an existing reference. It sends the reference key
            ' and type with confermato=elimina.
            If chiaveRef > 0 Then
                action = "app=" & TestoJs(Request("app"))
                action &= "&page=" & TestoJs(Request("page"))
                action &= "&azione=" & TestoJs(Request("azione"))
                action &= "&chiaveordine=" & TestoJs(Request("chiaveordine"))
                action &= "&chiavereferenza=" & chiaveRef
                action &= "&tiporeferenza=" & TestoJs(Request("tiporeferenza"))
                action &= "&confermato=elimina"
                GeneraUrl(action, True, True, False)

                Dim buttonElimina As New HtmlControls.HtmlInputButton
                buttonElimina.Attributes.Add("class", "ButtonRed")
                If Language.ContainsKey("elimina") Then
                    buttonElimina.Value = Language.Item("elimina")
                Else
                    buttonElimina.Value = "Elimina"
                End If
                buttonElimina.Attributes.Add("onclick", "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');AjaxExecute('" & action & "','" & TestoJs(Request("container2")) & "','POST','windowreferenze');")

                cella1.Controls.Add(buttonElimina)
            End If
            riga.Cells.Add(cella1)
            cella1 = New TableCell
            cella1.HorizontalAlign = HorizontalAlign.Right
            Dim button As New HtmlControls.HtmlInputButton
            button.Attributes.Add("class", "ButtonBlue")
            action = "app=" & TestoJs(Request("app"))
            action &= "&page=" & TestoJs(Request("page"))
            action &= "&azione=" & TestoJs(Request("azione"))
            action &= "&chiaveordine=" & TestoJs(Request("chiaveordine"))
            GeneraUrl(action, True, True, False)
            ' These pieces are appended after GeneraUrl. The '+ ... +' fragments close and reopen
            ' the JavaScript string, so the browser inserts each field's current value at click
            ' time. The ids must match the ids given to the controls above.
            action &= "&coderefprod='+ encodeURIComponent($('" & Me.ClientID & "_TextCodeRefProd').value)+'"
            action &= "&descrefprod='+ encodeURIComponent($('" & Me.ClientID & "_TextDescRefProd').value)+'"
            action &= "&etichette='+ encodeURIComponent($('" & Me.ClientID & "_RicercaEtichette_Hidden').value) +'"
            action &= "&descrizioneaggiuntiva='+ encodeURIComponent($('" & Me.ClientID & "_TextDescrizioneAggiuntiva').value) +'"
            action &= "&tiporeferenza=" & TestoJs(Request("tiporeferenza"))
            action &= "&chiaverigaordinevendita=" & TestoJs(Request("chiaverigaordinevendita"))
            ' The same button either updates the existing reference, sending its key, or inserts a
            ' new one.
            If chiaveRef > 0 Then
                If Language.ContainsKey("modifica") Then
                    button.Value = Language.Item("modifica")
                Else
                    button.Value = "modifica"
                End If
                action &= "&confermato=modifica"
                action &= "&chiavereferenza=" & chiaveRef
            Else
                If Language.ContainsKey("inserisci") Then
                    button.Value = Language.Item("inserisci")
                Else
                    button.Value = "inserisci"
                End If
                action &= "&confermato=inserisci"
            End If

            ' The fourth AjaxExecute argument names the window, and the response loads into
            ' container2.
            button.Attributes.Add("onclick", "DeActivateActionKeyList('windowreferenze');DeActivateFunctionKeyList('toolwindowreferenze');AjaxExecute('" & action & "','" & TestoJs(Request("container2")) & "','POST','windowreferenze');")

            cella1.Controls.Add(button)
            riga.Cells.Add(cella1)

            tabella.Rows.Add(riga)
            firstCell.Controls.Add(tabella)

            firstRow.Cells.Add(firstCell)
            tabellaEsterna.Rows.Add(firstRow)

            Window.Controls.Add(tabellaEsterna)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
