' Builds and handles the popup that asks whether the current order's production parameters and
' notes should replace those stored on the matching press/mould/compound combination, plus a block
' check and the shell of a pick-list window. GeneraWindowSostituisciParametriDefault assembles the
' window, and its table method reads the order's combination to label the question. The window's
' two Yes/No pairs only write "true"/"false" into hidden inputs. The confirm button posts those
' values back through AjaxExecute with confermato=true, and SostituisciParametriDefault then does
' the replacement inside one transaction. ControllaBlocchi turns the warehouse-block lists into a
' status string, and GeneraWindowCreaListaPrelievo builds a second window.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports PWKernel


Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Sostituisci parametri di default"
#Region "GUI"

    ''' <summary>
    ''' Builds the confirmation window together with its keyboard managers. Title lookups fall back
    ''' to the raw key when Language has no translation, and the other windows here do the same.
    ''' </summary>
    Private Sub GeneraWindowSostituisciParametriDefault()
        Try
            ' The window takes the request's container2 value, and the confirm button's
            ' AjaxExecute call later targets the same container.
            Dim Wnd As New WebWindow.WebWindow(Login, "windowsostituisciparametridefault", True, Request("container2"))
            If Language.ContainsKey("sostituisciparametridefault") Then
                Wnd.Title = Language.Item("sostituisciparametridefault")
            Else
                Wnd.Title = "sostituisciparametridefault"
            End If
            ' The size is fixed in pixels. The window holds a single column of short questions and
            ' buttons, so 600x300 is enough.
            Wnd.Width = 600
            Wnd.Height = 300
            ' The content is generated before the window is added to the control tree. If the
            ' order lookup fails inside it, the window is still added, carrying only what had been
            ' built so far.
            GeneraWindowSostituisciParametriDefault_Tabella(Wnd)
            ' The names deactivated here must match the names given to the two KeyboardManager
            ' instances below, so that closing the window releases both key lists.
            Wnd.OnCloseWindow = "DeActivateActionKeyList('windowsostituisciparametridefault');DeActivateFunctionKeyList('toolwindowsostituisciparametridefault');"
            Me.Controls.Add(Wnd)

            Dim TastiAction As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            TastiAction = New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is mapped to the client id of the confirm button, so pressing Enter triggers
            ' the same AjaxExecute call as clicking it. The id relies on ASP.NET prefixing child
            ' ids with this control's ClientID and an underscore.
            TastiAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KM As New ControlliGrafici.KeyboardManager(Login, TastiAction, "windowsostituisciparametridefault")
            Me.Controls.Add(KM)

            ' An empty function-key list is still registered under the "tool..." name, which is
            ' the name the close script deactivates.
            Dim TastiFunction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            Dim KMT As New ControlliGrafici.KeyboardManager(Login, TastiFunction, "toolwindowsostituisciparametridefault")
            Me.Controls.Add(KMT)

            ' Two empty DIVs with fixed IDs are appended after the window. Nothing in this file
            ' fills them.
            Dim Container4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window body: a header, then the question rows and buttons. It opens its own
    ''' connection only to read the order's combination for display.
    ''' </summary>
    Private Sub GeneraWindowSostituisciParametriDefault_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            ' The connection string is the company database, the same one the update in
            ' SostituisciParametriDefault writes to.
            DBData.Open()

            ' The header is added before the lookup. When chiaveordine matches nothing, the
            ' exception below leaves the window showing only this header.
            GeneraWindowSostituisciParametriDefault_Tabella_Intestazione(Window)

            ' The overload without a transaction is used here because this path only reads.
            Dim CombinazionePresseStampiMescole As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, Request("chiaveordine"))
            ' A key of zero or less means no combination is attached to the order. The thrown
            ' message embeds the requested order key so the log shows which order failed.
            If CombinazionePresseStampiMescole.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine_" & Request("chiaveordine"))
            End If

            ' Both hidden inputs start at "false", which matches the initial red state of the No
            ' buttons. Confirming without clicking anything therefore requests no replacement.
            Dim HiddenParametri As New System.Web.UI.HtmlControls.HtmlInputHidden
            HiddenParametri.ID = "HiddenParametri"
            HiddenParametri.Value = "false"
            Me.Controls.Add(HiddenParametri)

            Dim HiddenNote As New System.Web.UI.HtmlControls.HtmlInputHidden
            HiddenNote.ID = "HiddenNote"
            HiddenNote.Value = "false"
            Me.Controls.Add(HiddenNote)

            ' The layout nests an outer PadTable with one cell around a three-column WhiteTable.
            ' Full-width rows use ColumnSpan 3, and button rows split the width 45/10/45 so the
            ' Yes and No buttons sit either side of a spacer.
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            Dim Riga As New System.Web.UI.WebControls.TableRow
            Dim Cella As New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "PadCell"
            Dim LocalTable As New System.Web.UI.WebControls.Table
            LocalTable.CssClass = "WhiteTable"
            LocalTable.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            LocalTable.CellPadding = 1
            LocalTable.CellSpacing = 0

            ' The first row holds the first half of the parameters question.
            Dim LocalRiga As New System.Web.UI.WebControls.TableRow
            Dim LocalCella As New System.Web.UI.WebControls.TableCell
            'DOMANDA PARAMETRI
            LocalCella.CssClass = "BlueCell"
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            LocalCella.HorizontalAlign = HorizontalAlign.Center
            LocalCella.ColumnSpan = 3
            If Language.ContainsKey("sostituisciparametridefault_domandaparametri1") Then
                LocalCella.Text &= Language.Item("sostituisciparametridefault_domandaparametri1")
            Else
                LocalCella.Text &= "sostituisciparametridefault_domandaparametri1"
            End If
            LocalRiga.Cells.Add(LocalCella)
            LocalTable.Rows.Add(LocalRiga)

            ' Identifies the combination that would be overwritten. For example, with no
            ' translations loaded and values A100, M7, P3 and S12, the text reads
            ' "prodotto&nbsp;A100&nbsp;&nbsp;&nbsp;mescola&nbsp;M7…pressa&nbsp;P3…stampo&nbsp;S12".
            ' The values are concatenated into the cell text without encoding.
            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.CssClass = "BlueCell"
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            LocalCella.HorizontalAlign = HorizontalAlign.Center
            LocalCella.ColumnSpan = 3
            Dim TestoLabel As String = ""
            If Language.ContainsKey("prodotto") Then
                TestoLabel &= Language.Item("prodotto")
            Else
                TestoLabel &= "prodotto"
            End If
            TestoLabel &= "&nbsp;" & CombinazionePresseStampiMescole.Prodotto & "&nbsp;&nbsp;&nbsp;"
            If Language.ContainsKey("mescola") Then
                TestoLabel &= Language.Item("mescola")
            Else
                TestoLabel &= "mescola"
            End If
            TestoLabel &= "&nbsp;" & CombinazionePresseStampiMescole.Mescola & "&nbsp;&nbsp;&nbsp;"
            If Language.ContainsKey("pressa") Then
                TestoLabel &= Language.Item("pressa")
            Else
                TestoLabel &= "pressa"
            End If
            TestoLabel &= "&nbsp;" & CombinazionePresseStampiMescole.Pressa & "&nbsp;&nbsp;&nbsp;"
            If Language.ContainsKey("stampo") Then
                TestoLabel &= Language.Item("stampo")
            Else
                TestoLabel &= "stampo"
            End If
            TestoLabel &= "&nbsp;" & CombinazionePresseStampiMescole.Stampo

            LocalCella.Text = TestoLabel
            LocalRiga.Cells.Add(LocalCella)
            LocalTable.Rows.Add(LocalRiga)

            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.CssClass = "BlueCell"
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            LocalCella.HorizontalAlign = HorizontalAlign.Center
            LocalCella.ColumnSpan = 3
            If Language.ContainsKey("sostituisciparametridefault_domandaparametri2") Then
                LocalCella.Text &= Language.Item("sostituisciparametridefault_domandaparametri2")
            Else
                LocalCella.Text &= "sostituisciparametridefault_domandaparametri2"
            End If
            LocalRiga.Cells.Add(LocalCella)
            LocalTable.Rows.Add(LocalRiga)


            ' The parameters Yes/No pair. Each button's onclick recolours both buttons and writes
            ' the choice into HiddenParametri, so the last click wins.
            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(45)
            LocalCella.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonParametriYes As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonParametriYes.ID = "ButtonParametriYes"
            ButtonParametriYes.Attributes.Add("class", "ButtonGray")
            ButtonParametriYes.Attributes.Add("style", "width:40px")
            ' Only the Yes caption is localised, and only for Italian; any other language gets
            ' "Yes". "No" is the same in both cases.
            If Login.Lingua.ToLower = "it" Then
                ButtonParametriYes.Value = "Si"
            Else
                ButtonParametriYes.Value = "Yes"
            End If
            ' The $ calls look elements up by client id, built here from Me.ClientID plus the
            ' child id so that they match the rendered ids of the controls added above.
            Dim Script As String = "$('" & Me.ClientID & "_ButtonParametriYes').className='ButtonGreen';" _
                & "$('" & Me.ClientID & "_ButtonParametriNo').className='ButtonGray';" _
                & "$('" & Me.ClientID & "_HiddenParametri').value='true';"
            ButtonParametriYes.Attributes.Add("onclick", Script)
            LocalCella.Controls.Add(ButtonParametriYes)
            LocalRiga.Cells.Add(LocalCella)

            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(10)
            LocalCella.Text = "&nbsp;"
            LocalRiga.Cells.Add(LocalCella)

            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(45)
            LocalCella.HorizontalAlign = HorizontalAlign.Left
            ' The No button starts red while Yes starts grey, which shows visually that "false" is
            ' the default choice.
            Dim ButtonParametriNo As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonParametriNo.ID = "ButtonParametriNo"
            ButtonParametriNo.Attributes.Add("class", "ButtonRed")
            ButtonParametriNo.Attributes.Add("style", "width:40px")
            ButtonParametriNo.Value = "No"
            Script = "$('" & Me.ClientID & "_ButtonParametriYes').className='ButtonGray';" _
                & "$('" & Me.ClientID & "_ButtonParametriNo').className='ButtonRed';" _
                & "$('" & Me.ClientID & "_HiddenParametri').value='false';"
            ButtonParametriNo.Attributes.Add("onclick", Script)
            LocalCella.Controls.Add(ButtonParametriNo)
            LocalRiga.Cells.Add(LocalCella)

            LocalTable.Rows.Add(LocalRiga)

            ' A blank spacer row separates the parameters question from the notes question.
            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.ColumnSpan = 3
            LocalCella.Text = "&nbsp;"
            LocalRiga.Cells.Add(LocalCella)
            LocalTable.Rows.Add(LocalRiga)

            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.CssClass = "BlueCell"
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            LocalCella.HorizontalAlign = HorizontalAlign.Center
            LocalCella.ColumnSpan = 3
            If Language.ContainsKey("sostituisciparametridefault_domandanote") Then
                LocalCella.Text &= Language.Item("sostituisciparametridefault_domandanote")
            Else
                LocalCella.Text &= "sostituisciparametridefault_domandanote"
            End If
            LocalRiga.Cells.Add(LocalCella)
            LocalTable.Rows.Add(LocalRiga)


            ' The notes Yes/No pair mirrors the parameters pair but writes into HiddenNote, so the
            ' two choices are independent.
            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(45)
            LocalCella.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonNoteYes As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonNoteYes.ID = "ButtonNoteYes"
            ButtonNoteYes.Attributes.Add("class", "ButtonGray")
            ButtonNoteYes.Attributes.Add("style", "width:40px")
            If Login.Lingua.ToLower = "it" Then
                ButtonNoteYes.Value = "Si"
            Else
                ButtonNoteYes.Value = "Yes"
            End If
            Script = "$('" & Me.ClientID & "_ButtonNoteYes').className='ButtonGreen';" _
                & "$('" & Me.ClientID & "_ButtonNoteNo').className='ButtonGray';" _
                & "$('" & Me.ClientID & "_HiddenNote').value='true';"
            ButtonNoteYes.Attributes.Add("onclick", Script)
            LocalCella.Controls.Add(ButtonNoteYes)
            LocalRiga.Cells.Add(LocalCella)

            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(10)
            LocalCella.Text = "&nbsp;"
            LocalRiga.Cells.Add(LocalCella)

            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.Width = System.Web.UI.WebControls.Unit.Percentage(45)
            LocalCella.HorizontalAlign = HorizontalAlign.Left
            Dim ButtonNoteNo As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonNoteNo.ID = "ButtonNoteNo"
            ButtonNoteNo.Attributes.Add("class", "ButtonRed")
            ButtonNoteNo.Attributes.Add("style", "width:40px")
            ButtonNoteNo.Value = "No"
            Script = "$('" & Me.ClientID & "_ButtonNoteYes').className='ButtonGray';" _
                & "$('" & Me.ClientID & "_ButtonNoteNo').className='ButtonRed';" _
                & "$('" & Me.ClientID & "_HiddenNote').value='false';"
            ButtonNoteNo.Attributes.Add("onclick", Script)
            LocalCella.Controls.Add(ButtonNoteNo)
            LocalRiga.Cells.Add(LocalCella)

            LocalTable.Rows.Add(LocalRiga)

            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.ColumnSpan = 3
            LocalCella.Text = "&nbsp;"
            LocalRiga.Cells.Add(LocalCella)
            LocalTable.Rows.Add(LocalRiga)

            ' Two blank rows separate the questions from the confirm button.
            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.ColumnSpan = 3
            LocalCella.Text = "&nbsp;"
            LocalRiga.Cells.Add(LocalCella)
            LocalTable.Rows.Add(LocalRiga)

            LocalRiga = New System.Web.UI.WebControls.TableRow
            LocalCella = New System.Web.UI.WebControls.TableCell
            LocalCella.ColumnSpan = 3
            LocalCella.HorizontalAlign = HorizontalAlign.Center
            ' The confirm button posts the choices back to the server instead of submitting a
            ' form.
            Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ButtonConferma.Attributes.Add("style", "width:80px")
            ' The query string carries the current app, page, azione and order key forward, so the
            ' post-back lands on the same action for the same order.
            Dim Url As String = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.UrlEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.UrlEncode(Request("azione"))
            Url &= "&chiaveordine=" & System.Web.HttpUtility.UrlEncode(Request("chiaveordine"))
            ' This string is later placed inside a single-quoted JavaScript literal. The "'+…+'"
            ' pieces close that literal, append the hidden input's current value at click time,
            ' and reopen it. For example, after clicking Yes the request carries
            ' sostituisciparametri=true.
            Url &= "&sostituisciparametri='+encodeURIComponent($('" & Me.ClientID & "_HiddenParametri').value)+'"
            Url &= "&sostituiscinote='+encodeURIComponent($('" & Me.ClientID & "_HiddenNote').value)+'"
            ' GeneraUrl is called with Url and three flags before confermato is appended.
            GeneraUrl(Url, True, True, False)
            ' confermato=true marks the post as the confirmed step, as opposed to the request that
            ' opened this window.
            Url &= "&confermato=true"
            ' Both key lists are released before the AJAX call, matching what closing the window
            ' does. container2 is JavaScript-encoded because it is embedded in the quoted
            ' argument.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowsostituisciparametridefault');" _
                                                  & "DeActivateFunctionKeyList('toolwindowsostituisciparametridefault');" _
                                                  & "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowsostituisciparametridefault');")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language.Item("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            LocalCella.Controls.Add(ButtonConferma)
            LocalRiga.Cells.Add(LocalCella)

            LocalTable.Rows.Add(LocalRiga)
            Cella.Controls.Add(LocalTable)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)

            ' The connection is closed on success here, and the Finally block covers the paths
            ' where an exception skipped this line.
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Close runs only when the connection is not already closed, so the success path is
            ' not closed twice.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header strip: a 60-pixel icon cell followed by the localised title. Its
    ''' exceptions are logged and do not stop the caller from building the rest of the body.
    ''' </summary>
    Private Sub GeneraWindowSostituisciParametriDefault_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New System.Web.UI.WebControls.TableRow
            Dim Cella As New System.Web.UI.WebControls.TableCell

            Cella.Width = Unit.Pixel(60)
            Dim Icona As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' The icon's CSS class combines the fixed IconDiv class with whatever class name
            ' Login.Icona holds.
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)
            Cella = New System.Web.UI.WebControls.TableCell
            If Language.ContainsKey("sostituisciparametridefault") Then
                Cella.Text = Language.Item("sostituisciparametridefault")
            Else
                Cella.Text = "sostituisciparametridefault"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Runs after confirmation. It reads the two flags posted by the window and, for each flag
    ''' equal to "true", replaces the general combination's parameters or notes with the order's
    ''' copies. All steps share one transaction, so either everything is replaced or nothing
    ''' changes.
    ''' </summary>
    Private Sub SostituisciParametriDefault()
        Dim DBCentrale As New OdbcConnection
        Dim DBCentraleTran As OdbcTransaction = Nothing
        Try
            DBCentrale.ConnectionString = Login.DBAziendaString
            DBCentrale.Open()
            ' The transaction is begun before the first read so the lookup and every delete/insert
            ' see and change a consistent state.
            DBCentraleTran = DBCentrale.BeginTransaction()
            ' Re-reads the order's combination inside the transaction, using the same chiaveordine
            ' the window showed.
            Dim CombinazionePresseStampiMescole As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBCentrale, DBCentraleTran, Request("chiaveordine"))
            If CombinazionePresseStampiMescole.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine_" & Request("chiaveordine"))
            End If

            Dim Qs As String = ""
            Dim Ok As Boolean = True
            Dim DefaultVaiScheda As Boolean = False
            ' When neither flag is "true", nothing is read or written, the empty transaction is
            ' committed and no redirect is issued.
            If (Request("sostituisciparametri") = "true") OrElse (Request("sostituiscinote") = "true") Then
                DefaultVaiScheda = True

                'Recupera combinazione su stampi mescola
                Qs &= "SELECT CHIAVE FROM dt_stamppresmesc WHERE PRESSA=?"
                Qs &= " AND STAMPO=?"
                Qs &= " AND MESCOLA=?"
                Qs &= " AND PRODOTTO=?"
                ' ODBC binds "?" placeholders by position, so the parameters must be added in
                ' PRESSA, STAMPO, MESCOLA, PRODOTTO order. The "@" names are not used for
                ' matching.
                Dim Cmd As New OdbcCommand(Qs, DBCentrale, DBCentraleTran)
                ' If(x, "") replaces a Nothing field with an empty string, so a null value is
                ' compared as "" instead of being passed as Nothing.
                Cmd.Parameters.AddWithValue("@PRESSA", If(CombinazionePresseStampiMescole.Pressa, ""))
                Cmd.Parameters.AddWithValue("@STAMPO", If(CombinazionePresseStampiMescole.Stampo, ""))
                Cmd.Parameters.AddWithValue("@MESCOLA", If(CombinazionePresseStampiMescole.Mescola, ""))
                Cmd.Parameters.AddWithValue("@PRODOTTO", If(CombinazionePresseStampiMescole.Prodotto, ""))
                ' When no row matches, ExecuteScalar returns Nothing and CInt of Nothing is 0,
                ' which the next check turns into an error that rolls everything back.
                Dim ChiaveCombinazioneSuStampiMescola As Integer = CInt(Cmd.ExecuteScalar)
                If ChiaveCombinazioneSuStampiMescola <= 0 Then
                    Throw New Exception("Er_RecuperaChiaveCombinazione")
                End If

                ' Parameters are handled only when the parameters flag is set, so notes can be
                ' replaced on their own.
                If (Request("sostituisciparametri") = "true") Then
                    'Recupera i parametri di produzione della combinazione su stampi mescola
                    Dim ParametriStampiMescole As List(Of PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro) = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(DBCentrale, DBCentraleTran, ChiaveCombinazioneSuStampiMescola)
                    ' Deletes every existing parameter of the general combination first, so that
                    ' afterwards its set is an exact copy of the order's rather than a union of
                    ' the two. The first failed delete aborts the whole operation.
                    For Each ParametroStampiMescola As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro In ParametriStampiMescole
                        'Elimina parametri combinazione su stampi mescola
                        Ok = FunzioniOrdiniProduzione.EliminaCombinazionePresseStampiMescole_Parametri(DBCentrale, DBCentraleTran, ParametroStampiMescola.Chiave)
                        If Not Ok Then
                            Throw New Exception("Er_EliminaCombinazionePresseStampiMescole_Parametri")
                        End If
                    Next

                    'Recupera i parametri di produzione della combinazione su ordine
                    ParametriStampiMescole = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(DBCentrale, DBCentraleTran, CombinazionePresseStampiMescole.Chiave)
                    ' Copies each order parameter onto the general combination key, carrying over
                    ' the textual and both numeric values together with the tolerance type and
                    ' tolerance.
                    For Each ParametroSuOrdine As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro In ParametriStampiMescole
                        'Inserisci parametri su stampi mescola
                        Ok = FunzioniOrdiniProduzione.InserisciCombinazionePresseStampiMescole_Parametri(DBCentrale, DBCentraleTran, ChiaveCombinazioneSuStampiMescola,
                                                                                                         ParametroSuOrdine.Parametro, ParametroSuOrdine.ValoreTestuale, ParametroSuOrdine.ValoreNumerico1,
                                                                                                         ParametroSuOrdine.ValoreNumerico2, ParametroSuOrdine.TipoTolleranza, ParametroSuOrdine.Tolleranza)
                        If Not Ok Then
                            Throw New Exception("Er_InserisciCombinazionePresseStampiMescole_Parametri")
                        End If
                    Next
                End If

                ' The notes branch follows the same delete-then-copy pattern, independently of the
                ' parameters branch.
                If (Request("sostituiscinote") = "true") Then
                    'Recupera note combinazione su stampi mescola
                    Dim NoteStampiMescole As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteCombinazionePresseStampiMescole(DBCentrale, DBCentraleTran, ChiaveCombinazioneSuStampiMescola, FunzioniCommenti.ModalitaRestituzioneNota.NotaConCodice)
                    ' Notes come back as an ArrayList of objects requested with their code fields,
                    ' so each item is cast to Nota before its key is used for the delete.
                    For Each OggettoNota As Object In NoteStampiMescole
                        'Elimina note combinazione su stampi mescola
                        Dim NotaStampiCategoria As FunzioniCommenti.Nota = CType(OggettoNota, FunzioniCommenti.Nota)
                        ' Each note is deleted by its own key, and a False result aborts and rolls
                        ' back.
                        Ok = FunzioniOrdiniProduzione.EliminaNotaCombinazionePresseStampiMescole(DBCentrale, DBCentraleTran, NotaStampiCategoria.Chiave)
                        If Not Ok Then
                            Throw New Exception("Er_EliminaNotaCombinazionePresseStampiMescole")
                        End If
                    Next

                    'Recupera note combinazione su ordine
                    NoteStampiMescole = FunzioniOrdiniProduzione.RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(DBCentrale, DBCentraleTran, CombinazionePresseStampiMescole.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.NotaConCodice)
                    ' The loop variable is typed as Nota, so each item is cast implicitly.
                    ' Creation and modification user and date are taken from the order note's code
                    ' fields and passed on, so the copied notes keep their original authorship and
                    ' timestamps.
                    For Each OggettoNota As FunzioniCommenti.Nota In NoteStampiMescole
                        'Inserisci note combinazione su stampi mescola
                        Ok = FunzioniOrdiniProduzione.InserisciNotaCombinazionePresseStampiMescole(DBCentrale, DBCentraleTran, ChiaveCombinazioneSuStampiMescola, OggettoNota.Nota,
                                                                                                       OggettoNota.CampiCodice("UTENTECREAZIONE"), OggettoNota.CampiCodice("DATACREAZIONE"),
                                                                                                       OggettoNota.CampiCodice("UTENTEMODIFICA"), OggettoNota.CampiCodice("DATAMODIFICA"))
                        If Not Ok Then
                            Throw New Exception("Er_InserisciNotaCombinazionePresseStampiMescole")
                        End If
                    Next
                End If
            End If

            ' Commit comes only after every delete and insert has succeeded. Any thrown error
            ' above skips it and reaches the rollback.
            DBCentraleTran.Commit()
            DBCentrale.Close()

            ' The success redirect is issued only when at least one flag was set, which is the
            ' same condition under which work was done.
            If DefaultVaiScheda = True Then
                VaiSchedaOrdine("ok_sostituisciparametridefault")
            End If
        Catch ex As Exception
            ' The transaction is Nothing only when the failure happened before BeginTransaction,
            ' such as on Open. Otherwise everything done so far is undone.
            If Not DBCentraleTran Is Nothing Then
                DBCentraleTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' Every failure, including a missing combination or a failed delete or insert, ends on
            ' the order page with the same error key.
            VaiSchedaOrdine("er_sostituisciparametridefault")
        Finally
            If DBCentrale.State <> ConnectionState.Closed Then
                DBCentrale.Close()
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Wraps the block check in its own connection and transaction for callers that have neither.
    ''' It returns the inner overload's status string, and HashControlli comes back filled with the
    ''' check's lists.
    ''' </summary>
    Private Function ControllaBlocchi(ByRef HashControlli As Hashtable) As String
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The inner overload catches its own exceptions and returns a status string, so this
            ' Catch mainly handles failures to open the connection, begin the transaction or
            ' commit.
            Dim Stato As String = ControllaBlocchi(DBData, DBDataTran, HashControlli)
            ' The transaction is committed whatever status came back, including
            ' "er_controllablocchi" returned by the inner overload.
            DBDataTran.Commit()
            DBData.Close()
            Return Stato
        Catch ex As Exception
            ' The error status returned here is the same string used for blocking errors, so
            ' callers cannot tell a database failure from a block.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when the action may proceed, "controlla" when only warnings exist, and
    ''' "er_controllablocchi" on blocking entries or any exception. The lists found are handed back
    ''' through HashControlli.
    ''' </summary>
    Private Function ControllaBlocchi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable) As String
        Try
            'Controlla tutti i blocchi di magazzino
            If Trim(Request("confermatoblk")) <> "true" Then
                ' The check runs only until the user has confirmed. With confermatoblk=true it is
                ' skipped, "" is returned and HashControlli is left as passed in.
                Dim ChiaveFase As Integer = 0
                If Trim(Request("chiavefase")) <> "" Then
                    ' A missing or blank chiavefase stays 0, while a non-numeric one makes CInt
                    ' throw and yields "er_controllablocchi".
                    ChiaveFase = CInt(Request("chiavefase"))
                End If
                Dim CodiceFornitore As String = ""
                If Trim(Request("fornitore")) <> "" Then
                    CodiceFornitore = Request("fornitore")
                End If
                ' azione and prodotto are trimmed before the call, but the supplier code is passed
                ' as received once it is known to be non-blank.
                HashControlli = FunzioniOrdiniProduzione.ControllaBlocchi(DBData, DBDataTran, Trim(Request("azione")), CodiceFornitore, Trim(Request("prodotto")), ChiaveFase)
                ' Both the Errore and ERR entries count as blocking. For example, one Errore entry
                ' and three Avviso entries still return "er_controllablocchi", because errors are
                ' tested before warnings.
                If HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.Errore).Count > 0 OrElse HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.ERR).Count > 0 Then
                    Return "er_controllablocchi"
                ElseIf HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.Avviso).Count > 0 Then
                    Return "controlla"
                End If
            End If

            ' Reached both when the check was skipped after confirmation and when all three lists
            ' are empty.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi"
        End Try
    End Function

