' Builds the popup windows for the invoice operations. A background job's progress window
' re-requests itself every 3 seconds until the job leaves the scheduled or running state. The
' job's outcome then selects a completion, error or busy window, and the "codicejob" request value
' picks which completion window. Other windows cover a blocked process, an XLS export of invoice
' rows opened through fileviewer.aspx, and a copy-invoice window that first computes a new
' document number over an ODBC connection. Each method catches its own exceptions and logs them
' with Login.Utente, so a failure adds no window instead of raising an error page.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.Extensions

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Appending "" turns a Nothing request value into an empty string before Uri.EscapeDataString,
    ''' which would throw on Nothing. The escaping percent-encodes quotes, ampersands and spaces so
    ''' each value stays one parameter inside query strings and single-quoted script literals.
    ''' </summary>
    Private Shared Function CodificaParametro(valore As String) As String
        Return Uri.EscapeDataString(valore & "")
    End Function

#Region "Job Monitor"

    ''' <summary>
    ''' Reads the job record for the key and branches on statoJob. Scheduled or running jobs get the
    ''' progress window plus a polling script, and completed jobs get a window chosen by codicejob.
    ''' Errore shows noteEsito as the message key, and Occupato shows the busy-semaphore message;
    ''' any other state adds nothing.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento(chiaveJob As Integer)
        Try
            'recupero stato del job
            Dim SchedaJob As PWKernel.FunzioniPegasoWeb.jobMonitor = FunzioniPegasoWeb.RecuperajobMonitor(chiaveJob)
            ' A key of zero or less is how a missing job is recognised; the error window is shown
            ' and nothing else is built.
            If SchedaJob.Chiave <= 0 Then
                'non trovo il job, faccio comparire un messaggio di errore
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_jobmonitor", Request, "", "", "", "", "", ""))
                Exit Sub
            End If

            If (SchedaJob.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Schedulato OrElse SchedaJob.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.InCorso) Then
                'esecuzione ancora in corso

                'genero la window di avanzamento
                Dim Window As New WebWindow.WebWindow(Login, "windowaggiorna", True, Request("container2"))
                ' The title key depends on the trimmed codicejob value; a missing value falls
                ' through to the generic report title.
                If (Request("codicejob") & "").Trim = "TransferToContabilita" Then
                    Window.Title = Language.Translate("transfercontabilita", "")
                ElseIf (Request("codicejob") & "").Trim = "Conferma_Fatture" Then
                    Window.Title = Language.Translate("confermafatture", "")
                Else
                    Window.Title = Language.Translate("generazionereport", "")
                End If
                Window.Width = 700
                Window.Height = 280
                GeneraWindowAvanzamento_Tabella(Window, SchedaJob)

                'associo la shortkey per chiudere la finestra
                Window.OnCloseWindow = "DeActivateActionKeyList('windowaggiorna');DeActivateFunctionKeyList('toolwindowaggiorna');"

                'genero lo script per proseguire con l'aggiornamento
                Dim HTMLScript As New HtmlControls.HtmlGenericControl("SCRIPT")
                ' The polling call is wrapped in setTimeout. Every request value the later
                ' branches need (codicedoc, codicejob, azionetrasf, indirizzofile, mime) is
                ' re-encoded into the next request, so each poll carries the same context as the
                ' first. chiaveJob is an Integer and is appended unencoded.
                HTMLScript.InnerHtml = "setTimeout(""AjaxExecute('app=" & CodificaParametro(Request("app"))
                HTMLScript.InnerHtml &= "&page=" & CodificaParametro(Request("page"))
                HTMLScript.InnerHtml &= "&azione=aggiornaavanzamento"
                HTMLScript.InnerHtml &= "&chiavejob=" & chiaveJob
                HTMLScript.InnerHtml &= "&codicedoc=" & CodificaParametro(Request("codicedoc"))
                HTMLScript.InnerHtml &= "&codicejob=" & CodificaParametro(Request("codicejob"))
                HTMLScript.InnerHtml &= "&azionetrasf=" & CodificaParametro(Request("azionetrasf"))
                HTMLScript.InnerHtml &= "&indirizzofile=" & CodificaParametro((Request("indirizzofile") & "").Trim)
                HTMLScript.InnerHtml &= "&mime=" & CodificaParametro((Request("mime") & "").Trim)
                ' GeneraUrl is applied to the query string built so far, before the closing quote
                ' and the container argument are appended, so whatever it contributes lands inside
                ' the AjaxExecute URL.
                GeneraUrl(HTMLScript.InnerHtml, False, False, True)
                ' The response is directed at container2 and the window windowaggiorna, and the
                ' call fires after 3000 ms.
                HTMLScript.InnerHtml &= "','" & CodificaParametro(Request("container2")) & "','POST',windowaggiorna,false);"",3000)"
                Window.Controls.Add(HTMLScript)

                Me.Controls.Add(Window)

                'aggiungo il keyboardmanager a livello di window
                Dim KButtonsAction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowaggiorna")
                Me.Controls.Add(KButtonsAction)
                Dim KButtons As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowaggiorna")
                Me.Controls.Add(KButtons)

            ElseIf SchedaJob.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Completato Then
                'completato
                If (Request("codicejob") & "").Trim = "TransferToContabilita" Then
                    ' The completion window is chosen by the same codicejob values used for the
                    ' title while the job runs.
                    GeneraWindowCompletatoTransferToContabilita(chiaveJob)
                ElseIf (Request("codicejob") & "").Trim = "Conferma_Fatture" Then
                    GeneraWindowCompletatoConfermaFatture(chiaveJob)
                Else
                    GeneraWindowAvanzamentoCompletato(SchedaJob.noteEsito)
                End If

            ElseIf SchedaJob.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Errore Then
                'completato con errore
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, SchedaJob.noteEsito, Request, "", "", "", "", "", ""))

            ElseIf SchedaJob.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Occupato Then
                'semaforo occupato
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_semaforooccupato", Request, "", "", "", "", "", ""))
            End If

        Catch ex As Exception
            ' Any exception leaves the control without a window; the next poll, if one was already
            ' scheduled, is not affected.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the header table first, then a five-row table in which only the middle row has content.
    ''' The other rows are blue spacer rows holding a non-breaking space.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella(ByRef Window As WebWindow.WebWindow, Job As PWKernel.FunzioniPegasoWeb.jobMonitor)
        Try
            ' Called before the table is added so the header renders above the progress bar.
            GeneraWindowAvanzamento_Tabella_Intestazione(Window)

            'generazione della tabella vuota 
            Dim Table As New WebControls.Table
            Table.CssClass = "InTable"
            Table.CellSpacing = 0
            Table.CellPadding = 0

            'FUNZIONE DI RECUPERO DOCUMENTO
            Dim RigaFunzione As New WebControls.TableRow
            Dim CellaFunzione As New WebControls.TableCell
            ' ColumnSpan 3 matches the three cells of the content row, keeping the spacer rows
            ' full width.
            CellaFunzione.ColumnSpan = 3
            CellaFunzione.CssClass = "BlueCell"
            CellaFunzione.Text = "&nbsp;"
            RigaFunzione.Cells.Add(CellaFunzione)
            Table.Rows.Add(RigaFunzione)

            'INSIEME DEI BOTTONI SUPERIORI 
            RigaFunzione = New WebControls.TableRow
            CellaFunzione = New WebControls.TableCell
            CellaFunzione.ColumnSpan = 3
            CellaFunzione.CssClass = "BlueCell"
            CellaFunzione.Text = "&nbsp;"
            RigaFunzione.Cells.Add(CellaFunzione)
            Table.Rows.Add(RigaFunzione)

            'GESTIONE TOP
            RigaFunzione = New WebControls.TableRow
            CellaFunzione = New WebControls.TableCell
            ' The content row is split 10/80/10 percent, with the progress bar in the centre cell.
            CellaFunzione.Width = Unit.Percentage(10)
            CellaFunzione.Text = ""
            RigaFunzione.Cells.Add(CellaFunzione)
            CellaFunzione = New WebControls.TableCell
            CellaFunzione.Width = Unit.Percentage(80)

            ' The centre cell is filled before it is attached to the row; the cell is passed by
            ' reference and receives the bar as a child control.
            GeneraWindowAvanzamento_Tabella_Avanz(CellaFunzione, Job)
            RigaFunzione.Cells.Add(CellaFunzione)
            CellaFunzione = New WebControls.TableCell
            CellaFunzione.Width = Unit.Percentage(10)
            CellaFunzione.Text = ""
            RigaFunzione.Cells.Add(CellaFunzione)
            Table.Rows.Add(RigaFunzione)

            'PULSANTI DI NAVIGAZIONE 
            RigaFunzione = New WebControls.TableRow
            CellaFunzione = New WebControls.TableCell
            CellaFunzione.ColumnSpan = 3
            CellaFunzione.CssClass = "BlueCell"
            CellaFunzione.Text = "&nbsp;"
            RigaFunzione.Cells.Add(CellaFunzione)
            Table.Rows.Add(RigaFunzione)

            'private area
            'FUNZIONE DI RECUPERO DOCUMENTO
            RigaFunzione = New WebControls.TableRow
            CellaFunzione = New WebControls.TableCell
            CellaFunzione.ColumnSpan = 3
            CellaFunzione.CssClass = "BlueCell"
            CellaFunzione.Text = "&nbsp;"
            RigaFunzione.Cells.Add(CellaFunzione)
            Table.Rows.Add(RigaFunzione)

            ' The table is attached only after all rows are built; an exception earlier leaves the
            ' window with just the header.
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a two-cell row with a 60-pixel icon cell and an explanation text, followed by a
    ''' header row labelled with the progress caption.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            'generazione della tabella vuota 
            Dim TablePrincipale As New WebControls.Table
            TablePrincipale.CssClass = "WhiteTable"
            TablePrincipale.Width = Unit.Percentage(100)
            TablePrincipale.CellPadding = 3
            TablePrincipale.CellSpacing = 0

            'FUNZIONE PER IL MASSIMO DELLO SPAZIO 
            Dim RigaFunzione As New WebControls.TableRow
            Dim CellaFunzione As New WebControls.TableCell
            CellaFunzione.Width = Unit.Pixel(60)

            Dim ImgDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ImgDiv.Attributes.Add("class", "IconDiv Report")
            CellaFunzione.Controls.Add(ImgDiv)

            RigaFunzione.Cells.Add(CellaFunzione)
            CellaFunzione = New WebControls.TableCell
            CellaFunzione.CssClass = "BlueCell"
            ' When the translation key is missing, the raw key name is displayed instead, a
            ' fallback used throughout this control.
            If Language.ContainsKey("spiegazioneavanzamento") Then
                CellaFunzione.Text = Language("spiegazioneavanzamento")
            Else
                CellaFunzione.Text = "spiegazioneavanzamento"
            End If
            RigaFunzione.Cells.Add(CellaFunzione)
            TablePrincipale.Rows.Add(RigaFunzione)

            'identificativo tabella avanzamento 
            'generazione della tabella vuota 
            RigaFunzione = New WebControls.TableRow
            RigaFunzione.CssClass = "HeaderRow"
            Dim CellHeader As New WebControls.TableHeaderCell
            ' ColumnSpan 2 spans both the icon and the text cell of the row above.
            CellHeader.ColumnSpan = 2
            If Language.ContainsKey("avanzamento") Then
                CellHeader.Text = Language("avanzamento")
            Else
                CellHeader.Text = "avanzamento"
            End If
            RigaFunzione.Cells.Add(CellHeader)
            TablePrincipale.Rows.Add(RigaFunzione)

            Window.Controls.Add(TablePrincipale)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Avanzamento holds "done-total". For example, "3-12" gives 3*100/12 = 25, so the bar reads
    ''' 25% and is 125 px wide inside the 500 px outer div. Fewer than two parts, or a non-positive
    ''' value, keeps the percentage at 0. Non-numeric parts fail the Integer conversion; the
    ''' exception is logged and the cell stays empty.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella_Avanz(ByRef CellPrincipale As WebControls.TableCell, Job As PWKernel.FunzioniPegasoWeb.jobMonitor)
        Try

            Dim PercCalcolata As Double = 0
            ' Only the first two dash-separated parts are used, so "3-12-7" is treated like
            ' "3-12".
            If (Job.Avanzamento & "").Trim.Split("-").Count > 1 Then
                Dim valNum1 As Integer = (Job.Avanzamento & "").Trim.Split("-")(0)
                Dim valNum2 As Integer = (Job.Avanzamento & "").Trim.Split("-")(1)
                ' Requiring both values to be positive also prevents a division by zero when the
                ' total is 0.
                If valNum1 > 0 AndAlso valNum2 > 0 Then
                    PercCalcolata = valNum1 * 100 / valNum2
                End If
            End If

            'generazione della tabella utente dell'attività da fare
            Dim TableAttesa As New WebControls.Table

            TableAttesa.Width = Unit.Percentage(100)
            TableAttesa.CellPadding = 2
            TableAttesa.CellSpacing = 2

            'genero la tabella con la percentuale 
            Dim RigaValPerc As New WebControls.TableRow
            Dim CellValPerc As New WebControls.TableCell
            CellValPerc.HorizontalAlign = HorizontalAlign.Center
            Dim DivEsterno As New HtmlControls.HtmlGenericControl("DIV")
            DivEsterno.Attributes.Add("class", "DivAvanzamentoEsterno")
            DivEsterno.Attributes.Add("style", "width:500px")
            Dim DivInterno As New HtmlControls.HtmlGenericControl("DIV")
            DivInterno.Attributes.Add("class", "DivAvanzamentoInterno")
            ' A zero percentage shows the initialization label instead of "0%", and the inner div
            ' gets width 0px.
            If PercCalcolata = 0 Then
                DivInterno.InnerHtml = "INIZIALIZZAZIONE"
            Else
                ' Math.Round uses banker's rounding by default, so 12.5 becomes 12. The rounded
                ' Double is implicitly turned into text and parsed back to an Integer.
                DivInterno.InnerHtml = Integer.Parse(Math.Round(PercCalcolata, 0)) & "%"
            End If
            ' At 5 px per percent, 100% exactly fills the 500 px outer div.
            DivInterno.Attributes.Add("style", "width:" & Integer.Parse(Math.Round(PercCalcolata, 0)) * 5 & "px")
            DivEsterno.Controls.Add(DivInterno)

            CellValPerc.Controls.Add(DivEsterno)
            RigaValPerc.Cells.Add(CellValPerc)
            TableAttesa.Rows.Add(RigaValPerc)

            CellPrincipale.Controls.Add(TableAttesa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the job and reports how many invoices were confirmed out of the total. For example,
    ''' Avanzamento "8-10" yields the translated label followed directly by "8 di 10". Pressing OK
    ''' navigates to page 5.
    ''' </summary>
    Private Sub GeneraWindowCompletatoConfermaFatture(ChiaveJob As Integer)

        Try
            'recupero stato del job
            Dim SchedaJob As PWKernel.FunzioniPegasoWeb.jobMonitor = FunzioniPegasoWeb.RecuperajobMonitor(ChiaveJob)
            ' Same not-found rule as the progress window: a key of zero or less shows the
            ' job-monitor error.
            If SchedaJob.Chiave <= 0 Then
                'non trovo il job, faccio comparire un messaggio di errore
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_jobmonitor", Request, "", "", "", "", "", ""))
                Exit Sub
            End If

            'comunico l'avvenuta conferma 
            Dim Window As New WebWindow.ConfirmWindow(Login, "WindowProcessoCompletato")
            Window.Width = 300
            Window.Height = 100
            Window.Icon = WebWindow.ConfirmWindow.IconType.Information
            If Language.ContainsKey("processocompletato") Then
                Window.Title = Language("processocompletato")
            Else
                Window.Title = "processocompletato"
            End If

            Dim MessagError As String = ""
            If Language.ContainsKey("fattureconfermate") Then
                MessagError &= Language("fattureconfermate")
            Else
                MessagError &= "fattureconfermate"
            End If
            ' Avanzamento must hold a dash-separated pair; without it, indexing the second part
            ' throws, the catch only logs, and no confirmation window appears. The translated
            ' label is followed by the first number with no space between them.
            MessagError &= SchedaJob.Avanzamento.Split("-")(0) & " "
            If Language.ContainsKey("di") Then
                MessagError &= Language("di")
            Else
                MessagError &= "di"
            End If
            MessagError &= " " & SchedaJob.Avanzamento.Split("-")(1)

            Window.Message = MessagError

            ' The return URL keeps only the encoded app value, fixes page to 5 and then goes
            ' through GeneraUrl before being used in the OK action.
            Dim Posizione As String = "app=" & CodificaParametro(Request("app"))
            Posizione &= "&page=5"
            GeneraUrl(Posizione, False, False, True)

            Window.ActionOnOk = "window.location.href = 'default.aspx?" & Posizione & "';"

            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' effettua le operazioni al completamento dello stampa 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowAvanzamentoCompletato(NotaEsitoJob As String)

        Dim Cn As New OdbcConnection
        Dim Tr As OdbcTransaction = Nothing
        Try
            ' OK returns to page 5 of default.aspx and opens fileviewer.aspx on the file and mime
            ' type carried through the polling requests. Both are taken from the request, so they
            ' must still be present on the final poll.
            Dim ConfermaWindow As New WebWindow.ConfirmWindow(Login, "windowstampacompletata")
            ConfermaWindow.Width = 300
            ConfermaWindow.Height = 100
            ConfermaWindow.Title = Language.Translate("exportcompleto", "")
            ConfermaWindow.Message = Language.Translate("exportcompleto", "")
            Dim ActionOk As String = "window.location.href='Default.aspx?" & "app=" & CodificaParametro(Request("app")) & "&page=5';" & "window.open('fileviewer.aspx?file=" & CodificaParametro(Request("indirizzofile")) & "&mime=" & CodificaParametro((Request("mime") & "").Trim) & "');"
            ConfermaWindow.ActionOnOk = ActionOk
            Me.Controls.Add(ConfermaWindow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tr IsNot Nothing Then Tr.Rollback()
        Finally
            If Cn.State <> ConnectionState.Closed Then
                Cn.Close()
            End If
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Shows a confirmation that a process is blocked. Title and message both use the
    ''' processobloccato key.
    ''' </summary>
    Private Sub GeneraWindowProcesso()
        Try
            Dim Window As New WebWindow.ConfirmWindow(Login, "WindowProcessoBloccato")
            Window.Icon = WebWindow.ConfirmWindow.IconType.Warning
            Window.Width = 300
            Window.Height = 100
            ' Icon is assigned twice; the later Information value is the one the window keeps.
            Window.Icon = WebWindow.ConfirmWindow.IconType.Information
            If Language.ContainsKey("processobloccato") Then
                Window.Title = Language("processobloccato")
            Else
                Window.Title = "processobloccato"
            End If
            If Language.ContainsKey("processobloccato") Then
                Window.Message = Language("processobloccato")
            Else
                Window.Message = "processobloccato"
            End If

            ' OK posts azione=processobloccatoletturafolder to page 2, forwarding the three
            ' container IDs, and renders the response into container1.
            Dim Action As String = "AjaxExecute('app=" & CodificaParametro(Request("app"))
            Action &= "&page=2"
            Action &= "&azione=processobloccatoletturafolder"
            Action &= "&container1=" & CodificaParametro(Request("container1"))
            Action &= "&container2=" & CodificaParametro(Request("container2"))
            Action &= "&container3=" & CodificaParametro(Request("container3"))
            Action &= "','" & CodificaParametro(Request("container1")) & "','POST');"

            Window.ActionOnOk = Action

            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#Region "Estrazione"

    ''' <summary>
    ''' genera uno xls con i totali del documento
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraStampaRigheFatture()
        Try
            'creo il file xls
            Dim StampaXls As New ReportXlsRigheFattura(Login, Language, ListaParametri, ListaFunzioni, ListaFunzioniImpostazioniPegaso)
            Dim NomeFile As String = ""
            Dim prefatture As Boolean = False
            ' Appending a space and trimming turns a missing sezione into an empty string, so
            ' prefatture is True only for the exact value "prefatture".
            If (Request("sezione") & " ").Trim <> "" AndAlso (Request("sezione") & " ").Trim = "prefatture" Then
                prefatture = True
            End If
            NomeFile = StampaXls.GeneraXls(Request("orddettaglio"), Request("ordverso"), Request("cercanumerofattura"), Request("cercacausale"), _
                                           Request("findcliefatt"), Request("findcliesped"), Request("cercaprodotto"), _
                                           Request("cercadatafatturada"), Request("cercadatafatturaa"), prefatture, Request("finddatacreazione"), _
                                           Request("findmagazzino"), Request("findconsorzio"), Request("findassociazione"), Request("findmodpag"), Request("findagente"), Request("findcapozona"), Request("findclieint"), _
                                           Request("itaest"), Request("findassogiva"), Request("findfornitoresuggerito"))
            ' An empty file name counts as failure. The thrown key is caught by this method's own
            ' handler and logged, so no viewer window opens.
            If (NomeFile & "").Trim = "" Then
                Throw New Exception("er_GeneraXls_ReportXlsRigheFattura")
            End If

            Dim ScriptPDF As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The file name is passed through Utility.CryptData rather than CodificaParametro, and
            ' the mime type is fixed to xls; the script opens the viewer when the page renders.
            ScriptPDF.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(NomeFile) & "&mime=xls')"
            Me.Controls.Add(ScriptPDF)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Copia Documento"

    ''' <summary>
    ''' genera la window di copia 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowCopiaFatt()
        ' Needs an open company-database connection to look up the sale causali and compute the
        ' next document number. The window is built only after a number is obtained. The Finally
        ' block closes the connection on every path, including the early exit.
        Dim connection As New OdbcConnection
        Try
            connection.ConnectionString = Login.DBAziendaString
            connection.Open()

            'genero la window di conferma
            Dim Window As New WebWindow.WebWindow(Login, "windowcopia", True, Request("container2"))

            If Language.ContainsKey("copiafattura") Then
                Window.Title = Language("copiafattura")
            Else
                Window.Title = "copiafattura"
            End If

            Window.Height = 415
            Window.Width = 1050

            'genero la numerazione
            Dim ChiaviDaGenerare As ArrayList = Nothing

            ' NumDoc and AnnoNumDoc both start from the trimmed numerofattura value; NumDoc is
            ' later replaced by the computed number.
            Dim NumDoc As String = (Request("numerofattura") & "").Trim
            Dim ForzaAggiornaData As Boolean = False
            Dim DataNumDoc As Integer = 0
            If Utility.IsDate((Request("datafattura") & "").Trim) Then
                ' A valid date string is converted implicitly to an Integer, expected in
                ' eight-digit yyyyMMdd form.
                DataNumDoc = Request("datafattura")
            End If
            Dim AnnoNumDoc As String = (Request("numerofattura") & "").Trim
            Dim DataOldNumDoc As Integer = 0
            If Utility.IsDate((Request("olddatafattura") & "").Trim) Then
                DataOldNumDoc = Request("olddatafattura")
            End If
            Dim CausaleNumDoc As String = (Request("causale") & "").Trim
            Dim OldCausaleNumDoc As String = (Request("oldcausale") & "").Trim
            Dim aggiornadataoggi As Boolean = False
            ' Boolean.Parse throws on any value other than True or False, in any letter case; the
            ' exception is logged and no window is shown.
            If ListaParametri.ContainsKey("DATAFATTDATAOGGIINS") AndAlso (ListaParametri("DATAFATTDATAOGGIINS") & "").Trim <> "" Then
                aggiornadataoggi = Boolean.Parse(ListaParametri("DATAFATTDATAOGGIINS"))
            End If
            ' With the parameter set, today's date always wins and ForzaAggiornaData is raised.
            ' Otherwise the requested date is kept when valid, else today is used.
            If aggiornadataoggi Then
                DataNumDoc = DateTime.Now.ToString("yyyyMMdd")
                ForzaAggiornaData = True
            Else
                'controllo se il numero documento esistesse già oppure no su passata definizione: in quel caso i descrittivi dalla scheda
                If Utility.IsDate(Request("datafattura") & "") Then
                    DataNumDoc = Request("datafattura")
                Else
                    DataNumDoc = DateTime.Now.ToString("yyyyMMdd")
                End If
            End If
            ' The new causale must resolve to a record with a code, or the whole operation stops
            ' with a logged error naming that causale.
            Dim testataScheda As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(connection, CausaleNumDoc)
            If (testataScheda.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & CausaleNumDoc)
            End If
            Dim OldTipoDoc As String = ""
            ' The old causale is looked up only when supplied; otherwise OldTipoDoc stays empty.
            If OldCausaleNumDoc <> "" Then
                Dim oldtestata As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(connection, OldCausaleNumDoc)
                If (oldtestata.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & OldCausaleNumDoc)
                End If
                OldTipoDoc = oldtestata.TipoCausale
            End If
            ' Both the new and old date, type and causale are passed so the numbering can account
            ' for the previous definition. ChiaviDaGenerare starts as Nothing and is passed on to
            ' GeneraWindowCopiaFatt_Tabella afterwards.
            NumDoc = FunzioniPegasoWeb.calcolaNumDoc(connection, Nothing, "FATVEN", PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita, testataScheda.TipoCausale, testataScheda.Codice, _
                                                      DataNumDoc, AnnoNumDoc, DataOldNumDoc, OldTipoDoc, OldCausaleNumDoc, ChiaviDaGenerare, True, False)

            'controllo se esiste un errore di numerazione 
            If NumDoc = "" Then
                ' An empty number is reported with the counter-locked message, and the copy window
                ' is not added.
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_contatorebloccato", Request, "", "", "", "", "", ""))
                Exit Sub
            End If

            GeneraWindowCopiaFatt_Tabella(connection, Window, NumDoc, DataNumDoc, ForzaAggiornaData, testataScheda, ChiaviDaGenerare)

            ' Closing the window posts azione=sbloccacontatorefattura with the computed number to
            ' the same page. It then deactivates the key lists registered below under the same
            ' window names.
            Dim PosizioneBack As String = "app=" & CodificaParametro(Request("app"))
            PosizioneBack &= "&page=" & CodificaParametro(Request("page"))
            PosizioneBack &= "&azione=sbloccacontatorefattura"
            PosizioneBack &= "&numerofattura=" & CodificaParametro(NumDoc)
            GeneraUrl(PosizioneBack, True, False, False)
            Window.OnCloseWindow = "AjaxExecute('" & PosizioneBack & "','" & CodificaParametro(Request("container2")) & "','POST');"
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowcopia');DeActivateFunctionKeyList('toolwindowcopia');"
            Me.Controls.Add(Window)

            'associo la shortkey per chiudere la finestra
            Dim KButtonsAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the element whose ID is this control's ClientID followed by
            ' _ButtonConferma.
            KButtonsAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KButtonsAction1 As New ControlliGrafici.KeyboardManager(Login, KButtonsAction, "windowcopia")
            Me.Controls.Add(KButtonsAction1)
            Dim KButtons As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowcopia")
            Me.Controls.Add(KButtons)

            ' Two empty DIVs with fixed IDs Container4 and Container5 are appended after the
            ' window; nothing is placed in them here.
            Dim DIVContainer4 As New HtmlControls.HtmlGenericControl("DIV")
            DIVContainer4.ID = "Container4"
            Me.Controls.Add(DIVContainer4)

            Dim DIVContainer5 As New HtmlControls.HtmlGenericControl("DIV")
            DIVContainer5.ID = "Container5"
            Me.Controls.Add(DIVContainer5)

            ' The explicit close covers the normal path; the Finally check still closes the
            ' connection after an exception or the early exit.
            connection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If connection.State <> ConnectionState.Closed Then
                connection.Close()
            End If
        End Try
    End Sub


#End Region


End Class
