' Builds parts of a web user control around the print-configuration table tm_config_xstampa and
' around monitored background jobs. It renders a grid of up to 50 rows with a non-empty ESITO,
' asks for confirmation before emptying the table and then deletes every row in one transaction.
' It produces XLS files (an import template and a filtered report) that open through
' fileviewer.aspx. It also shows a progress window that re-posts itself every 3000 ms while a job
' is waiting or running. Return query strings are built from Request values and passed to
' GeneraUrl before they are embedded in client script. Exceptions are logged with
' Utility.LogRecord and then either swallowed or shown in a PWWindow.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports WebWindow

Imports ControlliGrafici
Imports PWKernel
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports GestioneOrdiniProduzione
Imports OnBarcode.Barcode.BarcodeScanner
Imports Siberix.ReportWriter
Imports System.IO

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Parameter map that GeneraReportXLS passes unchanged to the ReportXlsconfigurazioni
    ''' constructor.
    ''' </summary>
    Dim ListaParametri As Dictionary(Of String, String)

#Region "Classe Delegata IU - Avanzamento"

    ''' <summary>
    ''' Returns one table row per record and five columns sized 10/30/15/15/30 percent, so the
    ''' widths add up to the full 100% table width. On any exception it logs and returns Nothing, so
    ''' a caller must handle a missing table.
    ''' </summary>
    Private Function GeneraWindowRigheTemp_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Tool As ControlliGrafici.ToolBar) As System.Web.UI.WebControls.Table
        Try
            Dim ChiaveSelect As String = ""
            Dim ChiaveProduzione As String = ""

            Dim TableProduzione As New System.Web.UI.WebControls.Table
            TableProduzione.ID = "TableRigheSosp"
            TableProduzione.CssClass = "CoolGridSmall"
            TableProduzione.Width = Unit.Percentage(100)
            TableProduzione.CellSpacing = 0
            TableProduzione.CellPadding = 0
            Dim RigaProduzione As System.Web.UI.WebControls.TableRow = Nothing
            Dim CellaProduzione As System.Web.UI.WebControls.TableCell = Nothing

            Dim Comando As Odbc.OdbcCommand = Nothing
            Dim CheckSelezione As System.Web.UI.HtmlControls.HtmlInputCheckBox = Nothing

            Dim Istruzione As String = ""

            'Eseguo Query
            Istruzione = ""
            ' The 50-row cap depends on the SQL dialect. MSSQL gets TOP right after SELECT, and
            ' MySQL gets LIMIT appended after ORDER BY further down.
            Select Case Login.DBType
                Case TelnoVan.TelnoVan.DBType.MySQL
                    Istruzione = "SELECT * "
                Case TelnoVan.TelnoVan.DBType.MSSQL
                    Istruzione = "SELECT TOP 50 * "
            End Select
            ' Under SQL three-valued logic, rows whose ESITO is NULL fail the <> '' test as well,
            ' so only rows with a non-empty outcome text are listed.
            Istruzione += " FROM tm_config_xstampa WHERE ESITO <> ''"
            ' The ordering is applied before the cap, so the grid shows the first 50 rows by
            ' product and then by key.
            Istruzione += " ORDER BY PRODOTTO, CHIAVE "
            Select Case Login.DBType
                Case TelnoVan.TelnoVan.DBType.MySQL
                    Istruzione += " LIMIT 50"
                Case TelnoVan.TelnoVan.DBType.MSSQL
            End Select

            Dim AdapterProduzione As New Odbc.OdbcDataAdapter(Istruzione, DBData)
            Dim TableProduzioneErr As New System.Data.DataTable
            AdapterProduzione.Fill(TableProduzioneErr)

            'Ciclo di popolamento
            For Each row In TableProduzioneErr.Rows
                ' ChiaveProduzione is reset for each record so that one row's labels do not leak
                ' into the next.
                RigaProduzione = New System.Web.UI.WebControls.TableRow
                ChiaveSelect = ""
                ChiaveProduzione = ""

                'Tipologia -TIPOLOGIA -ddt fornitore, ordine acquisto, ordinecliente
                CellaProduzione = New System.Web.UI.WebControls.TableCell
                CellaProduzione.Width = Unit.Percentage(10)
                CellaProduzione.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Left
                CellaProduzione.CssClass = "textTruncate LinkCell"
                ' Appending "" turns a DBNull or Nothing field into an empty string, so Trim never
                ' runs on a missing value. The same idiom guards every column read below.
                If (row("TIPOLOGIA") & "").trim <> "" Then
                    Dim Val = (row("TIPOLOGIA") & "").trim
                    ' Each known type constant maps to a language key. The label is the translated
                    ' text when Language holds the key, otherwise the bare key. If no branch
                    ' matches, the cell stays empty because of the reset at the top of the loop.
                    If Val = PWKernel.FunzioniStampe.Tipologia.Generica Then
                        ChiaveProduzione = If(Language.ContainsKey("generica"), Language.Item("generica"), "generica")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.DDTFornitore Then
                        ChiaveProduzione = If(Language.ContainsKey("ddtfornitore"), Language.Item("ddtfornitore"), "ddtfornitore")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.ProduzioneInterna Then
                        ChiaveProduzione = If(Language.ContainsKey("produzioneinterna"), Language.Item("produzioneinterna"), "produzioneinterna")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.OrdineProduzione Then
                        ChiaveProduzione = If(Language.ContainsKey("ordineproduzione"), Language.Item("ordineproduzione"), "ordineproduzione")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.OrdineTerzista Then
                        ChiaveProduzione = If(Language.ContainsKey("ordineterzista"), Language.Item("ordineterzista"), "ordineterzista")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.OrdineAcquisto Then
                        ChiaveProduzione = If(Language.ContainsKey("ordineacquisto"), Language.Item("ordineacquisto"), "ordineacquisto")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.DocAllestimento Then
                        ChiaveProduzione = If(Language.ContainsKey("docallestimento"), Language.Item("docallestimento"), "docallestimento")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.DocDDTVen Then
                        ChiaveProduzione = If(Language.ContainsKey("docddtven"), Language.Item("docddtven"), "docddtven")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.DocOrdCli Then
                        ChiaveProduzione = If(Language.ContainsKey("docordter"), Language.Item("docordter"), "docordter")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.DocFattVen Then
                        ChiaveProduzione = If(Language.ContainsKey("docfatven"), Language.Item("docfatven"), "docfatven")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.EtichettaVettore Then
                        ChiaveProduzione = If(Language.ContainsKey("etichvettore"), Language.Item("etichvettore"), "etichvettore")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.Ubicazione Then
                        ChiaveProduzione = If(Language.ContainsKey("ubicazioni"), Language.Item("ubicazioni"), "ubicazioni")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.EtichettaPklist Then
                        ChiaveProduzione = If(Language.ContainsKey("etichpklist"), Language.Item("etichpklist"), "etichpklist")
                    ElseIf Val = PWKernel.FunzioniStampe.Tipologia.TrasportoMerci Then
                        ChiaveProduzione = If(Language.ContainsKey("trasportomerci"), Language.Item("trasportomerci"), "trasportomerci")
                    End If
                End If

                ' Text and tooltip carry the same value, so a label cut short by the textTruncate
                ' class can still be read in full on hover.
                CellaProduzione.Text = ChiaveProduzione
                CellaProduzione.ToolTip = ChiaveProduzione
                RigaProduzione.Cells.Add(CellaProduzione)

                ' Prodotto
                CellaProduzione = New System.Web.UI.WebControls.TableCell
                CellaProduzione.Width = Unit.Percentage(30)
                CellaProduzione.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Left
                CellaProduzione.CssClass = "textTruncate LinkCell"
                ' Double-clicking the cell opens the product page in a tab. The code is filtered
                ' by ValidateString with NoHtml on the server and wrapped in encodeURIComponent on
                ' the client before it becomes the codice parameter. The handler is attached even
                ' when PRODOTTO is empty.
                CellaProduzione.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=38&codice='+ encodeURIComponent('" & Utility.ValidateString(row("PRODOTTO") & "", TelnoVan.TelnoVan.MatchType.NoHtml) & "') + '&modalitascheda=visualizza", ""))
                If (row("PRODOTTO") & "").trim <> "" Then
                    ' The label joins the trimmed code, " - ", the value Utility.GetCodeValue
                    ' returns for that code from an_prod, and a trailing space. For example, code
                    ' A1 with a returned value of Bolt gives "A1 - Bolt ".
                    ChiaveProduzione = (row("PRODOTTO") & "").trim & " - " & Utility.GetCodeValue(DBData, "an_prod", (row("PRODOTTO") & "").trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & " "
                Else
                    ChiaveProduzione = ""
                End If
                CellaProduzione.Text = ChiaveProduzione
                CellaProduzione.ToolTip = ChiaveProduzione
                RigaProduzione.Cells.Add(CellaProduzione)

                'Modalita Copie 
                '    stampala una volta per prodotto
                '    stampala una volta per collo/toner
                CellaProduzione = New System.Web.UI.WebControls.TableCell
                CellaProduzione.Width = Unit.Percentage(15)
                CellaProduzione.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Left
                CellaProduzione.CssClass = "textTruncate LinkCell"
                ' The copy mode constants Nessuno, PerPezzo and PerImballo map to the language
                ' keys nessuno, perpezzo and perimballo. Translation falls back to the key, as in
                ' the type column.
                If (row("MODCOPIE") & "").trim <> "" Then
                    Dim Val = (row("MODCOPIE") & "").trim
                    If Val = PWKernel.FunzioniStampe.enumModalitaCopie.Nessuno Then
                        ChiaveProduzione = If(Language.ContainsKey("nessuno"), Language.Item("nessuno"), "nessuno")
                    ElseIf Val = PWKernel.FunzioniStampe.enumModalitaCopie.PerPezzo Then
                        ChiaveProduzione = If(Language.ContainsKey("perpezzo"), Language.Item("perpezzo"), "perpezzo")
                    ElseIf Val = PWKernel.FunzioniStampe.enumModalitaCopie.PerImballo Then
                        ChiaveProduzione = If(Language.ContainsKey("perimballo"), Language.Item("perimballo"), "perimballo")
                    End If
                End If
                CellaProduzione.Text = ChiaveProduzione
                CellaProduzione.ToolTip = ChiaveProduzione
                RigaProduzione.Cells.Add(CellaProduzione)

                'Sovrascrivi
                ' [0, Usa default stampante= No]
                '[1, Usa default stampante -Si]
                CellaProduzione = New System.Web.UI.WebControls.TableCell
                CellaProduzione.Width = Unit.Percentage(15)
                CellaProduzione.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Left
                CellaProduzione.CssClass = "textTruncate LinkCell"
                ' SovrascriviDefault.Off is labelled with the key usadefault and On with the key
                ' sovrascrivi.
                If (row("SOVRASCRIVI") & "").trim <> "" Then
                    Dim Val = (row("SOVRASCRIVI") & "").trim
                    If Val = PWKernel.FunzioniStampe.SovrascriviDefault.Off Then
                        ChiaveProduzione = If(Language.ContainsKey("usadefault"), Language.Item("usadefault"), "usadefault")
                    ElseIf Val = PWKernel.FunzioniStampe.SovrascriviDefault.On Then
                        ChiaveProduzione = If(Language.ContainsKey("sovrascrivi"), Language.Item("sovrascrivi"), "sovrascrivi")
                    End If
                End If
                CellaProduzione.Text = ChiaveProduzione
                CellaProduzione.ToolTip = ChiaveProduzione
                RigaProduzione.Cells.Add(CellaProduzione)


                'Esito
                CellaProduzione = New System.Web.UI.WebControls.TableCell
                CellaProduzione.Width = Unit.Percentage(30)
                CellaProduzione.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Left
                CellaProduzione.CssClass = "textTruncate LinkCell"
                ' Cleared here because the outcome text is built up by concatenation in the loop
                ' below.
                ChiaveProduzione = ""
                If (row("ESITO") & "").trim <> "" Then
                    ' ESITO holds comma-separated codes. Each non-blank item is trimmed,
                    ' translated when Language has it, and followed by a comma. For example, "
                    ' er_a , ,x", where er_a translates to "Error A", builds "Error A,x,", which
                    ' becomes "Error A,x" after the trim below.
                    For Each item As String In (row("ESITO") & "").trim.Split(",")
                        If (item & "").Trim() <> "" Then
                            ChiaveProduzione &= If(Language.ContainsKey((item & "").Trim), Language.Item((item & "").Trim), (item & "").Trim)
                            ChiaveProduzione &= ","
                        End If
                    Next
                End If
                ' TrimEnd removes every trailing comma, leaving the joined list without a final
                ' separator.
                If ChiaveProduzione.EndsWith(",") Then
                    ChiaveProduzione = ChiaveProduzione.TrimEnd(","c)
                End If
                CellaProduzione.Text = ChiaveProduzione
                CellaProduzione.ToolTip = ChiaveProduzione
                RigaProduzione.Cells.Add(CellaProduzione)


                ' The row is appended only after all five cells exist, so every grid row has the
                ' same column layout.
                TableProduzione.Rows().Add(RigaProduzione)
            Next

            Return TableProduzione
        Catch ex As Exception
            ' A failure part-way through drops the whole table instead of returning partial rows.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Classe Delegata - Avanzamento"

    ''' <summary>
    ''' Adds a 300x100 yes/no window asking whether to delete the temporary rows. Both answers post
    ''' back to the same app, page and azione into the container3 panel, differing only in
    ''' confermato=true or confermato=false.
    ''' </summary>
    Private Sub GeneraWindowEliminaTemporanea()
        Try
            Dim WindowElimina As New QuestionWindow(Login, "windoweliminatemp")
            WindowElimina.Width = 300
            WindowElimina.Height = 100
            If Language.ContainsKey("eliminatemp") Then
                WindowElimina.Title = Language.Item("eliminatemp")
            Else
                WindowElimina.Title = "eliminatemp"
            End If

            If Language.ContainsKey("domandaeliminatemp") Then
                ' The text is appended with += so any message the window already carries is kept
                ' in front of the question.
                WindowElimina.Message += Language.Item("domandaeliminatemp")
            Else
                WindowElimina.Message += "domandaeliminatemp"
            End If


            Dim PaginaRitorno As String = "app=" & Request("app")
            PaginaRitorno &= "&page=" & Request("page")
            PaginaRitorno &= "&azione=" & Request("azione")
            ' GeneraUrl receives the return query string before it is embedded, so its handling
            ' applies to both the yes and the no action.
            GeneraUrl(PaginaRitorno, True, True, False, True)

            ' JavaScriptStringEncode escapes quotes and backslashes, so the query string and the
            ' container id cannot end the single-quoted JavaScript literals early.
            WindowElimina.ActionOnYes = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(PaginaRitorno) & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container3") & "") & "','POST');"
            WindowElimina.ActionOnNo = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(PaginaRitorno) & "&confermato=false','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container3") & "") & "','POST');"
            Me.Controls.Add(WindowElimina)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection to the company database and deletes every row of tm_config_xstampa,
    ''' since there is no WHERE clause, inside one transaction. After commit and close it reloads
    ''' the main view. On failure it shows the error message and rolls back.
    ''' </summary>
    Private Sub EliminaTemporanee()
        Dim DBData As New Odbc.OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Transazione = DBData.BeginTransaction
            Dim Comando As Odbc.OdbcCommand = Nothing
            Dim Istruzione As String = ""

            'Eliminazione dati
            Istruzione = "DELETE FROM tm_config_xstampa"
            Comando = New OdbcCommand(Istruzione, DBData, Transazione)
            ' ExecuteNonQuery returns the number of affected rows, so an already empty table
            ' returns 0 and still counts as success. Only a negative result raises
            ' er_EliminaTemporanee, which is then shown to the user as the PWWindow message.
            If Comando.ExecuteNonQuery() < 0 Then Throw New Exception("er_EliminaTemporanee")

            Transazione.Commit()
            DBData.Close()
            ' The main view is reloaded only after the delete has been committed and the
            ' connection closed.
            RicaricaPrincipale(True)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error window is added before the rollback, so the user sees the message even if
            ' the rollback itself fails.
            Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, ex.Message, Request, "", "", "", "", "", ""))
            If Transazione IsNot Nothing Then Transazione.Rollback()
        Finally
            ' The state check avoids closing a second time after the successful path has already
            ' closed the connection, while still closing it on every failure path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Has TemplateImportConfigLabels generate an XLS template, then emits a script that opens it
    ''' and posts back with azione=importaxls into container2. The post carries the current tempfile
    ''' and originaluploadedfile values. An empty file name raises er_GeneraStampa, which is only
    ''' logged, so no script is emitted.
    ''' </summary>
    Private Sub GeneraStampaTemplateImport()
        Try

            'nella pagina ritorno opero l'import
            'preparo la pagina di ritorno che dovra aprire questa dopo il download
            Dim PaginaRitorno As String = "app=" & Request("app")
            PaginaRitorno &= "&page=" & (Request("page") & "").Trim
            PaginaRitorno &= "&azione=importaxls"
            PaginaRitorno &= "&tempfile=" & Request("tempfile")
            ' The original upload name is filtered by ValidateString with NoHtml before it enters
            ' the query string, while tempfile is forwarded exactly as received.
            PaginaRitorno &= "&originaluploadedfile=" & Utility.ValidateString(Request("originaluploadedfile"), TelnoVan.TelnoVan.MatchType.NoHtml)
            GeneraUrl(PaginaRitorno, True, True, False, True)

            'recuperare il full path
            Dim NomeFile As String = ""


            Dim ExcelObject As New TemplateImportConfigLabels(Login)
            NomeFile = ExcelObject.GeneraXls

            If (NomeFile & "").Trim = "" Then Throw New Exception("er_GeneraStampa")

            Dim ScriptSource As System.Web.UI.HtmlControls.HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            ' The file path travels to fileviewer.aspx only in the form produced by
            ' Utility.CryptData. In the same script the download window opens first and then the
            ' container2 panel is reloaded with the return page.
            ScriptSource.InnerHtml = "window.open('" & "fileviewer.aspx" & "?file=" & Utility.CryptData(NomeFile) & "&mime=xls" & "');" & _
                                                            "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(PaginaRitorno) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST')"
            Me.Controls.Add(ScriptSource)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the request's search filters (state, type, reason, product, element, copies,
    ''' overwrite, printer) and its ordering fields orddettaglio and ordverso to
    ''' ReportXlsconfigurazioni.GeneraStampa. It opens the resulting file in a new window. An empty
    ''' file name is treated as a failure and only logged.
    ''' </summary>
    Private Sub GeneraReportXLS()
        Try
            Dim NomeFile As String = ""

            Dim ReportObject As New ReportXlsconfigurazioni(Login, Language, ListaFunzioni, ListaParametri)
            NomeFile = ReportObject.GeneraStampa(Request("cercastato"), Request("cercatipo"), Request("cercacausale"), Request("cercaprodotto"), Request("cercaelemento"), Request("cercacopie"), Request("cercasovrascrivi"), Request("cercastampante"), Request("orddettaglio"), Request("ordverso"))
            If (NomeFile & "").Trim = "" Then Throw New Exception("er_GeneraStampa")

            Dim ScriptSource As System.Web.UI.HtmlControls.HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            ScriptSource.InnerHtml = "window.open('" & "fileviewer.aspx" & "?file=" & Utility.CryptData(NomeFile) & "&mime=xls" & "');"
            Me.Controls.Add(ScriptSource)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses what to show from the monitored job's state. Waiting or running jobs get a progress
    ''' window that schedules its own refresh, and error states get a message. Any other state adds
    ''' no control at all. Each refresh calls back with azione=aggiornaavanzamento and the same
    ''' chiavejob, so the window is rebuilt every 3000 ms until the state changes.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento(ByVal chiaveJob As Integer)
        Try

            Dim job As PWKernel.FunzioniPegasoWeb.jobMonitor = FunzioniPegasoWeb.RecuperajobMonitor(chiaveJob)

            ' A key of zero or less means no job record was found for chiaveJob, so the generic
            ' er_jobmonitor message is shown instead.
            If Not job.Chiave > 0 Then
                Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_jobmonitor", Request, "", "", "", "", "", ""))
            Else
                If job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.inAttesa OrElse job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.inEsecuzione Then
                    Dim WindowAvanzamento As New WebWindow.WebWindow(Login, "windowavanzamento", True, Request("container2"))
                    If Language.ContainsKey("importazionerighe") Then
                        WindowAvanzamento.Title = Language.Item("importazionerighe")
                    Else
                        WindowAvanzamento.Title = "importazionerighe"
                    End If
                    WindowAvanzamento.Width = 700
                    WindowAvanzamento.Height = 200
                    GeneraWindowAvanzamento_Tabella(WindowAvanzamento, job)
                    ' Closing the window deactivates the two keyboard lists registered just below
                    ' under the same ids, windowavanzamento and toolwindowavanzamento.
                    WindowAvanzamento.OnCloseWindow = "DeActivateActionKeyList('windowavanzamento');DeActivateFunctionKeyList('toolwindowavanzamento');"
                    Me.Controls.Add(WindowAvanzamento)

                    ' Both keyboard managers are built with a Nothing button list. They only
                    ' register the ids that the close handler later deactivates.
                    Dim ActionList As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowavanzamento")
                    Me.Controls.Add(ActionList)

                    Dim FunctionList As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowavanzamento")
                    Me.Controls.Add(FunctionList)

                    'Effetuo la chiamata ajax per aggiornare lo stato avanzamento
                    Dim ScriptSource As System.Web.UI.HtmlControls.HtmlGenericControl = New HtmlGenericControl("SCRIPT")
                    Dim PaginaRitorno As String = "app=" & Request("app")
                    PaginaRitorno &= "&page=" & Request("page")
                    PaginaRitorno &= "&azione=aggiornaavanzamento"
                    PaginaRitorno &= "&chiavejob=" & chiaveJob
                    PaginaRitorno &= "&modo=" & Request("modo")
                    PaginaRitorno &= "&kimport=" & Request("kimport")
                    GeneraUrl(PaginaRitorno, True, True, False, True)

                    ' The values are encoded twice because the AjaxExecute call sits in single
                    ' quotes inside a double-quoted string that setTimeout evaluates later. A
                    ' quote ' first becomes \' and then \\\'. Parsing the outer literal yields \'
                    ' and the timed evaluation yields '. The refresh targets container2 and passes
                    ' the windowavanzamento element.
                    ScriptSource.InnerHtml += "setTimeout(""AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.JavaScriptStringEncode(PaginaRitorno)) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")) & "','POST',windowavanzamento,false);"",3000)"

                    Me.Controls.Add(ScriptSource)


                ElseIf job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.eseguitoInErrore Then
                    ' For unhandled job errors, the job's result notes go to the completion
                    ' window.
                    GeneraWindowAvanzamentoCompletato(job.noteEsito)
                ElseIf job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.eseguitoInErroreGestito Then
                    ' Handled job errors show the job's notes directly as the message.
                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, job.noteEsito, Request, "", "", "", "", "", ""))
                ElseIf job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.semaforoRosso Then
                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "at_semaforooccupato", Request, "", "", "", "", "", ""))
                End If

            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Adds the heading through GeneraWindowAvanzamento_Tabella_Intestazione, then a five-row
    ''' table. It has two full-width spacer rows, a middle row split 10/80/10 whose centre cell
    ''' holds the job's progress, and two more spacers.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Job As PWKernel.FunzioniPegasoWeb.jobMonitor)
        Try
            'Header con campi note

            GeneraWindowAvanzamento_Tabella_Intestazione(Window)

            'Append Avanzamento

            Dim TableAvanzamento As New Table
            TableAvanzamento.CssClass = "InTable"
            TableAvanzamento.CellSpacing = 0
            TableAvanzamento.CellPadding = 0
            Dim RowAvanzamento As TableRow = New TableRow
            Dim CellAvanzamento As TableCell

            CellAvanzamento = New TableCell
            ' The span of 3 matches the three cells of the middle row. The &nbsp; gives the
            ' otherwise empty spacer cell content so the BlueCell band is rendered.
            CellAvanzamento.ColumnSpan = 3
            CellAvanzamento.CssClass = "BlueCell"
            CellAvanzamento.Text = "&nbsp;"
            RowAvanzamento.Cells.Add(CellAvanzamento)
            TableAvanzamento.Rows().Add(RowAvanzamento)


            RowAvanzamento = New TableRow
            CellAvanzamento = New TableCell
            CellAvanzamento.ColumnSpan = 3
            CellAvanzamento.CssClass = "BlueCell"
            CellAvanzamento.Text = "&nbsp;"
            RowAvanzamento.Cells.Add(CellAvanzamento)
            TableAvanzamento.Rows().Add(RowAvanzamento)

            RowAvanzamento = New TableRow
            CellAvanzamento = New TableCell
            CellAvanzamento.Width = Unit.Percentage(10)
            CellAvanzamento.Text = ""
            RowAvanzamento.Cells.Add(CellAvanzamento)

            CellAvanzamento = New TableCell
            CellAvanzamento.Width = Unit.Percentage(80)
            ' The centre cell is filled from the job by
            ' GeneraWindowAvanzamento_Tabella_Avanzamento.
            GeneraWindowAvanzamento_Tabella_Avanzamento(CellAvanzamento, Job)
            RowAvanzamento.Cells.Add(CellAvanzamento)

            CellAvanzamento = New TableCell
            CellAvanzamento.Width = Unit.Percentage(10)
            CellAvanzamento.Text = ""
            RowAvanzamento.Cells.Add(CellAvanzamento)
            TableAvanzamento.Rows().Add(RowAvanzamento)

            RowAvanzamento = New TableRow
            CellAvanzamento = New TableCell
            CellAvanzamento.ColumnSpan = 3
            CellAvanzamento.CssClass = "BlueCell"
            CellAvanzamento.Text = "&nbsp;"
            RowAvanzamento.Cells.Add(CellAvanzamento)
            TableAvanzamento.Rows().Add(RowAvanzamento)


            RowAvanzamento = New TableRow
            CellAvanzamento = New TableCell
            CellAvanzamento.ColumnSpan = 3
            CellAvanzamento.CssClass = "BlueCell"
            CellAvanzamento.Text = "&nbsp;"
            RowAvanzamento.Cells.Add(CellAvanzamento)
            TableAvanzamento.Rows().Add(RowAvanzamento)

            ' The table is attached only at the end, so a failure in between leaves at most the
            ' heading in the window.
            Window.Controls.Add(TableAvanzamento)

        Catch ex As Exception
            ' Exceptions are logged and swallowed, so the caller still adds the window even if its
            ' body is incomplete.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
