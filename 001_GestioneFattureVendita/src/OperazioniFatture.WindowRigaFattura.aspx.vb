' Builds the popup used to insert, edit or view one sales-invoice line, along with the header
' table at its top. GeneraWindowRigaFattura opens a company database connection and reads azione
' from the request. It loads either an in-transit line or a stored line by chiaveriga, then passes
' control by line type to a table builder that fills the window. It then adds keyboard managers,
' two empty containers and, after a quantity change, a question window that reposts the form. The
' header shows the line type as text when editing, or as a drop-down that reloads the window when
' inserting, and TestoJs escapes every request value placed inside generated JavaScript.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports PWKernel
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniCommenti
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports WebWindow
Imports Siberix.ReportWriter

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' The builders always receive both RigaInTrasito and RigaFattura, but only the one matching
    ''' azione is loaded and the other stays a fresh instance. The two Mantieni flags start False
    ''' and are passed only to the classic builder, so the question window at the end can appear
    ''' only if that builder changes them.
    ''' </summary>
    Private Sub GeneraWindowRigaFattura()

        ' Declared outside the Try so the Finally block can still reach it and close it after an
        ' exception.
        Dim ConnAzienda As New OdbcConnection

        Try

            ConnAzienda.ConnectionString = Login.DBAziendaString
            ConnAzienda.Open()

            ' The id windowrigafattura is reused as the name of the action key list and in
            ' OnCloseWindow, and container2 is the client container that later AjaxExecute calls
            ' post back into.
            Dim Window As New WebWindow.WebWindow(Login, "windowrigafattura", True, Me.Request("container2"))
            ' For every Language lookup in this file, a missing key falls back to showing the key
            ' itself as the text.
            If Me.Request("azione") = "inseriscirigalibera" Then
                If Language.ContainsKey("inserisciriga") Then
                    Window.Title = Language("inserisciriga")
                Else
                    Window.Title = "inserisciriga"
                End If
            Else
                If Language.ContainsKey("modificariga") Then
                    Window.Title = Language("modificariga")
                Else
                    Window.Title = "modificariga"
                End If
            End If
            Window.Width = 1040
            Window.Height = 425

            Dim MantieniCondPagUltimaConsegna As Boolean = False
            Dim MantieniListinoUltimaConsegna As Boolean = False
            Dim RigaInTrasito As New RigaFatturaInTransito
            Dim RigaFattura As New RigaFattura

            If Me.Request("azione") = "modificarigaintransito" Then

                ' A Chiave of zero or less means the line was not found; the throw skips to the
                ' Catch before Controls.Add(Window), so no window is rendered at all.
                RigaInTrasito = FunzioniFattureVendita.RecuperaRigaFatturaVendita_InTransito(ConnAzienda, Me.Request("chiaveriga"), True, ModalitaRestituzioneNota.Testo)
                If RigaInTrasito.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita_InTransito")

                ' The free-classification variants reuse the builder of their base kind. A
                ' TipoRiga that matches no case leaves the window empty, but it is still added to
                ' the page.
                Select Case RigaInTrasito.TipoRiga
                    Case TipoRigaCicloAttivo.Classico
                        GeneraWindowRigaFatturaClassica_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window, MantieniCondPagUltimaConsegna, MantieniListinoUltimaConsegna)
                    Case TipoRigaCicloAttivo.ValoreConClassificazioneLibera
                        GeneraWindowRigaFatturaClassica_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window, MantieniCondPagUltimaConsegna, MantieniListinoUltimaConsegna)
                    Case TipoRigaCicloAttivo.SoloValore
                        GeneraWindowRigaFatturaSoloValore_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                    Case TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera
                        GeneraWindowRigaFatturaSoloValore_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                    Case TipoRigaCicloAttivo.Descrittiva
                        GeneraWindowRigaFatturaDescrittiva_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                End Select

            ElseIf Me.Request("azione") = "modificariga" OrElse Me.Request("azione") = "dettaglioriga" Then

                ' Editing and read-only detail both load the stored line and share the same
                ' dispatch; any difference between them must come from the builders reading
                ' azione.
                RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(ConnAzienda, Me.Request("chiaveriga"), True, ModalitaRestituzioneNota.Testo)
                If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")

                Select Case RigaFattura.TipoRiga
                    Case TipoRigaCicloAttivo.Classico
                        GeneraWindowRigaFatturaClassica_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window, MantieniCondPagUltimaConsegna, MantieniListinoUltimaConsegna)
                    Case TipoRigaCicloAttivo.ValoreConClassificazioneLibera
                        GeneraWindowRigaFatturaClassica_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window, MantieniCondPagUltimaConsegna, MantieniListinoUltimaConsegna)
                    Case TipoRigaCicloAttivo.SoloValore
                        GeneraWindowRigaFatturaSoloValore_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                    Case TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera
                        GeneraWindowRigaFatturaSoloValore_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                    Case TipoRigaCicloAttivo.Descrittiva
                        GeneraWindowRigaFatturaDescrittiva_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                End Select

            Else

                ' A new line gets tiporiga from the header drop-down's onchange repost, and the
                ' posted string is compared against the TipoRigaCicloAttivo cases. An empty value,
                ' as on the first opening, goes to the classic builder.
                If Me.Request("tiporiga") <> "" Then
                    Select Case Me.Request("tiporiga")
                        Case TipoRigaCicloAttivo.Classico
                            GeneraWindowRigaFatturaClassica_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window, MantieniCondPagUltimaConsegna, MantieniListinoUltimaConsegna)
                        Case TipoRigaCicloAttivo.Descrittiva
                            GeneraWindowRigaFatturaDescrittiva_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                        Case TipoRigaCicloAttivo.SoloValore
                            GeneraWindowRigaFatturaSoloValore_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                        Case TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera
                            GeneraWindowRigaFatturaSoloValore_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window)
                        Case TipoRigaCicloAttivo.ValoreConClassificazioneLibera
                            GeneraWindowRigaFatturaClassica_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window, MantieniCondPagUltimaConsegna, MantieniListinoUltimaConsegna)
                    End Select
                Else
                    GeneraWindowRigaFatturaClassica_Tabella(ConnAzienda, RigaInTrasito, RigaFattura, Window, MantieniCondPagUltimaConsegna, MantieniListinoUltimaConsegna)
                End If

            End If

            ' Closing the popup switches off both key lists registered just below, so Enter and
            ' the tool keys stop acting on a window that is gone.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');"
            Controls.Add(Window)

            Dim ActionInput As New KeyboardManager.KeyboardButtonsListAction
            ' Enter inside the window fires the element whose id is this control's ClientID plus
            ' _ButtonConferma.
            ActionInput.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManagerInput As New KeyboardManager(Login, ActionInput, "windowrigafattura")
            Controls.Add(KeyboardManagerInput)

            ' The tool list starts with an empty function-key set under its own name,
            ' toolwindowrigafattura.
            Dim KeyboardManagerTool As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowrigafattura")
            Controls.Add(KeyboardManagerTool)

            ' Two empty divs with fixed IDs are added after the window; the same variable is
            ' reused for the second one.
            Dim panel As New HtmlControls.HtmlGenericControl("DIV")
            panel.ID = "Container4"
            Me.Controls.Add(panel)

            panel = New HtmlControls.HtmlGenericControl("DIV")
            panel.ID = "Container5"
            Me.Controls.Add(panel)


            ' The prompt is shown only on the repost marked cambioqt, when the conditions flag is
            ' on and the price-list flag is off. For example, True and False shows it, while True
            ' and True or any False conditions flag skips it.
            If Me.Request("confermato") = "cambioqt" AndAlso (MantieniCondPagUltimaConsegna AndAlso Not MantieniListinoUltimaConsegna) Then

                Dim WindowChiediRispettoListino As New QuestionWindow(Me.Login, "WindowChiediRispettoListino")

                WindowChiediRispettoListino.Width = 300
                WindowChiediRispettoListino.Height = 200
                If Language.ContainsKey("riconducialistino") Then
                    WindowChiediRispettoListino.Message = Language("riconducialistino")
                Else
                    WindowChiediRispettoListino.Message = "riconducialistino"
                End If

                ' Every value goes through TestoJs because the URL ends up inside a single-quoted
                ' string in ActionOnYes. Setting confermato to cambioqtusalist means the repost no
                ' longer matches cambioqt, so the question is not asked again.
                Dim url As String = "app=" & TestoJs(Me.Request("app"))
                url &= "&page=" & TestoJs(Me.Request("page"))
                url &= "&azione=" & TestoJs(Me.Request("azione"))
                url &= "&confermato=cambioqtusalist"
                url &= "&chiaveriga=" & TestoJs(Me.Request("chiaveriga"))
                url &= "&quantita=" & TestoJs(Me.Request("quantita"))
                url &= "&dataconsegna=" & TestoJs(Me.Request("dataconsegna"))
                url &= "&prezzo=" & TestoJs(Me.Request("prezzo"))
                url &= "&sconto1=" & TestoJs(Me.Request("sconto1"))
                url &= "&sconto2=" & TestoJs(Me.Request("sconto2"))
                url &= "&sconto3=" & TestoJs(Me.Request("sconto3"))
                url &= "&sconto4=" & TestoJs(Me.Request("sconto4"))
                url &= "&sconto5=" & TestoJs(Me.Request("sconto5"))
                url &= "&sconto6=" & TestoJs(Me.Request("sconto6"))
                url &= "&sconto7=" & TestoJs(Me.Request("sconto7"))
                url &= "&sconto8=" & TestoJs(Me.Request("sconto8"))
                url &= "&sconto9=" & TestoJs(Me.Request("sconto9"))
                url &= "&scontonc=" & TestoJs(Me.Request("scontonc"))
                ' The value leaves the JavaScript literal so that encodeURIComponent runs in the
                ' browser at click time. Free text containing & or = then cannot split the query,
                ' which TestoJs alone would not prevent.
                url &= "&riferimenti='+encodeURIComponent('" & TestoJs(Me.Request("riferimenti")) & "')+'"
                url &= "&datariferimenti=" & TestoJs(Me.Request("datariferimenti"))
                url &= "&prodottoobsoleto=" & TestoJs(Me.Request("prodottoobsoleto"))
                ' The note is sent only when inserting a free line, and it is wrapped twice, in
                ' encodeURIComponent and then escape.
                If If(Me.Request("azione"), "").Trim = "inseriscirigalibera" Then
                    url &= "&riportanotasufattura=" & TestoJs(Me.Request("riportanotasufattura"))
                    url &= "&nota='+ escape(encodeURIComponent('" & TestoJs(Me.Request("nota")) & "')) +'"
                End If

                ' The flag pattern matches the one used for the header drop-down URL, except that
                ' the first argument is True here. For new lines, prodotto is appended after
                ' GeneraUrl runs.
                If Me.Request("azione") = "modificarigaintransito" Then
                    GeneraUrl(url, True, True, False)
                ElseIf Me.Request("azione") = "modificariga" OrElse Me.Request("azione") = "dettaglioriga" Then
                    GeneraUrl(url, True, False, True)
                Else
                    GeneraUrl(url, True, False, True)
                    url &= "&prodotto=" & TestoJs(Me.Request("prodotto"))
                End If

                ' Answering Yes reposts the values already typed into the same container, marked
                ' cambioqtusalist, so the price list is applied.
                WindowChiediRispettoListino.ActionOnYes = "AjaxExecute('" & url & "','" & TestoJs(Me.Request("container2")) & "','POST','windowrigafattura');"
                Me.Controls.Add(WindowChiediRispettoListino)


            End If

            ' The connection is closed on the normal path, and the Finally repeats the close only
            ' if an exception left it open.
            ConnAzienda.Close()
        Catch ex As Exception
            ' Errors are logged and swallowed, so the page renders whatever controls were added
            ' before the failure.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If ConnAzienda.State <> System.Data.ConnectionState.Closed Then
                ConnAzienda.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Produces a two-row table. An icon cell spans both rows, the first row carries the
    ''' explanatory text and the second shows the line type, and any exception is logged and leaves
    ''' the table out of the window.
    ''' </summary>
    Private Sub GeneraWindowRigaFattura_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef RigaInTransito As RigaFatturaInTransito, ByRef RigaFattura As RigaFattura)

        Try

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            ' Tipo Riga
            Dim Row As New TableRow

            Dim Cell As New System.Web.UI.WebControls.TableCell
            Cell.RowSpan = 2
            Cell.Width = Unit.Pixel(60)
            Dim div As New HtmlControls.HtmlGenericControl("DIV")
            div.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell.Controls.Add(div)

            Row.Cells.Add(Cell)

            Cell = New System.Web.UI.WebControls.TableCell
            Cell.CssClass = "BlueCell"
            Cell.VerticalAlign = VerticalAlign.Top

            If Language.ContainsKey("spiegalistinoinmodifica") Then
                Cell.Text = Language("spiegalistinoinmodifica")
            Else
                Cell.Text = "spiegalistinoinmodifica"
            End If

            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Row = New TableRow

            Cell = New TableCell
            Cell.CssClass = "BlueCell"

            Dim Label As New Label
            If Language.ContainsKey("tiporiga") Then
                Label.Text = Language("tiporiga")
            Else
                Label.Text = "tiporiga"
            End If

            Label.Text &= ": "
            Cell.Controls.Add(Label)

            Label = New Label
            ' Only this comparison trims azione and tolerates a null value; the dettaglioriga test
            ' below uses the raw value.
            If If(Me.Request("azione"), "").Trim = "modificarigaintransito" Then
                Select Case RigaInTransito.TipoRiga
                    Case TipoRigaCicloAttivo.Classico
                        Label.Text &= If(Language.ContainsKey("classica"), Language("classica"), "classica")
                    Case TipoRigaCicloAttivo.ValoreConClassificazioneLibera
                        Label.Text &= If(Language.ContainsKey("classicalibera"), Language("classicalibera"), "classicalibera")
                    Case TipoRigaCicloAttivo.SoloValore
                        Label.Text &= If(Language.ContainsKey("solovalore"), Language("solovalore"), "solovalore")
                    Case TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera
                        Label.Text &= If(Language.ContainsKey("solovalorelibera"), Language("solovalorelibera"), "solovalorelibera")
                    Case TipoRigaCicloAttivo.Descrittiva
                        Label.Text &= If(Language.ContainsKey("descrittiva"), Language("descrittiva"), "descrittiva")
                End Select
            ElseIf If(Me.Request("azione"), "").Trim = "modificariga" OrElse Me.Request("azione") = "dettaglioriga" Then
                Select Case RigaFattura.TipoRiga
                    Case TipoRigaCicloAttivo.Classico
                        Label.Text &= If(Language.ContainsKey("classica"), Language("classica"), "classica")
                    Case TipoRigaCicloAttivo.ValoreConClassificazioneLibera
                        Label.Text &= If(Language.ContainsKey("classicalibera"), Language("classicalibera"), "classicalibera")
                    Case TipoRigaCicloAttivo.SoloValore
                        Label.Text &= If(Language.ContainsKey("solovalore"), Language("solovalore"), "solovalore")
                    Case TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera
                        Label.Text &= If(Language.ContainsKey("solovalorelibera"), Language("solovalorelibera"), "solovalorelibera")
                    Case TipoRigaCicloAttivo.Descrittiva
                        Label.Text &= If(Language.ContainsKey("descrittiva"), Language("descrittiva"), "descrittiva")
                End Select
            Else
                ' The editable type selector is built only for new lines, and its option values
                ' are what the onchange repost sends back as tiporiga.
                Dim DropTipoRiga As New DropDownList
                DropTipoRiga.ID = "DropTipoRiga"
                DropTipoRiga.CssClass = "InputWhite"

                Dim Item As New ListItem(If(Language.ContainsKey("classica"), Language("classica"), "classica"), 1)
                DropTipoRiga.Items.Add(Item)

                ' The free-classification options depend on the RIGHELIBERE parameter. With True
                ' there are five options, and when the key is missing or set to False there are
                ' three. A value that Boolean.Parse cannot read throws into the Catch, so no
                ' header table is shown.
                If ListaParametri.ContainsKey("RIGHELIBERE") AndAlso Boolean.Parse(ListaParametri("RIGHELIBERE")) Then
                    Item = New ListItem(If(Language.ContainsKey("classicalibera"), Language("classicalibera"), "classicalibera"), 5)
                    DropTipoRiga.Items.Add(Item)
                End If

                Item = New ListItem(If(Language.ContainsKey("solovalore"), Language("solovalore"), "solovalore"), 2)
                DropTipoRiga.Items.Add(Item)

                If ListaParametri.ContainsKey("RIGHELIBERE") AndAlso Boolean.Parse(ListaParametri("RIGHELIBERE")) Then
                    Item = New ListItem(If(Language.ContainsKey("solovalorelibera"), Language("solovalorelibera"), "solovalorelibera"), 3)
                    DropTipoRiga.Items.Add(Item)
                End If

                Item = New ListItem(If(Language.ContainsKey("descrittiva"), Language("descrittiva"), "descrittiva"), 4)
                DropTipoRiga.Items.Add(Item)


                If Me.Request("azione") = "modificarigaintransito" Then
                    DropTipoRiga.SelectedValue = RigaInTransito.TipoRiga
                    DropTipoRiga.Enabled = False
                ElseIf Me.Request("azione") = "modificariga" OrElse Me.Request("azione") = "dettaglioriga" Then
                    DropTipoRiga.SelectedValue = RigaFattura.TipoRiga
                    DropTipoRiga.Enabled = False
                Else
                    ' Reselecting the posted tiporiga keeps the user's choice across the reload.
                    ' Asking for a value that is not among the options, such as 5 when RIGHELIBERE
                    ' is off, throws and is caught below.
                    If Me.Request("tiporiga") <> "" Then
                        DropTipoRiga.SelectedValue = Me.Request("tiporiga")
                    Else
                        DropTipoRiga.SelectedValue = 1
                    End If
                End If

                Dim url As String = "app=" & TestoJs(Me.Request("app"))
                url &= "&page=" & TestoJs(Me.Request("page"))
                url &= "&azione=" & TestoJs(Me.Request("azione"))
                ' The type is not fixed on the server: the browser reads the drop-down's current
                ' value by its id when the change happens.
                url &= "&tiporiga='+ $('" & Me.ClientID & "_DropTipoRiga').value +'"

                If Me.Request("azione") = "modificarigaintransito" Then
                    GeneraUrl(url, False, True, False)
                ElseIf Me.Request("azione") = "modificariga" OrElse Me.Request("azione") = "dettaglioriga" Then
                    GeneraUrl(url, False, False, True)
                Else
                    GeneraUrl(url, False, False, True)
                End If
                ' Before reloading the window into container2, the handler turns off both key
                ' lists, just as closing the window does, so the rebuilt window can register them
                ' again.
                DropTipoRiga.Attributes.Add("onchange", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & url & "','" & TestoJs(Me.Request("container2")) & "','POST','windowrigafattura');")

                ' Nesting the drop-down inside the label places it right after the "tiporiga: "
                ' caption in the same cell.
                Label.Controls.Add(DropTipoRiga)

            End If
            Cell.Controls.Add(Label)
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' A null value becomes an empty string, and quotes, backslashes and control characters are
    ''' escaped so the value cannot end the surrounding JavaScript literal. The value is not
    ''' URL-encoded, so an &amp; inside it still reaches the query unchanged.
    ''' </summary>
    Private Shared Function TestoJs(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(If(Valore, ""))
    End Function


End Class