#Region "Crea lista di prelievo"
#Region "GUI"
    ''' <summary>
    ''' Builds the pick-list window with the same pattern as the parameters window, but larger at
    ''' 1400x500. Its body comes from GeneraWindowCreaListaPrelievo_Tabella.
    ''' </summary>
    Private Sub GeneraWindowCreaListaPrelievo()
        Try
            Dim Wnd As New WebWindow.WebWindow(Login, "windowcrealistaprelievo", True, Request("container2"))
            If Language.ContainsKey("crealistaprelievo") Then
                Wnd.Title = Language.Item("crealistaprelievo")
            Else
                Wnd.Title = "crealistaprelievo"
            End If
            Wnd.Width = 1400
            Wnd.Height = 500
            GeneraWindowCreaListaPrelievo_Tabella(Wnd)
            ' The close script is appended with &= rather than assigned, so anything already set
            ' on OnCloseWindow is kept and runs first.
            Wnd.OnCloseWindow &= "DeActivateActionKeyList('windowcrealistaprelievo');DeActivateFunctionKeyList('toolwindowcrealistaprelievo');"
            Me.Controls.Add(Wnd)

            Dim TastiAction As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            TastiAction = New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the element whose client id ends in _ButtonCercaCarico, under the
            ' windowcrealistaprelievo key list that the close script deactivates.
            TastiAction.EnterKey = Me.ClientID & "_ButtonCercaCarico"
            Dim KM As New ControlliGrafici.KeyboardManager(Login, TastiAction, "windowcrealistaprelievo")
            Me.Controls.Add(KM)

            Dim Container4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#End Region

End Class
