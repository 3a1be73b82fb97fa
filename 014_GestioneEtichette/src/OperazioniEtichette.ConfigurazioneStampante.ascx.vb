' Renders the printer-redirection configuration screens of a user control. The first part lists
' every row of pw_config_xstampa_prt, each with a status light and action buttons. The second part
' is a window for adding or editing one configuration through three lookup pickers, one for the
' user, one for the original printer and one for the replacement printer. Each button posts an
' AjaxExecute request whose "azione" query value names the action, and it carries the row's
' "chiave" where one applies. Every routine reads app, page, azione, chiave and container2
' straight from the current request. Captions come from Language, and the key itself is used when
' no entry exists. Errors are logged rather than rethrown, so a failure only leaves missing
' output.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports System.Drawing

Imports ControlliGrafici.KeyboardManager
Imports TelnoVan.TelnoVan.MatchType
Imports PopUpRicerca.PopupRicerca.ModalitaVisualizza

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni Variabili Generali"
#End Region

    ' *** Libreria PWKernel ***

#Region "Configurazione Stampante su database"
    ''' <summary>
    ''' Builds one grid row per stored configuration, ordered by CHIAVE, and adds the grid to the
    ''' given window. The company database supplies the configuration rows, and the back-office
    ''' database resolves user names. Both connections are declared outside the Try so that Finally
    ''' can close whichever ones were opened before a failure.
    ''' </summary>
    Private Sub TableBody(ByRef Window As WebWindow.WebWindow)
        Dim DBAzienda As New OdbcConnection
        Dim DB As New OdbcConnection

        Try
            ' Button and Url are reused for every button of every row; each new assignment happens
            ' only after the previous button has been added to its cell.
            Dim Button As HtmlInputButton = Nothing
            Dim Url As String = ""
            Dim TableDitte As Table = New Table
            TableDitte.CssClass = "CoolGridSmall"
            TableDitte.Width = Unit.Percentage(100)
            TableDitte.CellPadding = 0
            TableDitte.CellSpacing = 0

            ' *** Apre la connessione al database aziendale
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            ' *** Apre la connessione al database di backoffice
            DB.ConnectionString = Login.DBString
            DB.Open()

            ' *** Ricava l'elenco di configurazioni impostate sul DB
            Dim sql As String = "SELECT * FROM pw_config_xstampa_prt ORDER BY CHIAVE"
            ' Fill loads the whole table at once; an empty table produces a grid with no rows
            ' rather than an error.
            Dim DsDatiRighe As OdbcDataAdapter = New OdbcDataAdapter(sql, DBAzienda)
            Dim DtDatiRighe As New DataTable
            DsDatiRighe.Fill(DtDatiRighe)

            Dim TR As TableRow
            Dim TD As TableCell
            ' Column values are read through the row indexer, and appending & "" turns DBNull into
            ' an empty string, so a null STATO or UTENTE behaves like a blank one.
            For Each DrrRow In DtDatiRighe.Rows

                TR = New TableRow
                ' Both "A" and "S" rows are greyed out; only a blank STATO is shown as an ordinary
                ' row.
                If DrrRow("STATO") & "" = "A" OrElse DrrRow("STATO") & "" = "S" Then TR.CssClass = "GrayRow"
                TD = New TableCell
                TD.Width = Unit.Percentage(8)
                TD.HorizontalAlign = HorizontalAlign.Center

                Dim img_status As HtmlGenericControl = New HtmlGenericControl("DIV")
                ' The status light is red for "A", yellow for "S" and green for blank. Any other
                ' STATO matches no Case, so the DIV gets no class.
                Select Case (DrrRow("STATO") & "")
                    Case "A"
                        img_status.Attributes.Add("Class", "ButtonRedLight")
                    Case "S"
                        img_status.Attributes.Add("Class", "ButtonYellowLight")
                    Case ""
                        img_status.Attributes.Add("Class", "ButtonGreenLight")
                End Select
                TD.Controls.Add(img_status)

                TR.Cells.Add(TD)
                TD = New TableCell
                TD.Width = Unit.Percentage(24)
                TD.CssClass = "textTruncate"
                ' A blank UTENTE leaves the cell empty and skips the name lookup entirely.
                If DrrRow("UTENTE") & "" = "" Then
                    TD.Text = ""
                Else
                    ' Shows the code followed by the name found in an_utenti by CODICE. For
                    ' example, code U01 becomes "U01 - " followed by NOME and COGNOME joined by a
                    ' space. The same lookup is called again on the next line for the tooltip.
                    TD.Text = DrrRow("UTENTE") & " - " & Utility.GetCodeValue(DB, "an_utenti", DrrRow("UTENTE") & "", "CODICE", "CONCAT(NOME,' ',COGNOME)")
                    TD.ToolTip = DrrRow("UTENTE") & " - " & Utility.GetCodeValue(DB, "an_utenti", DrrRow("UTENTE") & "", "CODICE", "CONCAT(NOME,' ',COGNOME)")
                End If
                TR.Cells.Add(TD)
                TD = New TableCell
                TD.CssClass = "textTruncate"
                TD.Width = Unit.Percentage(29)
                ' The original and replacement printer columns show the stored values as they are,
                ' and the tooltip repeats them because textTruncate can cut the visible text.
                TD.Text = DrrRow("STAMPANTEORI") & ""
                TD.ToolTip = DrrRow("STAMPANTEORI") & ""
                TR.Cells.Add(TD)
                TD = New TableCell
                TD.CssClass = "textTruncate"
                TD.Width = Unit.Percentage(29)
                TD.Text = DrrRow("STAMPANTE") & ""
                TD.ToolTip = DrrRow("STAMPANTE") & ""
                TR.Cells.Add(TD)
                TD = New TableCell
                TD.CssClass = "textTruncate"
                TD.Width = Unit.Percentage(10)
                TD.HorizontalAlign = HorizontalAlign.Center

                ' Active rows (blank STATO) get modify and cancel buttons, while greyed rows get
                ' restore and delete buttons. All four buttons build the same query shape and
                ' differ only in azione and CSS class.
                If (DrrRow("STATO") & "" = "") Then
                    ' *** Pulsante di modifica
                    Button = New HtmlInputButton
                    Button.Attributes.Add("class", "ButtonModify")
                    Url = "app=" & Request("app")
                    Url &= "&page=" & Request("page")
                    Url &= "&azione=modificaconfigstamp"
                    ' CHIAVE identifies the row for the follow-up request; every button in the
                    ' same row sends the same key.
                    Url &= "&chiave=" & DrrRow("CHIAVE")
                    GeneraUrl(Url, True, True, True, False)
                    If Language.ContainsKey("modificaconfig") Then
                        Button.Attributes.Add("title", Language.Item("modificaconfig"))
                    Else
                        Button.Attributes.Add("title", "modificaconfig")
                    End If
                    ' The click first switches off keyboard handling for the list window and its
                    ' toolbar, then posts to the container named by container2.
                    ' JavaScriptStringEncode keeps quotes in the url or container name from
                    ' breaking the single-quoted script literals.
                    Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowconfigstampanti');DeActivateFunctionKeyList('toolwindowconfigstampanti');AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowconfigstampanti');")
                    TD.Controls.Add(Button)
                    ' *** Pulsante di cancellazione
                    Button = New HtmlInputButton
                    Button.Attributes.Add("class", "ButtonDelete")
                    Url = "app=" & Request("app")
                    Url &= "&page=" & Request("page")
                    Url &= "&azione=annullaconfigstamp"
                    ' The cancel action (annullaconfigstamp) is offered only on active rows;
                    ' AnnullaConfigStamp below checks the key this parameter carries.
                    Url &= "&chiave=" & DrrRow("CHIAVE")
                    GeneraUrl(Url, True, True, True, False)
                    If Language.ContainsKey("annullaconfig") Then
                        Button.Attributes.Add("title", Language.Item("annullaconfig"))
                    Else
                        Button.Attributes.Add("title", "annullaconfig")
                    End If
                    Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowconfigstampanti');DeActivateFunctionKeyList('toolwindowconfigstampanti');AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowconfigstampanti');")
                    TD.Controls.Add(Button)
                Else
                    ' *** Pulsante di ripristino
                    Button = New HtmlInputButton
                    Button.Attributes.Add("class", "ButtonRestore")
                    Url = "app=" & Request("app")
                    Url &= "&page=" & Request("page")
                    Url &= "&azione=ripristinaconfigstamp"
                    ' The restore action is the only way back from a greyed row; it carries the
                    ' key exactly like the modify button of an active row.
                    Url &= "&chiave=" & DrrRow("CHIAVE")
                    GeneraUrl(Url, True, True, True, False)
                    If Language.ContainsKey("ripristinaconfig") Then
                        Button.Attributes.Add("title", Language.Item("ripristinaconfig"))
                    Else
                        Button.Attributes.Add("title", "ripristinaconfig")
                    End If
                    Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowconfigstampanti');DeActivateFunctionKeyList('toolwindowconfigstampanti');AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowconfigstampanti');")
                    TD.Controls.Add(Button)
                    ' *** Pulsante di cancellazione
                    Button = New HtmlInputButton
                    Button.Attributes.Add("class", "ButtonDelete")
                    Url = "app=" & Request("app")
                    Url &= "&page=" & Request("page")
                    Url &= "&azione=eliminaconfigstamp"
                    ' Delete on a greyed row uses eliminaconfigstamp, which is a different action
                    ' from the annullaconfigstamp used on active rows.
                    Url &= "&chiave=" & DrrRow("CHIAVE")
                    GeneraUrl(Url, True, True, True, False)
                    If Language.ContainsKey("eliminaconfig") Then
                        Button.Attributes.Add("title", Language.Item("eliminaconfig"))
                    Else
                        Button.Attributes.Add("title", "eliminaconfig")
                    End If
                    Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowconfigstampanti');DeActivateFunctionKeyList('toolwindowconfigstampanti');AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowconfigstampanti');")
                    TD.Controls.Add(Button)
                End If
                TR.Cells.Add(TD)
                TableDitte.Rows.Add(TR)
            Next
            ' The grid is added only after the loop finishes, so an exception on any row leaves
            ' the window without a grid at all rather than with a partial one.
            Window.Controls.Add(TableDitte)
            ' *** Chiude la connessione al database
            DB.Close()
            ' These closes run on success; the Finally block repeats the state checks so that a
            ' connection opened before an exception is also closed.
            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' *** Chiude la connessione al database
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the add/edit window inside the container named by container2. The title depends on
    ''' azione: "modificaconfigstamp" gives the edit caption, and any other value, including an
    ''' absent one, gives the add caption. The header is added before the form, so the explanation
    ''' appears above the fields.
    ''' </summary>
    Private Sub GeneraWindowConfigurazioneStampante()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowconfigurastampante", True, CType(Request("container2"), String))
            ' *** Titolo
            If (CType(Request("azione"), String) & "").Trim = "modificaconfigstamp" Then
                Window.Title = If(Language.ContainsKey("modificaconfig"), Language.Item("modificaconfig"), "modificaconfig")
            Else
                Window.Title = If(Language.ContainsKey("aggiungiconfig"), Language.Item("aggiungiconfig"), "aggiungiconfig")
            End If
            Window.Width = 400
            Window.Height = 173
            GeneraWindowConfigurazioneStampante_Tabella_Intestazione(Window)
            GeneraWindowConfigurazioneStampante_Tabella(Window)
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=2"
            Url &= "&azione=configurastampante"
            GeneraUrl(Url, True, True, True, False)
            ' *** Al click sulla X...
            Window.OnCloseWindow = "DeActivateActionKeyList('windowconfigurastampante');DeActivateFunctionKeyList('toolwindowconfigurastampante');"
            Me.Controls.Add(Window)
            ' Binds Enter to the confirm button by its client ID, which relies on the rendered ID
            ' being this control's ClientID plus "_ButtonConferma". Renaming either side breaks
            ' the binding.
            Dim KsOggettiAzionabili As KeyboardButtonsListAction = New KeyboardButtonsListAction
            KsOggettiAzionabili.EnterKey = Me.ClientID & "_ButtonConferma"
            ' There are two managers, one for the window and one for its toolbar, and their names
            ' match those deactivated on close and on confirm.
            Dim Ks As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, KsOggettiAzionabili, "windowconfigurastampante")
            Me.Controls.Add(Ks)
            Dim Ks_T As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, New KeyboardButtonsListFunction, "toolwindowconfigurastampante")
            Me.Controls.Add(Ks_T)
            ' *** Helper details container
            Dim HelpContainer2 As New HtmlGenericControl("DIV")
            ' container4 and container5 are the divs passed to every PopupRicerca as ClientID &
            ' "_container4" and "_container5", so these IDs must stay in step with the form
            ' routine.
            HelpContainer2.ID = "container4"
            Me.Controls.Add(HelpContainer2)
            Dim HelpContainer3 As New HtmlGenericControl("DIV")
            HelpContainer3.ID = "container5"
            Me.Controls.Add(HelpContainer3)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Header strip with a fixed 60-pixel icon cell and an explanatory text. The text is chosen by
    ''' the same azione test as the window title, so edit and add each get their own explanation.
    ''' </summary>
    Private Sub GeneraWindowConfigurazioneStampante_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim TableIntestazione As New Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 3
            Dim TR As New TableRow
            Dim TD As TableCell
            TD = New TableCell
            TD.Width = Unit.Pixel(60)
            Dim DivIcona As HtmlGenericControl = New HtmlGenericControl("DIV")
            DivIcona.Attributes.Add("Class", "IconDiv Ingranaggio")
            TD.Controls.Add(DivIcona)
            TR.Cells.Add(TD)
            TD = New TableCell
            TD.CssClass = "BlueCell"
            If (CType(Request("azione"), String) & "").Trim = "modificaconfigstamp" Then
                TD.Text = If(Language.ContainsKey("spiegazioneconfigstampantemod"), Language.Item("spiegazioneconfigstampantemod"), "spiegazioneconfigstampantemod")
            Else
                TD.Text = If(Language.ContainsKey("spiegazioneconfigstampante"), Language.Item("spiegazioneconfigstampante"), "spiegazioneconfigstampante")
            End If
            TR.Cells.Add(TD)
            TableIntestazione.Rows.Add(TR)
            Window.Controls.Add(TableIntestazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the three-picker form and its confirm button. In edit mode it first loads the stored
    ''' configuration, which supplies the default picker values.
    ''' </summary>
    Private Sub GeneraWindowConfigurazioneStampante_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DB As New OdbcConnection

        Try
            ' Url ends up inside a single-quoted script literal, so its fixed parts are
            ' script-encoded. Each picker parameter instead closes the literal with
            ' '+encodeURIComponent(...)+', which means the hidden field's value is read in the
            ' browser when the button is clicked, not when the page is built.
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&utente='+encodeURIComponent(" & Utility.ValidateString(Me.ClientID & "_RicercaUtente_Hidden.value") & ")+'"
            Url &= "&stampanteori='+encodeURIComponent(" & Utility.ValidateString(Me.ClientID & "_RicercaStampanteOri_Hidden.value") & ")+'"
            Url &= "&stampante='+encodeURIComponent(" & Utility.ValidateString(Me.ClientID & "_RicercaStampante_Hidden.value") & ")+'"
            ' Only edit requests carry chiave; add requests carry no key.
            If (CType(Request("azione"), String) & "").Trim = "modificaconfigstamp" Then
                Url &= "&chiave=" & HttpUtility.JavaScriptStringEncode(Request("chiave"))
            End If
            GeneraUrl(Url, True, True, True, False)

            ' *** Apre la connessione al database
            DB.ConnectionString = Login.DBAziendaString
            ' Only the company database is opened here; the user picker gets the back-office
            ' connection string as a parameter instead.
            DB.Open()

            ' *** Se sono in modifica.....
            Dim CurrentConf As PWKernel.FunzioniStampe.ConfigurazioneStampante = Nothing
            ' A returned Chiave of zero or less counts as "not found" and is thrown, with the key
            ' in the message. The Catch below logs it, and the window then gets no form, because
            ' the table is added only at the end.
            If (CType(Request("azione"), String) & "").Trim = "modificaconfigstamp" Then
                ' *** Recupera i dati della configurazione
                CurrentConf = FunzioniStampe.RecuperaConfigurazioneStampante(DB, (CType(Request("chiave"), String) & "").Trim)
                ' *** Qualcosa e' andato storto, comunica e registra il problema
                If CurrentConf.Chiave <= 0 Then Throw New Exception("er_RecuperaConfigurazioneStampante_" & (CType(Request("chiave"), String) & "").Trim)
            End If

            Dim Tabella As Table = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.CellPadding = 2
            Tabella.CellSpacing = 2

            Dim TR As TableRow = Nothing
            Dim TD As TableCell = Nothing
            Dim ListBox As TextBox = Nothing
            Dim Ricerca As PopUpRicerca.PopupRicerca = Nothing

            ' *** Utente
            TR = New TableRow
            TD = New TableCell
            TD.Width = Unit.Percentage(25)
            TD.CssClass = "BlueCell"
            TD.Text = If(Language.ContainsKey("utente"), Language.Item("utente"), "utente")
            TR.Cells.Add(TD)
            TD = New TableCell
            TD.VerticalAlign = VerticalAlign.Top
            TD.Width = Unit.Percentage(75)
            ' The user picker searches an_utenti on the back-office database, shows the code
            ' rather than the description, and has FiltraDitta turned off.
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaUtente", "an_utenti", Me.ClientID & "_container4", Login.DBString, Application, Me.ClientID & "_container5")
            Ricerca.Width = Unit.Percentage(98)
            Ricerca.HeightWindow = 300
            Ricerca.WidthWindow = 500
            Ricerca.DescriptionField = "CONCAT(NOME,' ',COGNOME)"
            Ricerca.FiltraDitta = False
            Ricerca.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
            ' Each picker prefers the value posted with the request and falls back to the stored
            ' value only in edit mode. CurrentConf is read only on that branch, where it was
            ' loaded above, so it is never Nothing when used. In add mode with nothing posted, the
            ' picker starts empty.
            If (CType(Request("utente"), String) & "").Trim <> "" Then
                Ricerca.Value = CType(Request("utente"), String)
            ElseIf (CType(Request("azione"), String) & "").Trim = "modificaconfigstamp" Then
                Ricerca.Value = CurrentConf.Utente
            End If
            TD.Controls.Add(Ricerca)

            ' *** Stampante originale
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)
            TR = New TableRow
            TD = New TableCell
            TD.Width = Unit.Percentage(25)
            TD.CssClass = "BlueCell"
            TD.Text = If(Language.ContainsKey("stampante"), Language.Item("stampante"), "stampante")
            TR.Cells.Add(TD)
            TD = New TableCell
            TD.VerticalAlign = VerticalAlign.Top
            TD.Width = Unit.Percentage(75)
            ' Both printer pickers search an_stampanti on the company database, keyed by CHIAVE
            ' and showing DESCRIZIONE, with a wider popup than the user picker.
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaStampanteOri", "an_stampanti", Me.ClientID & "_container4", Login.DBAziendaString, Application, Me.ClientID & "_container5")
            Ricerca.Width = Unit.Percentage(97.5)
            Ricerca.HeightWindow = 500
            Ricerca.WidthWindow = 700
            Ricerca.CodeField = "CHIAVE"
            Ricerca.DescriptionField = "DESCRIZIONE"
            Ricerca.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            If (CType(Request("stampanteori"), String) & "").Trim <> "" Then
                Ricerca.Value = CType(Request("stampanteori"), String)
            ElseIf (CType(Request("azione"), String) & "").Trim = "modificaconfigstamp" Then
                Ricerca.Value = CurrentConf.StampanteOri
            End If
            TD.Controls.Add(Ricerca)

            ' *** Nuova stampante
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)
            TR = New TableRow
            TD = New TableCell
            TD.Width = Unit.Percentage(25)
            TD.CssClass = "BlueCell"
            TD.Text = If(Language.ContainsKey("stampante"), Language.Item("stampante"), "stampante")
            TR.Cells.Add(TD)
            TD = New TableCell
            TD.VerticalAlign = VerticalAlign.Top
            TD.Width = Unit.Percentage(75)
            ' This picker's hidden field (RicercaStampante_Hidden) feeds the "stampante" parameter
            ' of Url, while the previous one feeds "stampanteori".
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaStampante", "an_stampanti", Me.ClientID & "_container4", Login.DBAziendaString, Application, Me.ClientID & "_container5")
            Ricerca.Width = Unit.Percentage(97.5)
            Ricerca.HeightWindow = 500
            Ricerca.WidthWindow = 700
            Ricerca.CodeField = "CHIAVE"
            Ricerca.DescriptionField = "DESCRIZIONE"
            Ricerca.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Descrizione
            If (CType(Request("stampante"), String) & "").Trim <> "" Then
                Ricerca.Value = CType(Request("stampante"), String)
            ElseIf (CType(Request("azione"), String) & "").Trim = "modificaconfigstamp" Then
                Ricerca.Value = CurrentConf.Stampante
            End If
            TD.Controls.Add(Ricerca)
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)

            TR = New TableRow
            TD = New TableCell
            TD.ColumnSpan = 5
            TD.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonConferma As HtmlInputButton = New HtmlInputButton
            ' This ID is the one the Enter-key binding in GeneraWindowConfigurazioneStampante
            ' expects, so it must not be renamed on one side only.
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' The button caption follows the same azione test as the title.
            If (CType(Request("azione"), String) & "").Trim = "modificaconfigstamp" Then
                ButtonConferma.Value = If(Language.ContainsKey("modificaconfig"), Language.Item("modificaconfig"), "modificaconfig")
            Else
                ButtonConferma.Value = If(Language.ContainsKey("aggiungiconfig"), Language.Item("aggiungiconfig"), "aggiungiconfig")
            End If
            ' Appends confermato=true so the follow-up request can tell a confirmation apart from
            ' the first opening of the window. Url is inserted without further encoding because it
            ' already holds the script concatenation fragments, and encoding it again would turn
            ' them into literal text.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowconfigurastampante');DeActivateFunctionKeyList('toolwindowconfigurastampante');AjaxExecute('" & Url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowconfigurastampante');")
            TD.Controls.Add(ButtonConferma)
            TR.Cells.Add(TD)
            Tabella.Rows.Add(TR)

            ' The form reaches the window only if every earlier step succeeded; any exception
            ' above skips this line.
            Window.Controls.Add(Tabella)

            ' *** Chiude la connessione al database
            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' *** Chiude la connessione al database
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Handles the cancel action for the key in the request. A blank key throws before
    ''' FunzioniStampe is called, and a False result from FunzioniStampe.AnnullaConfigStamp throws
    ''' with the key in the message. Both cases are only logged, so the caller gets no indication of
    ''' failure.
    ''' </summary>
    Private Sub AnnullaConfigStamp()
        Try
            If (CType(Request("chiave"), String) & "").Trim = "" Then Throw New Exception("er_AnnullaConfigStamp_Chiave_" & (CType(Request("chiave"), String) & "").Trim)

            ' *** Esegue il comando sul database per cancellare la configurazione
            If FunzioniStampe.AnnullaConfigStamp((CType(Request("chiave"), String) & "").Trim) = False Then
                Throw New Exception("er_AnnullaConfigStamp_" & (CType(Request("chiave"), String) & "").Trim)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
