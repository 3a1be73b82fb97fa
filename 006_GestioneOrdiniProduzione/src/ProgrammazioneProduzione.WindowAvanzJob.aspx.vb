' Builds the pop-up windows this partial user control shows while a background job of the
' production simulation runs, and the window for loading simulated production.
' GeneraWindowAvanzJob reads the job's state and picks one window. A running job gets a progress
' window that posts a request again after three seconds. A finished or locked job gets a
' confirmation whose OK button posts a follow-up action, and a busy job gets an information
' message. The progress window stacks a header table over a bar table whose width comes from the
' job's progress string. Request values are escaped with CodificaJs before going into client-side
' script, and each method except CodificaJs catches and logs its own exceptions.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports PWKernel.FunzioniPegasoWeb
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports PWKernel
Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl


#Region "Enum"
#End Region
#Region "Variabili"

#End Region
#Region "Codifica JavaScript"

    ''' <summary>
    ''' codifica un valore da inserire in una stringa JavaScript
    ''' </summary>
    Private Shared Function CodificaJs(ByVal valore As String) As String
        ' Nothing becomes an empty string, so a missing request value yields an empty literal;
        ' quotes, backslashes and control characters are escaped so the value cannot close the
        ' surrounding JavaScript string.
        Return HttpUtility.JavaScriptStringEncode(If(valore, ""))
    End Function

#End Region
#Region "Genera Window Avanzamento JOB"

    ''' <summary>
    ''' genera la finestra di avanzamento del job
    ''' </summary>
    ''' <param name="chiaveJob">Chiave del job</param>
    Private Sub GeneraWindowAvanzJob(ByVal chiaveJob As Integer)
        Try
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
            Dim Job As PWKernel.FunzioniPegasoWeb.jobMonitor
            Job = FunzioniPegasoWeb.RecuperajobMonitor(chiaveJob)
            ' A key of zero or less is treated as a failed lookup: an error message window is
            ' shown and the job state is not examined.
            If Job.Chiave <= 0 Then
                GeneraWindowInformazioni("er_jobmonitor")
                Exit Sub
            End If
            ' Running and ready both get the progress window, so a job that has not started yet
            ' already shows the refreshing view; a state not matched by any branch below leaves
            ' the control without a window.
            If Job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.runnig OrElse _
                Job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.ready Then
                GeneraWindowAvanzJob_agg(Job)
            ElseIf Job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.complete Then
                GeneraWindowAvanzJob_Complete()
            ElseIf Job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.locked Then
                GeneraWindowAvanzJob_Lock()
            ElseIf Job.statoJob = PWKernel.FunzioniPegasoWeb.jobsState.occupato Then
                GeneraWindowInformazioni("at_semaforooccupato")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the progress window for a running or ready job and sets a timer that, three seconds
    ''' later, posts the confermasimulazioneprogprod_agg action with the same job key and
    ''' containers, loading the response into container2.
    ''' </summary>
    Private Sub GeneraWindowAvanzJob_agg(ByVal Job As PWKernel.FunzioniPegasoWeb.jobMonitor)
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowaggiorna", True, Request("container2"))
            ' A missing Language entry falls back to the key itself, a pattern repeated for every
            ' title and message in this file.
            If Language.ContainsKey("confermafile") Then
                Window.Title = Language.Item("confermafile")
            Else
                Window.Title = "confermafile"
            End If
            Window.Width = 700
            Window.Height = 280

            GeneraWindowAvanzJob_agg_Tabella(Window, Job)
            ' These names match the two keyboard managers registered at the end of this method, so
            ' closing the window switches off its key bindings.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowaggiorna');DeActivateFunctionKeyList('toolwindowaggiorna');"

            Dim Script As New HtmlGenericControl("SCRIPT")
            ' Each value is encoded twice because it sits inside the single-quoted AjaxExecute
            ' argument, which is itself inside the double-quoted string that setTimeout evaluates;
            ' each string literal consumes one level of escaping.
            Script.InnerHtml = "setTimeout(""AjaxExecute('app=" + CodificaJs(CodificaJs(Request("app")))
            Script.InnerHtml += "&page=" + CodificaJs(CodificaJs(Request("page")))
            Script.InnerHtml += "&azione=confermasimulazioneprogprod_agg"
            ' Job.Chiave is an integer and needs no escaping; the job code is taken from the
            ' stored job record, not from the request.
            Script.InnerHtml += "&chiavejob=" & Job.Chiave
            Script.InnerHtml += "&codicejob=" + CodificaJs(CodificaJs(Job.codiceJob))
            Script.InnerHtml += "&container1=" + CodificaJs(CodificaJs(Request("container1")))
            Script.InnerHtml += "&container2=" + CodificaJs(CodificaJs(Request("container2")))
            Script.InnerHtml += "&container3=" + CodificaJs(CodificaJs(Request("container3")))
            Script.InnerHtml += "&importazione=" + CodificaJs(CodificaJs(Request("importazione")))
            Script.InnerHtml += "','" + CodificaJs(CodificaJs(Request("container2"))) + "','POST',windowaggiorna,false);"",3000)"
            Window.Controls.Add(Script)
            Me.Controls.Add(Window)

            Dim KeyboardKeyAction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowaggiorna")
            Me.Controls.Add(KeyboardKeyAction)

            Dim KeyboardKeyFunction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowaggiorna")
            Me.Controls.Add(KeyboardKeyFunction)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Genera tabella della finestra
    ''' </summary>
    Private Sub GeneraWindowAvanzJob_agg_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Job As PWKernel.FunzioniPegasoWeb.jobMonitor)
        Try
            ' The header table is added to the window before the progress table, so it renders
            ' above it.
            GeneraWindowAvanzJob_agg_Tabella_Intestazione(Window, Job)

            Dim Table As New Table
            Table.CssClass = "InTable"
            Table.CellSpacing = 0
            Table.CellPadding = 0
            Dim Row As TableRow
            Dim Cella As TableCell

            ' Two full-width blank rows pad the space above the bar; the three-column span matches
            ' the 10/80/10 row below.
            Row = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.CssClass = "BlueCell"
            Cella.Text = "&nbsp;"
            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.CssClass = "BlueCell"
            Cella.Text = "&nbsp;"
            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            ' The bar sits in the middle 80% cell, with empty 10% cells on either side.
            Row = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            Cella.Text = ""
            Row.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(80)
            GeneraWindowAvanzJob_agg_Tabella_Avanzamento(Cella, Job)
            Row.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            Cella.Text = ""
            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.CssClass = "BlueCell"
            Cella.Text = "&nbsp;"
            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    Private Sub GeneraWindowAvanzJob_agg_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal Job As PWKernel.FunzioniPegasoWeb.jobMonitor)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0
            Dim Row As TableRow
            Dim Cella As TableCell

            Row = New TableRow

            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)
            ' The icon is drawn entirely by the IconDiv and Migration CSS classes; the div has no
            ' content.
            Dim Div As New HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv Migration")
            Cella.Controls.Add(Div)
            Row.Cells.Add(Cella)


            ' Only the two job codes listed get a caption; any other code leaves this cell empty.
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Select Case Job.codiceJob
                Case "Cyvinor_RicercaFile"
                    If Language.ContainsKey("importazionefileincorso") Then
                        Cella.Text = Language.Item("importazionefileincorso")
                    Else
                        Cella.Text = "importazionefileincorso"
                    End If
                Case "Cyvinor_LetturaFile"
                    If Language.ContainsKey("letturafileincorso") Then
                        Cella.Text = Language.Item("letturafileincorso")
                    Else
                        Cella.Text = "letturafileincorso"
                    End If
            End Select

            Row.Cells.Add(Cella)
            Table.Rows.Add(Row)

            ' The header spans both columns of the row above, the icon cell and the caption cell.
            Row = New TableRow
            Row.CssClass = "HeaderRow"
            Dim Th As New TableHeaderCell
            Th.ColumnSpan = 2
            Th.Text = "% di avanzamento"
            Row.Cells.Add(Th)
            Table.Rows.Add(Row)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a 500 px outer bar whose inner div is 5 px wide per percent, so 100% fills it exactly.
    ''' </summary>
    Private Sub GeneraWindowAvanzJob_agg_Tabella_Avanzamento(ByRef CellPrincipale As TableCell, ByVal Job As FunzioniPegasoWeb.jobMonitor)
        Try
            Dim Avanzamento As Double = 0 '"Done-Total"
            ' Avanzamento is read as two numbers separated by a dash, and the percentage is
            ' first*100/second; parts after the second are ignored. For example "3-8" gives 37.5.
            ' A missing dash, or either number zero or negative, leaves the value at 0. A
            ' non-numeric part makes the implicit Integer conversion throw, which is logged and
            ' leaves the cell without a bar.
            If If(Job.Avanzamento, "").Trim.Split("-").Count > 1 Then
                Dim totale As Integer = If(Job.Avanzamento, "").Trim.Split("-")(0)
                Dim Done As Integer = If(Job.Avanzamento, "").Trim.Split("-")(1)
                If totale > 0 AndAlso Done > 0 Then
                    Avanzamento = (totale * 100) / Done
                End If
            End If

            Dim TableMissioni As New Table
            TableMissioni.Width = Unit.Percentage(100)
            TableMissioni.CellPadding = 2
            TableMissioni.CellSpacing = 2
            Dim RowMissioni As TableRow
            Dim CellMissione As TableCell
            Dim DivAvanzamentoEsterno As HtmlGenericControl
            Dim DivAvanzamentoInterno As HtmlGenericControl

            RowMissioni = New TableRow
            CellMissione = New TableCell
            CellMissione.HorizontalAlign = HorizontalAlign.Center
            DivAvanzamentoEsterno = New HtmlGenericControl("DIV")
            DivAvanzamentoEsterno.Attributes.Add("class", "DivAvanzamentoEsterno")
            DivAvanzamentoEsterno.Attributes.Add("style", "width:500px")

            DivAvanzamentoInterno = New HtmlGenericControl("DIV")
            DivAvanzamentoInterno.Attributes.Add("class", "DivAvanzamentoInterno")
            ' A zero value shows INIZIALIZZAZIONE instead of 0%, so a job without a usable
            ' progress string still has a label.
            If Avanzamento = 0 Then
                DivAvanzamentoInterno.InnerHtml = "INIZIALIZZAZIONE"
            Else
                ' Math.Round uses banker's rounding by default, so 37.5 shows as 38% and 12.5 as
                ' 12%.
                DivAvanzamentoInterno.InnerHtml = Int32.Parse((Math.Round(Avanzamento, 0))) & "%"
            End If

            ' Width is the rounded percentage times 5, so 38% gives 190px inside the 500px outer
            ' div.
            DivAvanzamentoInterno.Attributes.Add("style", "width:" & Int32.Parse(Math.Round(Avanzamento, 0)) * 5 & "px")


            DivAvanzamentoEsterno.Controls.Add(DivAvanzamentoInterno)
            CellMissione.Controls.Add(DivAvanzamentoEsterno)
            RowMissioni.Cells.Add(CellMissione)
            TableMissioni.Rows.Add(RowMissioni)
            CellPrincipale.Controls.Add(TableMissioni)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Shown when the job is complete: a confirmation window whose OK button posts
    ''' confermasimulazioneprogprod_ok and loads the response into container2.
    ''' </summary>
    Private Sub GeneraWindowAvanzJob_Complete()
        Try

            Dim jvs As String = "AjaxExecute('app=headerbrowser&azione=cambiatab&tabselezionato=" & Login.TabSelezionata & "','Div_HeaderBrowser','POST');"
            For i As Integer = 0 To 9
                If i = Login.TabSelezionata Then
                    jvs += "$('Browser_Div_" + i.ToString + "').style.display='block';"
                Else
                    jvs += "$('Browser_Div_" + i.ToString + "').style.display='none';"
                End If
            Next
            Dim Window As New WebWindow.ConfirmWindow(Login, "WindowProcessoCompletato")
            Window.Width = 300
            Window.Height = 100
            Window.Icon = WebWindow.ConfirmWindow.IconType.Information
            If Language.ContainsKey("processocompletato") Then
                Window.Title = Language.Item("processocompletato")
            Else
                Window.Title = "processocompletato"
            End If
            ' Title and message share the processocompletato key, so both show the same text.
            If Language.ContainsKey("processocompletato") Then
                Window.Message = Language.Item("processocompletato")
            Else
                Window.Message = "processocompletato"
            End If

            ' Values are encoded only once here because they sit in a single JavaScript string
            ' literal, not one nested inside another; the job key is taken from the request, not
            ' from the job record.
            Dim ActionOnOk As String = "AjaxExecute('app=" + CodificaJs(Request("app"))
            ActionOnOk += "&page=" + CodificaJs(Request("page"))
            ActionOnOk += "&azione=confermasimulazioneprogprod_ok"
            ActionOnOk += "&chiavejob=" + CodificaJs(Request("chiavejob"))
            ActionOnOk += "&container1=" + CodificaJs(Request("container1"))
            ActionOnOk += "&container2=" + CodificaJs(Request("container2"))
            ActionOnOk += "&container3=" + CodificaJs(Request("container3"))
            'Label  = importazione quando arriva dal menù 
            ActionOnOk += "&importazione=" + CodificaJs(Request("importazione"))
            ActionOnOk += "','" + CodificaJs(Request("container2")) + "','POST');"
            Window.ActionOnOk = ActionOnOk
            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Counterpart of the completion window for a locked job. It has the same size and layout, but
    ''' OK posts the processobloccato action and also forwards the job code from the request.
    ''' </summary>
    Private Sub GeneraWindowAvanzJob_Lock()
        Try

            Dim jvs As String = "AjaxExecute('app=headerbrowser&azione=cambiatab&tabselezionato=" & Login.TabSelezionata & "','Div_HeaderBrowser','POST');"
            For i As Integer = 0 To 9
                If i = Login.TabSelezionata Then
                    jvs += "$('Browser_Div_" + i.ToString + "').style.display='block';"
                Else
                    jvs += "$('Browser_Div_" + i.ToString + "').style.display='none';"
                End If
            Next
            Dim Window As New WebWindow.ConfirmWindow(Login, "WindowProcessoBloccato")
            Window.Icon = WebWindow.ConfirmWindow.IconType.Warning
            Window.Width = 300
            Window.Height = 100
            Window.Icon = WebWindow.ConfirmWindow.IconType.Information
            If Language.ContainsKey("processobloccato") Then
                Window.Title = Language.Item("processobloccato")
            Else
                Window.Title = "processobloccato"
            End If
            If Language.ContainsKey("processobloccato") Then
                Window.Message = Language.Item("processobloccato")
            Else
                Window.Message = "processobloccato"
            End If

            Dim ActionOnOk As String = "AjaxExecute('app=" + CodificaJs(Request("app"))
            ActionOnOk += "&page=" + CodificaJs(Request("page"))
            ActionOnOk += "&azione=processobloccato"
            ActionOnOk += "&container1=" + CodificaJs(Request("container1"))
            ActionOnOk += "&container2=" + CodificaJs(Request("container2"))
            ActionOnOk += "&container3=" + CodificaJs(Request("container3"))
            ActionOnOk += "&chiavejob=" + CodificaJs(Request("chiavejob"))
            ActionOnOk += "&codicejob=" + CodificaJs(Request("codicejob"))
            'Label  = importazione quando arriva dal menù 
            ActionOnOk += "&importazione=" + CodificaJs(Request("importazione"))
            ActionOnOk += "','" + CodificaJs(Request("container2")) + "','POST');"
            Window.ActionOnOk = ActionOnOk
            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the simulation update and reloads the calendar in every case. On success no message key
    ''' is passed. When the update returns False or anything throws, er_aggiornasimulazioneavanzprod
    ''' is passed.
    ''' </summary>
    Private Sub AggiornaSimulazioneAvanzProd()
        Try
            Dim ret As Boolean
            ret = FunzioniOrdiniProduzione.AggiornaSimulazioneAvanzProduzione(1)

            ' A False result is turned into an exception so it takes the same logging and
            ' error-reload path as a real failure.
            If ret = False Then
                Throw New Exception("er_AggiornaSimulazioneAvanzProduzione")
            End If
            RicaricaCalendario("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_aggiornasimulazioneavanzprod")
        End Try
    End Sub

#End Region
    
#Region "Carico del simulato"

    Private Sub GeneraWindowCaricoProduzioneSimulato()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowcaricoprodsim", True, Request("container2"))
            If (Language.ContainsKey("caricoproduzione")) Then
                Window.Title = Language.Item("caricoproduzione")
            Else
                Window.Title = "caricoproduzione"
            End If
            Window.Width = 900
            Window.Height = 400
            GeneraWindowCaricoProduzioneSimulato_Tabella(Window)
            ' The close script is appended with +=, not assigned, so any close script the window
            ' already holds is kept.
            Window.OnCloseWindow += "DeActivateActionKeyList('windowcaricoprodsim');DeActivateFunctionKeyList('toolwindowcaricoprodsim');"
            Me.Controls.Add(Window)

            'Azione bottone conferma
            Dim KeyboardButtons As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the element whose id is this control's ClientID followed by
            ' _ButtonConferma, so the confirm button must render with exactly that id for the key
            ' to work.
            KeyboardButtons.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim KeyboardKeyAction As New ControlliGrafici.KeyboardManager(Login, KeyboardButtons, "windowcaricoprodsim")
            Me.Controls.Add(KeyboardKeyAction)

            Dim KeyboardKeyFunction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowcaricoprodsim")
            Me.Controls.Add(KeyboardKeyFunction)

            ' Both divs are server controls inside this user control, so their rendered ids carry
            ' the control's naming prefix and not the bare Container4 and Container5.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
