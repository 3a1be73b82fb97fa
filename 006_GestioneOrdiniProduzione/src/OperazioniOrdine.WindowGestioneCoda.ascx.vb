' Implements part of the OperazioniOrdine user control for a plant's production queue: changing
' the queue's operating mode, manually starting one queued order, and building the queue window.
' ChangeQueueState and PlayManuale read their input from the request, write inside a single ODBC
' transaction, and report the outcome by passing an ok_ or er_ code to VaiGestioneMES.
' GeneraWindowGestioneCoda builds the window by adding a toolbar, a heading and a scroll table, in
' that order. The modwindow request value ("visualizza" or "modifica") decides which toolbar
' buttons appear and whether the confirm section is added. Any exception is logged, and in the two
' action methods the open transaction is rolled back.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniAnagrafiche
Imports ControlliGrafici.KeyboardManager

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    'disponibilita pegaso web

#Region "VARIABILI GESTIONE PARAMETRI"
#End Region


#Region "GESTIONE CONFIGURAZIONE OPERATORI MACCHINA"


#Region "IMPIANTO"

    Private Sub ChangeQueueState()
        ' CnPW carries the transaction and every write. CnPW2 is used only for reads, which
        ' therefore run outside TrnPw.
        Dim CnPW As New Odbc.OdbcConnection
        Dim CnPW2 As New Odbc.OdbcConnection
        Dim TrnPw As Odbc.OdbcTransaction = Nothing
        Try
            CnPW.ConnectionString = Login.DBAziendaString : CnPW.Open() : CnPW2.ConnectionString = Login.DBAziendaString : CnPW2.Open()

            'Begin Trascaction
            TrnPw = CnPW.BeginTransaction

            ' The codimp request value names the plant. Its saved state supplies the current mode,
            ' which is kept when newmodoper matches none of the cases below.
            Dim StatoImpianto As PWKernel.FunzioniAnagrafiche.StatoImpianto = FunzioniAnagrafiche.RecuperaStatoImpianto(CnPW, TrnPw, Request("codimp").Trim)
            Dim ConfigImpiantoAuto As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto = FunzioniAnagrafiche.RecuperaConfigImpiantoAutoDaImpianto(CnPW2, Request("codimp").Trim)
            ' A blank CodiceImpianto in the configuration aborts the change before any write. The
            ' error code carries the code from the plant state, not the one from the request.
            If ConfigImpiantoAuto.CodiceImpianto.Trim = "" Then Throw New Exception("er_RecuperaConfigImpiantoAutoDaImpianto_" & StatoImpianto.Codice)

            Dim ModOper As PWKernel.FunzioniAnagrafiche.ModalitaOperativa = StatoImpianto.ModOper

            ' An unrecognised newmodoper leaves ModOper unchanged. It is still written back below,
            ' but neither VaiGestioneMES call at the end matches it.
            Select Case Request("newmodoper").Trim.ToLower
                Case "play"
                    ModOper = ModalitaOperativa.PlayQueue
                Case "stop"
                    ModOper = ModalitaOperativa.StopQueue
                Case "pause"
                    ModOper = ModalitaOperativa.PauseQueue
                Case "poweroff"
                    ModOper = ModalitaOperativa.FermoMacchina
                Case "poweron"
                    ModOper = ModalitaOperativa.Manuale
            End Select


            ' Appending "" turns a Nothing code into an empty string. A plant with no state row
            ' gets one inserted as Disponibile, and Codice is then set so the later calls have a
            ' key.
            If (StatoImpianto.Codice & "").Trim = "" Then
                If Not FunzioniAnagrafiche.InserisciStatoImpianto(CnPW, TrnPw, Request("codimp").Trim, StatoOperativo.Disponibile, "") Then Throw New Exception("er_InserisciStatoImpianto_" & Request("codimp").Trim)
                StatoImpianto.Codice = Request("codimp").Trim
            End If

            ' The new mode is saved for every plant. The order updates that follow happen only
            ' when LanciaXComando is False.
            If Not FunzioniAnagrafiche.AggiornaModOperativa(CnPW, TrnPw, StatoImpianto.Codice, ModOper) Then Throw New Exception("er_AggiornaModOperativa_" & StatoImpianto.Codice & "_" & ModOper)


            ' When LanciaXComando is True, the queue orders are left alone here and a job may be
            ' launched after the commit.
            If Not ConfigImpiantoAuto.LanciaXComando Then

                Dim TmpOrd As PWKernel.FunzioniAnagrafiche.OrdInCoda = FunzioniAnagrafiche.RecuperaOrdInCorsoDaCoda(CnPW2, StatoImpianto.Codice)
                ' The step runs only when the returned key is positive. A stop or poweroff marks
                ' the running order NonAttivo and keeps its KRilev and Qta, while play and pause
                ' leave it running.
                If TmpOrd.KPrgPrz > 0 Then
                    Select Case Request("newmodoper").Trim.ToLower
                        Case "stop", "poweroff"
                            If Not FunzioniAnagrafiche.AggiornaStatoOrdineInCoda(CnPW, TrnPw, TmpOrd.KPrgPrz, PWKernel.FunzioniAnagrafiche.StatoProduzione.NonAttivo, TmpOrd.KRilev, TmpOrd.Qta) Then Throw New Exception("er_AggiornaStatoOrdineInCoda_" & TmpOrd.KPrgPrz)
                    End Select
                End If

                ' The next order is fetched after any update to the running order. This read goes
                ' through CnPW2, outside the transaction.
                TmpOrd = FunzioniAnagrafiche.RecuperaProssimoOrdInCoda(CnPW2, StatoImpianto.Codice)
                If TmpOrd.KPrgPrz > 0 Then
                    Select Case Request("newmodoper").Trim.ToLower
                        Case "play"
                            ' For play, ER aborts the whole change. NO marks the next order for
                            ' manual play, and any other result leaves it as it is.
                            Select Case FunzioniAnagrafiche.ControllaPresenzaOrdInCodaPlayManuale(CnPW2, StatoImpianto.Codice)
                                Case TelnoVan.TelnoVan.stResult.ER
                                    Throw New Exception("er_ControllaPresenzaOrdInCodaPlayManuale_" & StatoImpianto.Codice)
                                Case TelnoVan.TelnoVan.stResult.NO
                                    If Not FunzioniAnagrafiche.PlayManualeOrdInCoda(CnPW, TrnPw, TmpOrd.KPrgPrz, True) Then Throw New Exception("er_PlayManualeOrdInCoda_" & TmpOrd.KPrgPrz)
                            End Select
                        Case "stop", "poweroff"
                            ' On stop or poweroff, the manual-play flag is cleared only when the
                            ' next order is NonAttivo. The error code for this call is
                            ' er_StopManualeOrdInCoda, not er_PlayManuale.
                            If TmpOrd.ProdState = PWKernel.FunzioniAnagrafiche.StatoProduzione.NonAttivo Then
                                If Not FunzioniAnagrafiche.PlayManualeOrdInCoda(CnPW, TrnPw, TmpOrd.KPrgPrz, False) Then Throw New Exception("er_StopManualeOrdInCoda_" & TmpOrd.KPrgPrz)
                            End If

                    End Select
                End If
            End If

            'commit transaction
            TrnPw.Commit() : TrnPw = Nothing : CnPW.Close()

            ' The job runs only after the commit, and only when a task code is set and
            ' LanciaXComando is True. If IdJob is negative, the committed mode change stays in
            ' place, yet the user still gets the er_ code.
            If ConfigImpiantoAuto.CodiceTask.Trim <> "" AndAlso ConfigImpiantoAuto.LanciaXComando Then
                Dim IdJob As Integer = FunzioniPegasoWeb.LanciaJob(0, ConfigImpiantoAuto.CodiceTask.Trim, jobsType.RESTbasedProcLink, Login.Azienda, Login.Utente, Date.Now, Login.SessionID, ConfigImpiantoAuto.CodiceImpianto.Trim)
                If IdJob < 0 Then Throw New Exception("er_LanciaJob")
            End If

            ' Each recognised mode maps to its own ok_ code. For example, "Pause " becomes "pause"
            ' after Trim and ToLower and sends ok_pausequeue.
            Select Case Request("newmodoper").Trim.ToLower
                Case "play"
                    VaiGestioneMES("ok_playqueue")
                Case "stop"
                    VaiGestioneMES("ok_stopqueue")
                Case "pause"
                    VaiGestioneMES("ok_pausequeue")
                Case "poweron"
                    VaiGestioneMES("ok_poweronqueue")
                Case "poweroff"
                    VaiGestioneMES("ok_poweroffqueue")
            End Select

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' TrnPw is Nothing when the failure happens before BeginTransaction, for example
            ' while opening a connection, or after the commit, while launching the job.
            If Not TrnPw Is Nothing Then TrnPw.Rollback()
            ' Mirrors the success mapping with er_ codes, so the caller sees which mode failed.
            Select Case Request("newmodoper").Trim.ToLower
                Case "play"
                    VaiGestioneMES("er_playqueue")
                Case "stop"
                    VaiGestioneMES("er_stopqueue")
                Case "pause"
                    VaiGestioneMES("er_pausequeue")
                Case "poweron"
                    VaiGestioneMES("er_poweronqueue")
                Case "poweroff"
                    VaiGestioneMES("er_poweroffqueue")
            End Select
        Finally
            ' The connections are closed here whatever the path. On success CnPW is already
            ' closed, but CnPW2 is only closed here.
            If Not CnPW.State = ConnectionState.Closed Then CnPW.Close()
            If Not CnPW2.State = ConnectionState.Closed Then CnPW2.Close()

        End Try
    End Sub

    Private Sub PlayManuale()
        Dim CnPW As New Odbc.OdbcConnection
        Dim TrnPw As Odbc.OdbcTransaction = Nothing
        Try
            CnPW.ConnectionString = Login.DBAziendaString : CnPW.Open()
            'Begin Trascaction
            TrnPw = CnPW.BeginTransaction

            ' Missing, blank, non-numeric, zero and negative values all raise er_chiave. For
            ' example, "12" passes as 12, while "0" and "abc" fail. The check runs after
            ' BeginTransaction, so the catch rolls back an empty transaction.
            Dim Chiave As Integer = 0
            If (Request("chiave") Is Nothing OrElse Request("chiave").Trim = "") OrElse (Not Integer.TryParse(Request("chiave").Trim, Chiave)) OrElse (Chiave <= 0) Then
                Throw New Exception("er_chiave")
            End If

            ' Passing True marks the order for manual play. ChangeQueueState makes the same call
            ' with False to clear the flag.
            If Not FunzioniAnagrafiche.PlayManualeOrdInCoda(CnPW, TrnPw, Chiave, True) Then Throw New Exception("er_PlayManualeOrdInCoda_" & Chiave)

            'commit transaction
            TrnPw.Commit() : CnPW.Close()

            ' Reached only after a successful commit. Any earlier failure goes to er_playmanuale
            ' instead.
            VaiGestioneMES("ok_playmanuale")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not TrnPw Is Nothing Then TrnPw.Rollback()
            VaiGestioneMES("er_playmanuale")
        Finally
            If Not CnPW.State = ConnectionState.Closed Then CnPW.Close()
        End Try
    End Sub


