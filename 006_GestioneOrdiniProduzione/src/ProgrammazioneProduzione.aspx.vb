' Renders the production-scheduling confirmation window, validates quantity and date parameters
' from the request, and starts and monitors a background synchronization job. Request values pass
' through ParametroJs, which escapes them for JavaScript, and GeneraUrl, which appends container,
' date and department parameters. The resulting query strings are embedded in AjaxExecute calls,
' so the browser posts back to the same app/page with a new azione. SincronizzaDati launches the
' job and emits an aggiornaavanzamento request. While the job is running or programmed,
' GeneraWindowAvanzamento redraws a progress bar and schedules the same request again after three
' seconds; once the job completes it reloads the calendar through RicaricaCalendario. Exceptions
' are logged with Utility.LogRecord rather than rethrown, so a failing step simply adds no output.
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports ControlliGrafici
Imports PopUpRicerca
Imports WebWindow
Imports SelezionaData
Imports PWReport
Imports PWReport.Melrotro_PWReport
Imports ExcelMaker
Imports OnBarcode.Barcode
Imports GestioneOrdiniProduzione.Siberix

Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

#Region " Funzioni Generazione Tabella Linee Produzione"

#Region " Funzioni Generazione Window conferma simulazione"

    ''' <summary>
    ''' Builds the confirmation window: a header, a from/to date row and a confirm button that posts
    ''' the same action with confermato=true. The datada/dataa pieces close the JavaScript string
    ''' with ' + ... +', so the dropdowns are read at click time. This only works because Url is
    ''' later placed inside AjaxExecute('...') in single quotes.
    ''' </summary>
    Private Sub GeneraWindowConfermaSimulazProgProd_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowConfermaSimulazProgProd_Tabella_Intestazione(Window)

            ' Starts from today's date, and any non-blank anno/mese/giorno value overrides that
            ' part. Integer.Parse throws on non-numeric text, which lands in the Catch, so no
            ' table is added to the window.
            Dim CurrAnno As Integer = Date.Now.Year
            Dim CurrMese As Integer = Date.Now.Month
            Dim CurrGiorno As Integer = Date.Now.Day
            If (Request("anno") & "").Trim <> "" Then CurrAnno = Integer.Parse(Request("anno"))
            If (Request("mese") & "").Trim <> "" Then CurrMese = Integer.Parse(Request("mese"))
            If (Request("giorno") & "").Trim <> "" Then CurrGiorno = Integer.Parse(Request("giorno"))

            ' primogiorno must be exactly eight digits in yyyyMMdd form. A blank or malformed
            ' value makes ParseExact throw, and the rest of the window is skipped.
            Dim PrimoGiorno As Date = Date.ParseExact((Request("primogiorno") & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            Dim Url As String = "app=" & ParametroJs("app")
            Url = Url & "&page=" & ParametroJs("page")
            Url = Url & "&azione=" & ParametroJs("azione")
            ' PadLeftNumber is called with widths 4, 2 and 2, so the three concatenated dropdown
            ' values form a yyyyMMdd-shaped value, the same layout as primogiorno.
            Url = Url & "&datada=" & "' + PadLeftNumber($('" & ClientID & "_SelectDataDa_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelectDataDa_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelectDataDa_Giorno').value, 2) +'"
            Url = Url & "&dataa=" & "' + PadLeftNumber($('" & ClientID & "_SelectDataA_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelectDataA_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelectDataA_Giorno').value, 2) +'"
            Url = Url & "&primogiorno=" & System.Web.HttpUtility.JavaScriptStringEncode((Request("primogiorno") & "").Trim)
            Url = Url & "&sospesi=" & ParametroJs("sospesi")
            Url = Url & "&aggiornaas=true"

            Dim arrlChiave As ArrayList = Nothing
            ' Plants are loaded only when a department is in the request. Otherwise arrlChiave
            ' stays Nothing and no per-plant day parameters are forwarded.
            If (Request("repartoprod") & "").Trim <> "" Then arrlChiave = FunzioniAnagrafiche.RecuperaListaImpiantiDaReparto((Request("repartoprod") & "").Trim)

            If arrlChiave IsNot DBNull.Value AndAlso arrlChiave IsNot Nothing AndAlso arrlChiave.Count > 0 Then
                For Each chiave As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione In arrlChiave
                    ' Seven consecutive days starting at PrimoGiorno, with e from 0 to 6. Each
                    ' parameter name is the plant code, then "_Data", then the day as yyyyMMdd, so
                    ' two plants add 14 parameters. Their values are echoed from the current
                    ' request, so per-day inputs survive the confirmation round trip.
                    For e As Integer = 0 To 6
                        Dim CurrCodice As String = chiave.Codice & "_Data" & PrimoGiorno.AddDays(e).ToString("yyyyMMdd")
                        Url = Url & "&" & System.Web.HttpUtility.JavaScriptStringEncode(CurrCodice) & "=" & ParametroJs(CurrCodice)
                    Next
                Next
            End If


            ' The third True makes repartoprod come from the page's hidden department field at
            ' click time, not from this request.
            GeneraUrl(Url, True, True, True)

            Dim Table As New Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 5

            Dim RowMadre As New TableRow
            Dim CellLeft As New TableCell
            CellLeft.CssClass = "PadCell"
            Dim TableLeft As New Table
            TableLeft.CssClass = "WhiteTable"
            TableLeft.ID = "TableScegli"
            TableLeft.CellSpacing = 0
            TableLeft.CellPadding = 0
            TableLeft.Width = Unit.Percentage(100)

            '----------------------------------------------
            'DATE
            '----------------------------------------------
            Dim RowData As New TableRow
            Dim CellData As New TableCell
            CellData.Width = Unit.Percentage(5)
            CellData.ColumnSpan = 1
            CellData.CssClass = "BlueCell"
            If Language.ContainsKey("datada") Then
                CellData.Text = Language("datada")
            Else
                CellData.Text = "datada"
            End If
            RowData.Cells.Add(CellData)


            CellData = New TableCell
            CellData.Width = Unit.Percentage(20)
            CellData.ColumnSpan = 1
            ' The id SelectDataDa must stay in step with the ClientID &
            ' "_SelectDataDa_Anno/_Mese/_Giorno" element ids read by the URL script above; the
            ' same holds for SelectDataA.
            Dim SelectData As New SelezionaData.SelezionaData(Login, "SelectDataDa", ClientID & "_Container5", False)
            SelectData.Width = Unit.Pixel(100)
            ' A valid datada from the request wins; a blank or invalid one falls back to
            ' PrimoGiorno.
            If (Request("datada") & "").Trim <> "" AndAlso Utility.IsDate(Request("datada")) = True Then
                SelectData.Parse(Request("datada"))
            Else
                SelectData.Day = PrimoGiorno.Day
                SelectData.Month = PrimoGiorno.Month
                SelectData.Year = PrimoGiorno.Year
            End If

            CellData.Controls.Add(SelectData)
            RowData.Cells.Add(CellData)
            CellData = New TableCell
            CellData.Width = Unit.Percentage(5)
            CellData.ColumnSpan = 1
            CellData.CssClass = "BlueCell"
            If Language.ContainsKey("dataa") Then
                CellData.Text = Language("dataa")
            Else
                CellData.Text = "dataa"
            End If
            RowData.Cells.Add(CellData)
            CellData = New TableCell
            CellData.Width = Unit.Percentage(20)
            CellData.ColumnSpan = 1
            SelectData = New SelezionaData.SelezionaData(Login, "SelectDataA", ClientID & "_Container5", False)
            SelectData.Width = Unit.Pixel(100)
            If (Request("dataa") & "").Trim <> "" AndAlso Utility.IsDate(Request("dataa")) = True Then
                SelectData.Parse(Request("dataa"))
            Else
                ' The default end date is PrimoGiorno plus six days, matching the seven-day loop
                ' above. AddDays handles rollover, so the 28th of a 30-day month gives the 4th of
                ' the next month.
                SelectData.Day = PrimoGiorno.AddDays(6).Day
                SelectData.Month = PrimoGiorno.AddDays(6).Month
                SelectData.Year = PrimoGiorno.AddDays(6).Year
            End If
            CellData.Controls.Add(SelectData)
            RowData.Cells.Add(CellData)
            TableLeft.Rows.Add(RowData)

            RowData = New TableRow
            CellData = New TableCell
            CellData.ColumnSpan = 4
            CellData.Text = "&nbsp;"
            RowData.Cells.Add(CellData)
            TableLeft.Rows.Add(RowData)

            RowData = New TableRow
            CellData = New TableCell
            CellData.ColumnSpan = 4
            CellData.HorizontalAlign = HorizontalAlign.Right
            Dim click As New System.Web.UI.HtmlControls.HtmlInputButton
            click.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then click.Value = Language("conferma") Else click.Value = "Conferma"
            ' The click posts into container2, and the window id windowconfermasimulazione is
            ' passed along. confermato=true is appended after the client-built URL.
            click.Attributes.Add("onclick", "AjaxExecute('" & Url & "&confermato=true','" & ParametroJs("container2") & "','POST','windowconfermasimulazione');")
            CellData.Controls.Add(click)
            RowData.Cells.Add(CellData)
            TableLeft.Rows.Add(RowData)

            CellLeft.Controls.Add(TableLeft)

            RowMadre.Cells.Add(CellLeft)
            Table.Rows.Add(RowMadre)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header row with the user's icon class from Login.Icona and a localized caption. When the
    ''' Language key is missing, the key itself is shown as text.
    ''' </summary>
    Private Sub GeneraWindowConfermaSimulazProgProd_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim RowIntestazione As New TableRow
            Dim CellIcona As New TableCell
            CellIcona.Width = Unit.Pixel(60)
            Dim DivIconaLogin As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIconaLogin.Attributes.Add("Class", "IconDiv " & Login.Icona)
            CellIcona.Controls.Add(DivIconaLogin)
            RowIntestazione.Cells.Add(CellIcona)

            Dim CellRagioneSociale As New TableCell
            CellRagioneSociale.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneconfermasimula") Then
                CellRagioneSociale.Text = Language("intestazioneconfermasimula")
            Else
                CellRagioneSociale.Text = "intestazioneconfermasimula"
            End If
            RowIntestazione.Cells.Add(CellRagioneSociale)
            Table.Rows.Add(RowIntestazione)

            Table.Rows.Add(RowIntestazione)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region
#Region "Funzioni Inserimento Programmazione Produzione Singola"
    ''' <summary>
    ''' Checks a split request: qtanew, qtamax and qtasudd must be present, and they are checked in
    ''' that order. The function returns "" when new plus already split does not exceed the maximum.
    ''' For example, 30 + 80 against a maximum of 100 gives 110 and er_insmaxqta, while 20 + 80
    ''' gives exactly 100 and passes. Non-numeric input throws and yields er_ControllaDatiRichiesta.
    ''' </summary>
    Private Function ControllaInserisciSuddivisione() As String
        Try
            Dim QuantitaNew As Integer = 0
            Dim QuantitaImp As Integer = 0
            Dim QtaMax As Integer = 0
            If (Request("qtanew") & "").Trim = "" Then
                Return "er_qtanew"
            Else
                QuantitaNew = Integer.Parse((Request("qtanew") & "").Trim)
            End If
            If (Request("qtamax") & "").Trim = "" Then
                Return "er_qtamax"
            Else
                QtaMax = Integer.Parse((Request("qtamax") & "").Trim)
            End If
            If (Request("qtasudd") & "").Trim = "" Then
                Return "er_qtasudd"
            Else
                QuantitaImp = Integer.Parse((Request("qtasudd") & "").Trim)
            End If

            If QuantitaNew + QuantitaImp > QtaMax Then
                Return "er_insmaxqta"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiRichiesta"
        End Try
    End Function

    ''' <summary>
    ''' Both dates are optional. Only a present but invalid value fails, and datada is checked
    ''' first.
    ''' </summary>
    Private Function ControllaDatiConfermaSimulazProgProd() As String
        Try
            If (Request("datada") & "").Trim <> "" Then If Utility.IsDate(Request("datada")) = False Then Return "at_datada"
            If (Request("dataa") & "").Trim <> "" Then If Utility.IsDate(Request("dataa")) = False Then Return "at_dataa"

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiRichiesta"
        End Try
    End Function

    Private Function ControllaDatiConfermaSingoloProgProd() As String
        Try

            ' qtaord must be strictly positive, so 0 or -5 give at_quantitaord. qtalotto may be 0
            ' but not negative. OrElse keeps Integer.Parse off blank values, and non-numeric text
            ' falls into the Catch.
            If (Request("qtaord") & "").Trim = "" OrElse ((Request("qtaord") & "").Trim <> "" AndAlso Not (Integer.Parse((Request("qtaord") & "").Trim) > 0)) Then Return "at_quantitaord"
            If (Request("qtalotto") & "").Trim = "" OrElse ((Request("qtalotto") & "").Trim <> "" AndAlso Integer.Parse((Request("qtalotto") & "").Trim) < 0) Then Return "at_qtalotto"


            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiRichiesta"
        End Try
    End Function

#End Region

#Region "Funzioni Window Avanzamento"

    ''' <summary>
    ''' Chooses the output by job state. A key of 0 or less shows the er_jobmonitor popup. Running
    ''' or Programmed shows the progress window plus a self-polling script. Completed reloads the
    ''' calendar. Abended shows noteEsito, and Deffered shows the busy-semaphore message. Any other
    ''' state adds nothing.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento(ByVal chiaveJob As Integer)
        Try
            Dim FunzioniPegaso As New PWKernel.FunzioniPegasoWeb(Login)
            Dim JobMonitor As PWKernel.FunzioniPegasoWeb.jobMonitor = FunzioniPegaso.RecuperajobMonitor(chiaveJob)
            If JobMonitor.Chiave <= 0 Then
                Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "er_jobmonitor", Request, "", "", "", "", "", ""))
            ElseIf JobMonitor.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Running OrElse JobMonitor.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Programmed Then
                Dim Window As New WebWindow.WebWindow(Login, "windowavanzamento", True, Request("container2"))
                If Language.ContainsKey("titoloimport") Then
                    Window.Title = Language("titoloimport")
                Else
                    Window.Title = "titoloimport"
                End If
                Window.Width = 700
                Window.Height = 200
                GeneraWindowAvanzamento_Tabella(Window, JobMonitor)
                ' Closing the window deactivates the key lists registered just below under the
                ' same ids, windowavanzamento and toolwindowavanzamento.
                Window.OnCloseWindow = "DeActivateActionKeyList('windowavanzamento');DeActivateFunctionKeyList('toolwindowavanzamento');"
                Controls.Add(Window)
                '''GESTIONE PULSANTI FUNZIONALI
                Dim ButtonManagerActionKey As New KeyboardManager(Login, CType(Nothing, KeyboardManager.KeyboardButtonsListAction), "windowavanzamento")
                Controls.Add(ButtonManagerActionKey)

                Dim ButtonManagerFunctionKey As New KeyboardManager(Login, CType(Nothing, KeyboardManager.KeyboardButtonsListFunction), "toolwindowavanzamento")
                Controls.Add(ButtonManagerFunctionKey)

                Dim ScriptAggiorna As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                Dim urlAggirnaDataEstrazione As String = "app=" & ParametroJs("app")
                urlAggirnaDataEstrazione = urlAggirnaDataEstrazione & "&page=" & ParametroJs("page")
                urlAggirnaDataEstrazione = urlAggirnaDataEstrazione & "&azione=aggiornaavanzamento"
                urlAggirnaDataEstrazione = urlAggirnaDataEstrazione & "&chiavejob=" & chiaveJob
                GeneraUrl(urlAggirnaDataEstrazione, True, True, True)
                Dim ChiamataAggiorna As String = "AjaxExecute('" & urlAggirnaDataEstrazione & "','" & ParametroJs("container2") & "','POST','windowavanzamento',false);"
                ' The call is escaped with JavaScriptStringEncode so it survives inside the
                ' double-quoted setTimeout string, and it runs after 3000 ms. Each response in a
                ' running state schedules the next poll. A response in any other state emits no
                ' timer, which ends the chain.
                ScriptAggiorna.InnerHtml = ScriptAggiorna.InnerHtml & "setTimeout(""" & System.Web.HttpUtility.JavaScriptStringEncode(ChiamataAggiorna) & """,3000)"
                Controls.Add(ScriptAggiorna)
            ElseIf JobMonitor.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Completed Then
                RicaricaCalendario("")
            ElseIf JobMonitor.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Abended Then
                Controls.Add(New PWWindow(Login, Language, ListaFunzioni, JobMonitor.noteEsito, Request, "", "", "", "", "", ""))
            ElseIf JobMonitor.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.Deffered Then
                Controls.Add(New PWWindow(Login, Language, ListaFunzioni, "at_semaforooccupato", Request, "", "", "", "", "", ""))
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the header, then a three-column table. Two blank blue rows sit above and below a
    ''' middle row split 10/80/10, and the centre cell holds the progress bar.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Job As PWKernel.FunzioniPegasoWeb.jobMonitor)
        Try
            GeneraWindowAvanzamento_Tabella_Intestazione(Window)
            Dim Table As New Table
            Table.CssClass = "InTable"
            Table.CellSpacing = 0
            Table.CellPadding = 0
            Dim RowBlu As New TableRow
            Dim CellBlu As New TableCell
            CellBlu.ColumnSpan = 3
            CellBlu.CssClass = "BlueCell"
            CellBlu.Text = "&nbsp;"
            RowBlu.Cells.Add(CellBlu)
            Table.Rows.Add(RowBlu)
            RowBlu = New TableRow
            CellBlu = New TableCell
            CellBlu.ColumnSpan = 3
            CellBlu.CssClass = "BlueCell"
            CellBlu.Text = "&nbsp;"
            RowBlu.Cells.Add(CellBlu)
            Table.Rows.Add(RowBlu)

            Dim RowEname As New TableRow
            Dim CellEname As New TableCell
            CellEname.Width = Unit.Percentage(10)
            CellEname.Text = ""
            RowEname.Cells.Add(CellEname)
            CellEname = New TableCell
            CellEname.Width = Unit.Percentage(80)
            GeneraWindowAvanzamento_Tabella_Avanzamento(CellEname, Job)
            RowEname.Cells.Add(CellEname)
            CellEname = New TableCell
            CellEname.Width = Unit.Percentage(10)
            CellEname.Text = ""
            RowEname.Cells.Add(CellEname)
            Table.Rows.Add(RowEname)

            RowBlu = New TableRow
            CellBlu = New TableCell
            CellBlu.ColumnSpan = 3
            CellBlu.CssClass = "BlueCell"
            CellBlu.Text = "&nbsp;"
            RowBlu.Cells.Add(CellBlu)
            Table.Rows.Add(RowBlu)
            RowBlu = New TableRow
            CellBlu = New TableCell
            CellBlu.ColumnSpan = 3
            CellBlu.CssClass = "BlueCell"
            CellBlu.Text = "&nbsp;"
            RowBlu.Cells.Add(CellBlu)
            Table.Rows.Add(RowBlu)


            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header with a fixed Report icon, a localized explanation and a two-column "% di avanzamento"
    ''' title row.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim RowIntestazione As New TableRow
            Dim CellIcona As New TableCell
            CellIcona.Width = Unit.Pixel(60)
            Dim DivIconaLogin As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIconaLogin.Attributes.Add("class", "IconDiv Report")
            CellIcona.Controls.Add(DivIconaLogin)
            RowIntestazione.Cells.Add(CellIcona)

            Dim CellRagioneSociale As New TableCell
            CellRagioneSociale.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazioneimport") Then
                CellRagioneSociale.Text = Language("spiegazioneimport")
            Else
                CellRagioneSociale.Text = "spiegazioneimport"
            End If
            RowIntestazione.Cells.Add(CellRagioneSociale)
            Table.Rows.Add(RowIntestazione)


            '''RIGA TITOLO
            RowIntestazione = New TableRow
            RowIntestazione.CssClass = "HeaderRow"
            Dim cellHeader As New TableHeaderCell
            cellHeader.ColumnSpan = 2
            cellHeader.Text = "% di avanzamento"
            RowIntestazione.Cells.Add(cellHeader)
            Table.Rows.Add(RowIntestazione)


            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Job.Avanzamento is read as "done-total", and percent = done * 100 / total. For example,
    ''' "45-180" gives 25%, and the inner bar is 25 * 5 = 125px of the 500px outer bar, so 100%
    ''' fills it exactly.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella_Avanzamento(ByRef CellPrincipale As TableCell, ByVal Job As PWKernel.FunzioniPegasoWeb.jobMonitor)
        Try
            Dim avanzamento As Double = 0
            ' Without a dash, or with a zero part, the progress stays 0 and the bar shows
            ' INIZIALIZZAZIONE. Extra dashed parts after the second are ignored. Non-numeric parts
            ' make the implicit conversion throw, and the bar is not added.
            If (Job.Avanzamento & "").Trim.Split("-").Count > 1 Then
                Dim chiaveElab As Integer = (Job.Avanzamento & "").Trim.Split("-")(0)
                Dim qta As Integer = (Job.Avanzamento & "").Trim.Split("-")(1)
                If chiaveElab > 0 AndAlso qta > 0 Then
                    avanzamento = (chiaveElab * 100) / qta
                End If
            End If
            Dim Table As New Table
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 2
            Table.CellSpacing = 2

            Dim RowPrincipale As New TableRow
            Dim CellCentrale As New TableCell
            CellCentrale.HorizontalAlign = HorizontalAlign.Center
            Dim DivBarraEsterno As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivBarraEsterno.Attributes.Add("class", "DivAvanzamentoEsterno")
            DivBarraEsterno.Attributes.Add("style", "width:500px")
            Dim DivBarraInterno As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivBarraInterno.Attributes.Add("class", "DivAvanzamentoInterno")
            If avanzamento = 0 Then
                DivBarraInterno.InnerHtml = "INIZIALIZZAZIONE"
            Else
                DivBarraInterno.InnerHtml = CInt(Math.Round(avanzamento, 0)) & "%"
            End If
            DivBarraInterno.Attributes.Add("style", "width:" & CInt(Math.Round(avanzamento, 0)) * 5 & "px")
            DivBarraEsterno.Controls.Add(DivBarraInterno)
            CellCentrale.Controls.Add(DivBarraEsterno)
            RowPrincipale.Cells.Add(CellCentrale)
            Table.Rows.Add(RowPrincipale)


            CellPrincipale.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region



    ''' <summary>
    ''' Emits a script that reloads the calendar (azione caricatabella) into container1 and passes
    ''' Informazioni JavaScript-escaped. RepartoProd is False, so the department is echoed from this
    ''' request instead of being read from the page field.
    ''' </summary>
    Private Sub RicaricaCalendario(ByVal Informazioni As String)
        Try
            Dim Script As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & ParametroJs("app")
            Url = Url & "&page=" & ParametroJs("page")
            Url = Url & "&azione=caricatabella"
            Url = Url & "&informazioni=" & System.Web.HttpUtility.JavaScriptStringEncode(Informazioni & "")

            GeneraUrl(Url, True, True, False)

            Script.InnerHtml = "AjaxExecute('" & Url & "','" & ParametroJs("container1") & "','POST');"
            Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Extends Url in place through ByRef. Container adds container1 to container3, and MeseAnno
    ''' adds anno, mese and giorno. With RepartoProd the department is read from the hidden field at
    ''' click time; otherwise it is copied from the request.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean, ByVal MeseAnno As Boolean, ByVal RepartoProd As Boolean)
        Try
            If Container Then
                Url = Url & "&container1=" & ParametroJs("container1")
                Url = Url & "&container2=" & ParametroJs("container2")
                Url = Url & "&container3=" & ParametroJs("container3")
            End If

            If MeseAnno Then
                Url = Url & "&anno=" & ParametroJs("anno")
                Url = Url & "&mese=" & ParametroJs("mese")
                Url = Url & "&giorno=" & ParametroJs("giorno")
            End If

            If RepartoProd Then
                ' The '+...+' splice only produces valid script when Url ends up inside a
                ' single-quoted JavaScript literal, as every caller here does.
                Url = Url & "&repartoprod='+encodeURIComponent($('" & ClientID & "_RicercaCercaReparto_Hidden').value)+'"
            Else
                Url = Url & "&repartoprod=" & ParametroJs("repartoprod")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the request value, or "" when it is absent, escaped so it can sit inside a
    ''' JavaScript string literal.
    ''' </summary>
    Private Function ParametroJs(ByVal Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function

    ''' <summary>
    ''' Launches the batch job, then immediately emits an aggiornaavanzamento call with
    ''' lanciato=true and the new chiavejob. Polling then continues through GeneraWindowAvanzamento.
    ''' A negative key raises er_LanciaJob. The Catch logs it and reloads the calendar with the
    ''' incoming informazioni.
    ''' </summary>
    Private Sub SincronizzaDati()
        Try
            Dim Programma As String = ""
            Programma = Programma & "SincronizzazionePegaso"

            Dim FunzioniPegaso As New PWKernel.FunzioniPegasoWeb(Login)
            ' Only a negative key counts as a launch failure here. A returned 0 passes, and
            ' GeneraWindowAvanzamento reports it later as er_jobmonitor because its key is not
            ' above 0.
            Dim chiaveJob As Integer = FunzioniPegaso.LanciaJob(0, "Melrotro_ImportAS400", PWKernel.FunzioniPegasoWeb.jobsType.Batch, Login.Azienda, Login.Utente, Date.Now, Login.SessionID, Programma, "", "", "", True, 0, 0)
            If chiaveJob < 0 Then
                Throw New Exception("er_LanciaJob")
            End If

            Dim ScriptAggiorna As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ScriptAggiorna.InnerHtml = ScriptAggiorna.InnerHtml & "AjaxExecute('app=" & ParametroJs("app")
            ScriptAggiorna.InnerHtml = ScriptAggiorna.InnerHtml & "&page=" & ParametroJs("page")
            ScriptAggiorna.InnerHtml = ScriptAggiorna.InnerHtml & "&azione=aggiornaavanzamento"
            ScriptAggiorna.InnerHtml = ScriptAggiorna.InnerHtml & "&lanciato=true"
            ScriptAggiorna.InnerHtml = ScriptAggiorna.InnerHtml & "&chiavejob=" & chiaveJob
            Dim Url As String = ""
            ' GeneraUrl starts from an empty string, so its leading "&container1=..." joins
            ' directly onto the script text built above. The department is copied from the current
            ' request.
            GeneraUrl(Url, True, True, False)
            ScriptAggiorna.InnerHtml = ScriptAggiorna.InnerHtml & Url
            ' The final false argument matches the one used in the polling call.
            ScriptAggiorna.InnerHtml = ScriptAggiorna.InnerHtml & "','" & ParametroJs("container2") & "','POST',null,false);"

            Controls.Add(ScriptAggiorna)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario(Request("informazioni"))
        End Try
    End Sub

#End Region

End Class
