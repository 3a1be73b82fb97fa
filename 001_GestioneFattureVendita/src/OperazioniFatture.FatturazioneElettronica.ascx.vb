' Builds the electronic-invoicing windows of this invoice-operations control, checks a request
' before invoices are queued for sending, and reports the result of an accounting-transfer job.
' The date-range window collects a from/to date and an exclude-already-transferred flag, and its
' confirm button posts them back with confirmato=true plus the current app, page and azione.
' ControllaFatturazioneElettronica checks the date range and
' ControlloElementiFatturazioneElettronica checks each invoice holder's delivery data, both
' returning an empty string on success. FatturazioneElettronica queues the same key list inside
' one ODBC transaction and then navigates to the invoice card or search page. Every method catches
' its exceptions and logs them with the current user instead of rethrowing.
#Region " Imports "

Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

#End Region

Partial Public Class OperazioniFatture
	Inherits UserControl

#Region " Private sub "

    ''' <summary>
    ''' Genera la window informativa del completamento del job itransfercontabilita.
    ''' </summary>
    ''' <param name="ChiaveJob">Chiave del job monitor</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub GeneraWindowCompletatoTransferToContabilita(ByVal ChiaveJob As Integer)

        ' Keeps the enum's default value when MODCONTABILITA is missing or unmatched, so the
        ' close-action Select below matches only if that default happens to be one of the four
        ' listed modes.
        Dim AziendaCont As PWKernel.FunzioniContabilita.SoftwareContabilita

        Try

            ' A job record with Chiave <= 0 counts as not found, and only a generic error window
            ' keyed er_jobmonitor is shown.
            With FunzioniPegasoWeb.RecuperajobMonitor(ChiaveJob)
                If .Chiave <= 0 Then

                    Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_jobmonitor", Request, "", "", "", "", "", ""))

                Else

                    ' Texts specific to the job come from a per-job language file, section "info",
                    ' so "fatturetrasferite" and "di" are translated there rather than from the
                    ' page Language.
                    Dim PathFileLanguage As String = FunzioniPegasoWeb.RecuperaLanguagePathJobMonitorInfo(.Chiave)
                    Dim LanguageWindow As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, PathFileLanguage, "info")

                    Dim Window As New WebWindow.ResultWindow(Login, ListaFunzioni, Me.ClientID, "windowresult", Request("container2"), Request, LanguageWindow)
                    ' The window's result list is filled with the operations recorded for this job
                    ' key.
                    Window.JobResultInfo = FunzioniPegasoWeb.RecuperaOperazioniJob(.Chiave)
                    Window.Title = Language.Translate("transfercontabilita", "")

                    Window.Details = LanguageWindow.Translate("fatturetrasferite", "")

                    ' Avanzamento is read as "done-total", e.g. "12-40" gives "... 12 di 40"; a
                    ' non-empty value without a hyphen makes index 1 throw, the Catch logs it and
                    ' no window is added.
                    If .Avanzamento.IsNotEmpty Then
                        Window.Details &= " " & .Avanzamento.Split("-"c)(0) & " "
                        Window.Details &= LanguageWindow.Translate("di", "")
                        Window.Details &= " " & .Avanzamento.Split("-"c)(1)
                    End If

                    ' Maps the trimmed parameter text, with Nothing read as empty, onto the
                    ' accounting enum; unknown text leaves AziendaCont unchanged.
                    If ListaParametri.ContainsKey("MODCONTABILITA") Then
                        Select Case If(ListaParametri("MODCONTABILITA"), "").Trim
                            Case "GALDANEX_IBMACG"
                                AziendaCont = PWKernel.FunzioniContabilita.SoftwareContabilita.GALDANEX_BMACG
                            Case "GALDANEX_WINLINE"
                                AziendaCont = PWKernel.FunzioniContabilita.SoftwareContabilita.GALDANEX_WINLINE
                            Case "GARROREL_WINLINE"
                                AziendaCont = PWKernel.FunzioniContabilita.SoftwareContabilita.GARROREL_WINLINE
                            Case "MELLALIA_TEAMSYS"
                                AziendaCont = PWKernel.FunzioniContabilita.SoftwareContabilita.MELLALIA_TEAMSYS
                            Case "EVTEBEX_LEMCO"
                                AziendaCont = PWKernel.FunzioniContabilita.SoftwareContabilita.EVTEBEX_LEMCO
                            Case "LORRENIX_JGALILEO"
                                AziendaCont = PWKernel.FunzioniContabilita.SoftwareContabilita.LORRENIX_JGALILEO
                            Case "PEGASOWEB"
                                AziendaCont = PWKernel.FunzioniContabilita.SoftwareContabilita.PEGASOWEB
                            Case "AS400_ACG"
                                AziendaCont = PWKernel.FunzioniContabilita.SoftwareContabilita.AS400_ACG
                        End Select
                    End If

                    Dim AzioneChiudi As String = ""
                    ' Only these four modes build a close action; for any other mode AzioneChiudi
                    ' stays empty and the window keeps its default buttons.
                    Select Case AziendaCont
						Case PWKernel.FunzioniContabilita.SoftwareContabilita.GALDANEX_WINLINE, PWKernel.FunzioniContabilita.SoftwareContabilita.GARROREL_WINLINE, PWKernel.FunzioniContabilita.SoftwareContabilita.LORRENIX_JGALILEO, PWKernel.FunzioniContabilita.SoftwareContabilita.PEGASOWEB
                            Select Case If(Request("azionetrasf"), "").Trim
                                ' chiama dal pulsante ricarica della gestione documenti di fatturazione differta
                                ' e passo informazione transfercontabilita ok per mostrare il messaggio di informazione sulla tabella documenti di fatturazione differita
                                Case "transfercontabilitadaa"
                                    ' The string is a JavaScript call
                                    ' AjaxExecute('query','container','POST'); request values are
                                    ' passed through JavaScriptStringEncode so quotes in them do
                                    ' not end the single-quoted literal.
                                    AzioneChiudi = "AjaxExecute('"
                                    AzioneChiudi &= "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                                    AzioneChiudi &= "&page=5"
                                    AzioneChiudi &= "&azione=caricatabella"
                                    AzioneChiudi &= "&informazioni=ok_transfertocontabilita"
                                    ' GeneraUrl is called while the query literal is still open,
                                    ' before the container argument is appended.
                                    GeneraUrl(AzioneChiudi, True, False, True)
                                    AzioneChiudi &= "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
                                Case Else
                                    AzioneChiudi = "AjaxExecute('"
                                    ' With an invoice key in the request, closing returns to the
                                    ' invoice card (page 6, view mode) and restores the active
                                    ' tab's parameters; without one it reloads the list on page 5
                                    ' like the branch above.
                                    If If(Request("chiavefattura"), "").Trim <> "" Then
                                        AzioneChiudi &= "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                                        AzioneChiudi &= "&page=6"
                                        AzioneChiudi &= "&azione=passamodalitavisualizza"
                                        AzioneChiudi &= "&informazioni="
                                        GeneraUrl(AzioneChiudi, True, False, True)
                                        If If(Request("tab"), "") = "allegati" Then
                                            AzioneChiudi &= "&tipodocumento=" & HttpUtility.JavaScriptStringEncode(Request("tipodocumento"))
                                            AzioneChiudi &= "&tipoimmagine=" & HttpUtility.JavaScriptStringEncode(Request("tipoimmagine"))
                                        ElseIf If(Request("tab"), "") = "righe" OrElse If(Request("tab"), "") = "vocidispesa" Then
                                            AzioneChiudi &= "&tiporiga=" & HttpUtility.JavaScriptStringEncode(Request("tiporiga"))
                                            ' The '+ ... +' closes the JavaScript literal, lets
                                            ' the browser URI-encode the validated text at click
                                            ' time and reopens the literal, e.g. producing
                                            ' &riferimenti='+ encodeURIComponent('ABC')+'.
                                            AzioneChiudi &= "&riferimenti='+ encodeURIComponent('" & Utility.ValidateString(If(Request("riferimenti"), ""), TelnoVan.TelnoVan.MatchType.Testo) & "')+'"
                                            AzioneChiudi &= "&datariferimenti='+ encodeURIComponent('" & Utility.ValidateString(If(Request("datariferimenti"), ""), TelnoVan.TelnoVan.MatchType.Testo) & "')+'"
                                        End If
                                    Else
                                        AzioneChiudi &= "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                                        AzioneChiudi &= "&page=5"
                                        AzioneChiudi &= "&azione=caricatabella"
                                        AzioneChiudi &= "&informazioni=ok_transfertocontabilita"
                                        GeneraUrl(AzioneChiudi, True, False, True)
                                    End If
                                    AzioneChiudi &= "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

                            End Select

                    End Select

                    ' When a close action exists, the buttons are replaced by a single OK button
                    ' that runs the window's own ButtonCloseUrl script and then the reload, and
                    ' closing the window runs the same reload.
                    If AzioneChiudi.IsNotEmpty Then
                        Dim objButtonClose As New HtmlControls.HtmlInputButton
                        objButtonClose.Value = Language.Translate("ok", "")
                        objButtonClose.Attributes.Add("onclick", Window.ButtonCloseUrl & AzioneChiudi)
                        objButtonClose.Attributes.Add("class", "ButtonGreen")
                        ' The generator returns a new list on each call, but always around this
                        ' same button instance.
                        Window.ButtonGenerator = Function() New List(Of HtmlControls.HtmlInputButton) From {objButtonClose}
                        Window.OnCloseWindow = AzioneChiudi
                    End If

                    Me.Controls.Add(Window)

                End If

            End With

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

	End Sub

    ''' <summary>
    ''' Predispone la generazione delle fatture elettroniche da una data ad un'altra.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub GeneraWindowFatturazioneElettronicaDaA()

        Try

            ' The id windowfatturazionelettronicadaa must match the strings used in OnCloseWindow,
            ' the keyboard managers and the confirm button's script, or keys stay active after
            ' closing.
            Dim Window As New WebWindow.WebWindow(Login, "windowfatturazionelettronicadaa", True, Request("container2"))

            ' Each label falls back to its raw key when the language dictionary lacks it, a
            ' pattern repeated throughout the file.
            If Language.ContainsKey("fatturazioneelettronica") Then
                Window.Title = Language("fatturazioneelettronica")
            Else
                Window.Title = "fatturazioneelettronica"
            End If

            Window.Width = 400
            Window.Height = 250
            ' The table, header included, is built before the window is added to the page.
            GeneraWindowFatturazioneElettronicaDaA_Tabella(Window)

            Window.OnCloseWindow = "DeActivateActionKeyList('windowfatturazionelettronicadaa');DeActivateFunctionKeyList('toolwindowfatturazionelettronicadaa');"

            Me.Controls.Add(Window)

            ' Two keyboard managers with no button lists are bound to the window and to its
            ' toolbar id; both are deactivated by the close script and by the confirm button.
            Dim objWindowKeyAction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowfatturazionelettronicadaa")
            Me.Controls.Add(objWindowKeyAction)

            Dim objWindowKeyFunction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowfatturazionelettronicadaa")
            Me.Controls.Add(objWindowKeyFunction)

            ' The date pickers in the table are given Me.ClientID & "_Container5" as container
            ' name, which corresponds to the Container5 div added here.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Genera la tabella della window di inserimento date di riferimento per la generazione delle fatture elettroniche.
    ''' </summary>
    ''' <param name="Window">Window che accoglie la tabella.</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub GeneraWindowFatturazioneElettronicaDaA_Tabella(ByRef Window As WebWindow.WebWindow)

        Try

            ' The header table goes into the window first, so it renders above the date form.
            GeneraWindowFatturazioneElettronicaDaA_Tabella_Intestazione(Window)
            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim rowTable1 As New TableRow
            Dim cellTable1 As New TableCell
            cellTable1.CssClass = "PadCell"

            Dim TabellaInfoContabile As New Table
            TabellaInfoContabile.CssClass = "WhiteTable"
            TabellaInfoContabile.CellSpacing = 0
            TabellaInfoContabile.CellPadding = 0
            TabellaInfoContabile.Width = Unit.Percentage(100)

            Dim RowInfoCont As New TableRow
            Dim cellLabel As New TableCell
            cellLabel.Width = Unit.Percentage(30)
            cellLabel.CssClass = "BlueCell"
            If Language.ContainsKey("fattureda") Then
                cellLabel.Text = Language("fattureda")
            Else
                cellLabel.Text = "fattureda"
            End If
            RowInfoCont.Cells.Add(cellLabel)

            cellLabel = New TableCell
            Dim InputData As New SelezionaData.SelezionaData(Login, "DataFattureDa", Me.ClientID & "_Container5", False)
            ' The from-date defaults to the first day of the current month, built as four-digit
            ' year, two-digit month (7 becomes "07") and "01".
            InputData.Parse(DateTime.Now.Year & DateTime.Now.Month.ToString.PadLeft(2, "0"c) & "01")
            cellLabel.Controls.Add(InputData)
            cellLabel.Width = Unit.Percentage(70)
            RowInfoCont.Cells.Add(cellLabel)
            TabellaInfoContabile.Rows.Add(RowInfoCont)

            RowInfoCont = New TableRow
            cellLabel = New TableCell
            cellLabel.Width = Unit.Percentage(30)
            cellLabel.CssClass = "BlueCell"
            If Language.ContainsKey("fatturea") Then
                cellLabel.Text = Language("fatturea")
            Else
                cellLabel.Text = "fatturea"
            End If
            RowInfoCont.Cells.Add(cellLabel)

            cellLabel = New TableCell
            InputData = New SelezionaData.SelezionaData(Login, "DataFattureA", Me.ClientID & "_Container5", False)
            ' The to-date defaults to today in yyyyMMdd form.
            InputData.Parse(DateTime.Now.ToString("yyyyMMdd"))
            cellLabel.Controls.Add(InputData)
            cellLabel.Width = Unit.Percentage(70)
            RowInfoCont.Cells.Add(cellLabel)
            TabellaInfoContabile.Rows.Add(RowInfoCont)

            RowInfoCont = New TableRow
            cellLabel = New TableCell
            cellLabel.ColumnSpan = 2
            cellLabel.CssClass = "BlueCell"

            Dim Label1 As New Label
            Label1.Text = " "
            If Language.ContainsKey("escludigiatrasferite") Then
                Label1.Text &= Language("escludigiatrasferite")
            Else
                Label1.Text &= "escludigiatrasferite"
            End If
            cellLabel.Controls.Add(Label1)
            Dim objCheck As New HtmlControls.HtmlInputCheckBox
            objCheck.ID = "CheckEscludiGiaTrasferite"
            ' The checkbox keeps the value posted back earlier; Boolean.Parse accepts only true or
            ' false, so any other text throws and the Catch leaves the window without this table.
            ' With no value it starts checked.
            If If(Request("escludigiatrasferite"), "").Trim <> "" Then
                objCheck.Checked = Boolean.Parse(Request("escludigiatrasferite"))
            Else
                objCheck.Checked = True
            End If
            cellLabel.Controls.Add(objCheck)

            RowInfoCont.Cells.Add(cellLabel)
            TabellaInfoContabile.Rows.Add(RowInfoCont)

            ' The button cell is added to the same row that holds the two-column checkbox cell.
            Dim Cella1 As New TableCell
            Cella1.Width = Unit.Percentage(10)
            Dim Button As New HtmlControls.HtmlInputButton
            If Language.ContainsKey("conferma") Then
                Button.Value = Language("conferma")
            Else
                Button.Value = "conferma"
            End If
            Button.Attributes.Add("class", "ButtonBlue")

            ' Re-posts to the current app, page and azione with confirmato=true, so the same
            ' handler receives the confirmed request.
            Dim AzioneOK As String = ""
            AzioneOK = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            AzioneOK &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            AzioneOK &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            AzioneOK &= "&confermato=true"
            ' The browser joins the picker's _Anno, _Mese and _Giorno fields padded to 4, 2 and 2
            ' digits, e.g. month 3 and day 7 become "03" and "07", giving the yyyyMMdd value the
            ' check function compares as an integer.
            AzioneOK &= "&datafatturada='+ PadLeftNumber($('" & ClientID & "_DataFattureDa_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_DataFattureDa_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_DataFattureDa_Giorno').value, 2) +'"
            AzioneOK &= "&datafatturaa='+ PadLeftNumber($('" & ClientID & "_DataFattureA_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_DataFattureA_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_DataFattureA_Giorno').value, 2) +'"
            ' The checkbox's checked property is sent as true or false, the only forms
            ' Boolean.Parse accepts when the value is read back.
            AzioneOK &= "&escludigiatrasferite='+$('" & ClientID & "_CheckEscludiGiaTrasferite').checked+'"

            GeneraUrl(AzioneOK, False, False, False)
            ' Keyboard lists are deactivated before the AJAX post, which targets container2 and
            ' passes the window id as fourth argument.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowfatturazionelettronicadaa');DeActivateFunctionKeyList('toolwindowfatturazionelettronicadaa');AjaxExecute('" & AzioneOK & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowfatturazionelettronicadaa');")

            Cella1.Controls.Add(Button)
            RowInfoCont.Cells.Add(Cella1)

            TabellaInfoContabile.Rows.Add(RowInfoCont)

            cellTable1.Controls.Add(TabellaInfoContabile)
            rowTable1.Cells.Add(cellTable1)
            Tabella.Rows.Add(rowTable1)

            Window.Controls.Add(Tabella)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Genera la tabella dell'intestazione della window di inserimento date di riferimento per la generazione delle fatture elettroniche.
    ''' </summary>
    ''' <param name="Window">Window che accoglie la tabella.</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub GeneraWindowFatturazioneElettronicaDaA_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try


            ' Header layout: a 60-pixel icon cell followed by the translated title cell.
            Dim Tabella As New Table

            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim RowDataConny As New TableRow
            Dim CellDataConnyImg As New TableCell
            CellDataConnyImg.Width = Unit.Pixel(60)
            Dim ImpostazioniDiv As New HtmlControls.HtmlGenericControl("DIV")
            ImpostazioniDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            CellDataConnyImg.Controls.Add(ImpostazioniDiv)
            RowDataConny.Cells.Add(CellDataConnyImg)

            Dim CellDataCenty As New TableCell
            CellDataCenty.CssClass = "BlueCell"
            If Language.ContainsKey("fatturazioneelettronica") Then
                CellDataCenty.Text = Language("fatturazioneelettronica")
            Else
                CellDataCenty.Text = "fatturazioneelettronica"
            End If
            RowDataConny.Cells.Add(CellDataCenty)

            Tabella.Rows.Add(RowDataConny)

            Window.Controls.Add(Tabella)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Genera la window di errore durante la creazione del file per la fatturazione elettronica.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub GeneraWindowErroreFatturazioneElettronica_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Errore As String)

        Try

            ' Header first, then a single red cell holding the error text passed in by the caller.
            GeneraWindowErroreFatturazioneElettronica_Tabella_Intestazione(Window)
            Dim Tabella As New Table

            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim RowTable As New TableRow
            Dim CellTable As New TableCell
            CellTable.CssClass = "RedCell"
            CellTable.Text = Errore
            RowTable.Cells.Add(CellTable)
            Tabella.Rows.Add(RowTable)
            Window.Controls.Add(Tabella)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Genera la tabella di errore della window durante la creazione del file per la fatturazione elettronica.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub GeneraWindowErroreFatturazioneElettronica_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            Dim Tabella As New Table

            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim RowDataConny As New TableRow
            Dim CellDataConnyImg As New TableCell
            CellDataConnyImg.Width = Unit.Pixel(60)
            Dim ImpostazioniDiv As New HtmlControls.HtmlGenericControl("DIV")
            ImpostazioniDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            CellDataConnyImg.Controls.Add(ImpostazioniDiv)
            RowDataConny.Cells.Add(CellDataConnyImg)

            Dim CellDataCenty As New TableCell
            CellDataCenty.CssClass = "BlueCell"

            ' Same header layout as the date window, only the title key differs.
            If Language.ContainsKey("erroregenerazionefilefatturazioneelettronica") Then
                CellDataCenty.Text = Language("erroregenerazionefilefatturazioneelettronica")
            Else
                CellDataCenty.Text = "erroregenerazionefilefatturazioneelettronica"
            End If

            RowDataConny.Cells.Add(CellDataCenty)

            Tabella.Rows.Add(RowDataConny)

            Window.Controls.Add(Tabella)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Effettua controlli.
    ''' </summary>
    ''' <returns>Stringa vuota se tutti i controlli vengono superati, altrimenti chiave di errore.</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function ControllaFatturazioneElettronica() As String

        Try

            Dim ControlloOk As String = ""
            ' Only the date-range action is checked; for any other action the function returns an
            ' empty string at once.
            If If(Request("azione"), "").Trim = "fattelettronicadaa" Then
                ' Comparing yyyyMMdd strings as integers orders them like dates, since year
                ' outranks month and month outranks day; equal dates pass.
                If Utility.IsDate(If(Request("datafatturada"), "")) AndAlso Utility.IsDate(If(Request("datafatturaa"), "")) AndAlso Integer.Parse(Request("datafatturada")) <= Integer.Parse(Request("datafatturaa")) Then
                Else
                    ' Returned when either date is invalid or the start comes after the end.
                    Return "at_rangedatesel"
                End If
            End If

            Return ControlloOk

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, such as a failing Integer.Parse, yields this error key, so the result
            ' is never empty after a failure.
            Return "er_ControllaFatturazioneElettronica"

        End Try

    End Function

    ''' <summary>
    ''' Effettua il controllo di correttezza degli elementi.
    ''' </summary>
    ''' <returns>Stringa vuota se tutti i controlli vengono superati, altrimenti chiave di errore.</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function ControlloElementiFatturazioneElettronica() As String

        ' One connection serves every lookup in the loop; the Finally closes it if an exception
        ' left it open.
        Dim ConnDB As New OdbcConnection
        Dim EsitoControllo As String
        Try

            ConnDB.ConnectionString = Login.DBAziendaString
            ConnDB.Open()

            Dim ListaChiavi As String = ""

            If If(Request("azione"), "").Trim = "fattelettronicadaa" Then
                Dim EscludiGiaTrasferite As Boolean = True
                If If(Request("escludigiatrasferite"), "").Trim <> "" Then
                    EscludiGiaTrasferite = Boolean.Parse(Request("escludigiatrasferite"))
                End If
                ' Uses the overload without a transaction; Nothing means the lookup failed, and
                ' non-positive keys are skipped, so {12, 0, 15} becomes "12,15".
                Dim ElencoChiaviFatture As ArrayList = FunzioniFattureVendita.RecuperaChiaviDaDate(ConnDB, Request("datafatturada"), Request("datafatturaa"), EscludiGiaTrasferite, False)
                If ElencoChiaviFatture Is Nothing Then
                    Throw New Exception("er_RecuperaChiaviDaDate_" & Request("datafatturada") & "_" & Request("datafatturaa"))
                Else
                    For Each ChiaveFattura As Integer In ElencoChiaviFatture
                        If ChiaveFattura > 0 Then ListaChiavi &= ChiaveFattura & ","
                    Next
                End If
                ListaChiavi = ListaChiavi.TrimEnd(","c)
            Else
                ' Outside the date-range action the keys arrive already comma-separated in
                ' listachiavifatt.
                ListaChiavi = If(Request("listachiavifatt"), "").Trim
            End If

            ' No invoices in the range, or all of them filtered out, end here and return the
            ' generic error key rather than an empty string.
            If If(ListaChiavi, "").Trim = "" Then
                Throw New Exception("er_listaChiavi")
            End If

            EsitoControllo = ""
            Dim TestataFattura As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            Dim Elemento As New PWKernel.FunzioniElementi.AnagraficaElementi

            ' Every token must parse to a positive integer; an empty token, as in "12,,15", fails
            ' the whole check.
            For Each ChiaveDocumento As String In ListaChiavi.Split(","c)
                Dim Chiave As Integer = 0
                If Not Integer.TryParse(ChiaveDocumento, Chiave) OrElse Chiave <= 0 Then
                    Throw New Exception("er_Chiave_" & ChiaveDocumento)
                End If

                TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ConnDB, Chiave)
                If TestataFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & Chiave)
                End If

                ' Loads the invoice's original holder without addresses; a blank Codice is treated
                ' as not found.
                Elemento = FunzioniElementi.PrelevaAnagraficaElementi(ConnDB, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NoIndirizzi, False, True, False, False, False)
                If If(Elemento.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)
                End If

                ' Holders whose Nazione is 82 and who have neither CodDestFatEl nor PecDestFatEl
                ' set are collected by code; a holder shared by several invoices is listed once
                ' per invoice.
                If Elemento.Nazione = 82 AndAlso If(Elemento.AttributiFinanziari.CodDestFatEl, "").Trim = "" AndAlso If(Elemento.AttributiFinanziari.PecDestFatEl, "").Trim = "" Then
                    EsitoControllo &= Elemento.Codice & ","
                End If
            Next

            ' An empty result means every holder passed; otherwise it is a comma list of holder
            ' codes such as "C1,C2", distinct from the error keys that start with er_.
            If EsitoControllo.Trim.EndsWith(",") Then EsitoControllo = EsitoControllo.Trim.TrimEnd(","c)

            ConnDB.Close()

            Return EsitoControllo

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControlloElementiFatturazioneElettronica"

        Finally
            If ConnDB.State <> ConnectionState.Closed Then ConnDB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Genera fattura in formato elettronico.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub FatturazioneElettronica()

        ' Key lookup and queue insertion run in one transaction, so a failure on any step leaves
        ' nothing queued.
        Dim ConnDB As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing

        Try

            ConnDB.ConnectionString = Login.DBAziendaString()
            ConnDB.Open()

            Trans = ConnDB.BeginTransaction()

            Dim Parametri As New Hashtable
            Dim ListaChiavi As String = ""
            Dim TipoFattBollo As String = ""

            ' The kfattbollo value is passed through unchanged to the queue insertion.
            TipoFattBollo = If(Request("kfattbollo"), "").Trim

            If If(Request("azione"), "").Trim = "fattelettronicadaa" Then
                Dim EscludiGiaTrasferite As Boolean = True
                If If(Request("escludigiatrasferite"), "").Trim <> "" Then
                    EscludiGiaTrasferite = Boolean.Parse(Request("escludigiatrasferite"))
                End If
                ' Same key-list rules as ControlloElementiFatturazioneElettronica, but read
                ' through the transaction overload.
                Dim ElencoChiaviFatture As ArrayList = FunzioniFattureVendita.RecuperaChiaviDaDate(ConnDB, Trans, Request("datafatturada"), Request("datafatturaa"), EscludiGiaTrasferite, False)
                If ElencoChiaviFatture Is Nothing Then
                    Throw New Exception("er_RecuperaChiaviDaDate_" & Request("datafatturada") & "_" & Request("datafatturaa"))
                Else
                    For Each ChiaveFattura As Integer In ElencoChiaviFatture
                        If ChiaveFattura > 0 Then ListaChiavi &= ChiaveFattura & ","
                    Next
                End If
                ListaChiavi = ListaChiavi.TrimEnd(","c)
            Else
                ListaChiavi = If(Request("listachiavifatt"), "").Trim
            End If

            If If(ListaChiavi, "").Trim = "" Then
                Throw New Exception("er_listaChiavi")
            End If

            ' A False result is turned into an exception so the Catch rolls back everything
            ' inserted so far.
            If Not FunzioniFattureVendita.InserisciFattureInCodaInvio(ConnDB, Trans, ListaChiavi, TipoFattBollo) Then
                Throw New Exception("er_InserisciFattureInCodaInvio_" & ListaChiavi)
            End If

            ' Commit and close come before navigation, so the queued invoices are stored before
            ' the page moves on.
            Trans.Commit()
            ConnDB.Close()

            ' With an invoice key the user returns to that invoice's card; otherwise to the search
            ' page, both with ok_fattelettronica.
            If If(Request("chiavefattura"), "").Trim <> "" Then
                VaiSchedaFattura("ok_fattelettronica")
            Else
                VaiRicercaFattura("ok_fattelettronica", "")
            End If

        Catch ex As Exception

            ' Failure leads to the same destinations with er_fattelettronica; if the error came
            ' before BeginTransaction, Trans is Nothing and there is nothing to roll back.
            Utility.LogRecord(ex, Login.Utente)
            If If(Request("chiavefattura"), "").Trim <> "" Then
                VaiSchedaFattura("er_fattelettronica")
            Else
                VaiRicercaFattura("er_fattelettronica", "")
            End If

            If Trans IsNot Nothing Then Trans.Rollback()

        Finally
            ' Closes the connection when an exception left it open, whether or not the rollback
            ' ran.
            If ConnDB.State <> ConnectionState.Closed Then ConnDB.Close()
        End Try

	End Sub

#End Region

End Class