#End Region

#End Region

#Region "GESTIONE CODA IMPIANTI"
    ''' <summary>
    ''' Genera la window per la gestione delle code
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowGestioneCoda()
        Try
            ' The window is rendered into the element named by the container2 request value, and
            ' that same value is reused as the AJAX target of the toolbar buttons.
            Dim Window As New WebWindow.WebWindow(Login, "windowgestionecoda", True, Request("container2"))
            Window.Width = 900
            Window.Height = 500
            ' The toolbar, heading and table are filled in before the window is added to the
            ' control tree.
            GeneraWindowGestioneCoda_Tabella(Window)
            ' The two names deactivated on close match the ids given to the two KeyboardManager
            ' instances registered below.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowgestionecoda');DeActivateFunctionKeyList('toolwindowgestionecoda');"
            Me.Controls.Add(Window)

            'KeyBoardManager per enter
            Dim KeyActionList As New KeyboardButtonsListAction
            ' Enter is bound to the element whose id is this control's ClientID followed by
            ' _ButtonConferma.
            KeyActionList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyBoardManager As New ControlliGrafici.KeyboardManager(Login, KeyActionList, "windowgestionecoda")
            Me.Controls.Add(KeyBoardManager)

            'KeyBoardManager pulsanti funzione
            Dim KeyBoardTool As New ControlliGrafici.KeyboardManager(Login, New KeyboardButtonsListFunction, "toolwindowgestionecoda")
            Me.Controls.Add(KeyBoardTool)

            'Container 4 e 5
            Dim td As HtmlControls.HtmlGenericControl
            ' Two empty DIVs with fixed ids are added after the window.
            td = New HtmlControls.HtmlGenericControl("DIV")
            td.ID = "Container4"
            Me.Controls.Add(td)
            td = New HtmlControls.HtmlGenericControl("DIV")
            td.ID = "Container5"
            Me.Controls.Add(td)
        Catch ex As Exception
            ' Only logging happens here, so a failure part way through leaves whatever controls
            ' were already added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' genera la table della window
    ''' </summary>
    ''' <param name="Window">window a cui aggiungere la table</param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowGestioneCoda_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim CnPw As New Odbc.OdbcConnection
        Try
            ' One connection serves the whole table build and is closed on both the success and
            ' the failure path.
            CnPw.ConnectionString = Login.DBAziendaString : CnPw.Open()


            ' The order of the calls sets the visual order inside the window: toolbar, then
            ' heading, then the scrolling table.
            GeneraWindowGestioneCoda_Tabella_ToolBar(Window)
            GeneraWindowGestioneCoda_Tabella_Intestazione(Window)

            ' The scroll table is 340 high and as wide as the window, so 900 as set by
            ' GeneraWindowGestioneCoda.
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollgestionecoda", 340, True, Window.Width, True, True)
            Window.Controls.Add(ScrollTable)

            ' KPrgPrz starts empty and is handed to the body builder. The confirm section is added
            ' only if it is non-empty afterwards.
            Dim KPrgPrz As String = ""
            ScrollTable.Header = GeneraWindowGestioneCoda_Tabella_Header()
            ScrollTable.Body = GeneraWindowGestioneCoda_Tabella_Body(CnPw, KPrgPrz)

            ' If() turns a missing modwindow into "" so Trim cannot fail. The confirm section
            ' therefore needs both edit mode and an order key.
            If If(Request("modwindow"), "").Trim = "modifica" AndAlso If(KPrgPrz, "").Trim <> "" Then
                GeneraWindowGestioneCoda_Tabella_Conferma(Window, KPrgPrz)
            End If
            CnPw.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not CnPw.State = ConnectionState.Closed Then CnPw.Close()
        End Try
    End Sub

#Region "GENERAZIONE HTML/BODY TABLE"

    ''' <summary>
    ''' genera il toolbar della window
    ''' </summary>
    ''' <param name="Window">window a cui aggiungere il toolbar</param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowGestioneCoda_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try

            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolwindowgestionecoda", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            ToolBar.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard

            Dim TitleButton As String = ""
            Dim Url As String = ""
            Dim UrlAzione As String = ""
            ' The base query keeps app, page and codimp, so every button reloads the same page for
            ' the same plant.
            Url = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&codimp=" & Request("codimp")
            GeneraUrl(Url, False, False, False)


            Dim ClasseButton As String = ""
            ' A missing, blank or "visualizza" modwindow shows a button that switches to edit
            ' mode. Any value other than these and "modifica" leaves the title, class and action
            ' empty, but a button is still added.
            If Request("modwindow") Is Nothing OrElse Request("modwindow").Trim = "" OrElse Request("modwindow").Trim = "visualizza" Then

                ' When no translation exists, the key itself is shown as the title. Every label
                ' lookup in this class follows the same pattern.
                If Language.ContainsKey("passaamodalitamodifica") Then TitleButton = Language("passaamodalitamodifica") Else TitleButton = "passaamodalitamodifica"
                ' The current azione is carried over, so switching modes keeps the same action and
                ' changes only modwindow.
                UrlAzione &= "&azione=" & Request("azione")
                UrlAzione &= "&modwindow=modifica"
                ClasseButton = "ButtonModify"

            ElseIf Request("modwindow").Trim = "modifica" Then

                If Language.ContainsKey("passaamodalitavisualizza") Then TitleButton = Language("passaamodalitavisualizza") Else TitleButton = "passaamodalitavisualizza"
                UrlAzione &= "&azione=" & Request("azione")
                UrlAzione &= "&modwindow=visualizza"
                ClasseButton = "ButtonRefresh"
            End If
            ' The query goes as it is into the quoted literal of the onclick, where its GeneraUrl
            ' fragments run; the container is encoded so that quotes cannot end the literal early.
            Dim Container2Script As String = Global.System.Web.HttpUtility.JavaScriptStringEncode(Request("container2"))
            ToolBar.AddButton("DeActivateActionKeyList('windowgestionecoda');DeActivateFunctionKeyList('toolwindowgestionecoda');AjaxExecute('" & Url & UrlAzione & "','" & Container2Script & "','POST','windowgestionecoda');", ClasseButton, TitleButton, Nothing, Nothing)


            ' The delete-completed button appears only in edit mode. It posts
            ' azione=eliminacompletati with fromwindow=true instead of the current azione.
            If If(Request("modwindow"), "").Trim = "modifica" Then
                If Language.ContainsKey("eliminacompletati") Then TitleButton = Language("eliminacompletati") Else TitleButton = "eliminacompletati"
                ToolBar.AddButton("DeActivateActionKeyList('windowgestionecoda');DeActivateFunctionKeyList('toolwindowgestionecoda');AjaxExecute('" & Url & "&azione=eliminacompletati&fromwindow=true','" & Container2Script & "','POST','windowgestionecoda');", "ButtonDelete", TitleButton, Nothing, Nothing)
            End If

            ' The toolbar goes into the window after all its buttons are added.
            Window.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' genera l'intestazione della window
    ''' </summary>
    ''' <param name="Window">window a cui aggiungere l'intestazione</param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowGestioneCoda_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            ' A full-width table with two cells: a fixed 60-pixel icon cell and a translated
            ' explanation text.
            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)

            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim RigaTabella As TableRow = New TableRow
            Dim CellaRigaTabella As TableCell = New TableCell
            CellaRigaTabella.Width = Unit.Pixel(60)
            Dim Icona As New Global.System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv TaskList")
            CellaRigaTabella.Controls.Add(Icona)
            RigaTabella.Cells.Add(CellaRigaTabella)
            CellaRigaTabella = New TableCell

            ' Besides the heading, this method also sets the window title.
            If Language.ContainsKey("gestionecoda") Then Window.Title = Language("gestionecoda") Else Window.Title = "gestionecoda"
            If Language.ContainsKey("spiegazionegestionecoda") Then CellaRigaTabella.Text = Language("spiegazionegestionecoda") Else CellaRigaTabella.Text = "spiegazionegestionecoda"
            RigaTabella.Cells.Add(CellaRigaTabella)

            Tabella.Rows.Add(RigaTabella)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' genera l'header della table della window
    ''' </summary>
    ''' <returns>ritorna l'header della table</returns>
    ''' <remarks></remarks>
    Private Function GeneraWindowGestioneCoda_Tabella_Header() As Table
        Try
            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)
            Dim RigaTabella As New TableRow
            RigaTabella.CssClass = "HeaderRow"

            ' The widths always add up to 100. Without the order column: 55 + 4×10 + 5 = 100. With
            ' it: 35 + 20 + 4×10 + 5 = 100.
            Dim Percentuale As Integer = 55
            If MOSTRA_COMMESSA Then Percentuale -= 20

            Dim CellaRigaTabella As New TableHeaderCell
            CellaRigaTabella.Width = Unit.Percentage(Percentuale)
            If Language.ContainsKey("ordprz") Then CellaRigaTabella.Text = Language("ordprz") Else CellaRigaTabella.Text = "ordprz"
            If Language.ContainsKey("ordineproduzione") Then CellaRigaTabella.ToolTip = Language("ordineproduzione") Else CellaRigaTabella.ToolTip = "ordineproduzione"
            RigaTabella.Cells.Add(CellaRigaTabella)


            ' The optional column's tooltip reuses its own translated text, since it has no
            ' separate tooltip key.
            If MOSTRA_COMMESSA Then
                CellaRigaTabella = New TableHeaderCell
                CellaRigaTabella.Width = Unit.Percentage(20)
                If Language.ContainsKey("commessa") Then CellaRigaTabella.Text = Language("commessa") Else CellaRigaTabella.Text = "commessa"
                CellaRigaTabella.ToolTip = CellaRigaTabella.Text
                RigaTabella.Cells.Add(CellaRigaTabella)
            End If

            CellaRigaTabella = New TableHeaderCell
            CellaRigaTabella.Width = Unit.Percentage(10)
            If Language.ContainsKey("qta") Then CellaRigaTabella.Text = Language("qta") Else CellaRigaTabella.Text = "qta"
            If Language.ContainsKey("quantita") Then CellaRigaTabella.ToolTip = Language("quantita") Else CellaRigaTabella.ToolTip = "quantita"
            RigaTabella.Cells.Add(CellaRigaTabella)

            CellaRigaTabella = New TableHeaderCell
            CellaRigaTabella.Width = Unit.Percentage(10)
            If Language.ContainsKey("ordine") Then CellaRigaTabella.Text = Language("ordine") Else CellaRigaTabella.Text = "ordine"
            RigaTabella.Cells.Add(CellaRigaTabella)

            CellaRigaTabella = New TableHeaderCell
            CellaRigaTabella.Width = Unit.Percentage(10)
            If Language.ContainsKey("urg") Then CellaRigaTabella.Text = Language("urg") Else CellaRigaTabella.Text = "urg"
            If Language.ContainsKey("urgenza") Then CellaRigaTabella.ToolTip = Language("urgenza") Else CellaRigaTabella.ToolTip = "urgenza"
            RigaTabella.Cells.Add(CellaRigaTabella)

            CellaRigaTabella = New TableHeaderCell
            CellaRigaTabella.Width = Unit.Percentage(10)
            If Language.ContainsKey("stato") Then CellaRigaTabella.Text = Language("stato") Else CellaRigaTabella.Text = "stato"
            RigaTabella.Cells.Add(CellaRigaTabella)

            ' The last column has no label and takes the remaining 5 percent.
            CellaRigaTabella = New TableHeaderCell
            CellaRigaTabella.Width = Unit.Percentage(5)
            CellaRigaTabella.Text = ""
            RigaTabella.Cells.Add(CellaRigaTabella)

            Tabella.Rows.Add(RigaTabella)

            GeneraWindowGestioneCoda_Tabella_Header = Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller gets Nothing, which is assigned directly as the scroll table
            ' header.
            GeneraWindowGestioneCoda_Tabella_Header = Nothing
        End Try
    End Function

#End Region
#End Region

End Class
