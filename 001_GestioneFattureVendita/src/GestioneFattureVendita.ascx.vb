' Builds the server side of a sales-invoice user control. Small navigation helpers emit a SCRIPT
' element whose AjaxExecute call reloads an invoice tab, the search list, a DDT or an order into
' the element named by the container1 request value. Two modal windows are also built here. The
' self-billing supplier window uses a main method that calls a header builder and a body builder,
' binds Enter to the body's confirm button, and adds the Container4 and Container5 divs that the
' supplier search popup writes into; ModificaFornitoreAutofattura saves the posted supplier in a
' transaction and then navigates back with an ok_ or er_ code. The line-notes window reads the
' azione request value to choose between a posted invoice line and an in-transit line, then builds
' a header and a scroll table of notes; every method here logs exceptions through
' Utility.LogRecord instead of rethrowing them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports ControlliGrafici
Imports PopUpRicerca
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniCommenti

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Modifiche a fattura di vendita"
    ''' <summary>
    ''' Returns to the current app's invoice card (page=6) by rendering a SCRIPT element, so the
    ''' navigation happens on the client when this control's output is injected, not through a
    ''' server redirect.
    ''' </summary>
    Private Sub VaiSchedaFattura(Optional Informazioni As String = "")
        Try
            'se si e' in gestione il documento di vendita
            Dim Codice As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            ' The app value sits inside a single-quoted JavaScript literal, so it is escaped with
            ' JavaScriptStringEncode before it is concatenated.
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url = Url & "&page=6"
            Url = Url & "&azione=caricatabella"
            ' Informazioni carries an outcome code such as ok_ModificaFornitoreAutofattura or
            ' er_ModificaFornitoreAutofattura, which is appended as given.
            Url = Url & "&informazioni=" & Informazioni
            GeneraUrl(Url, True, False, True)
            ' Appending & "" turns a missing request key into an empty string, so these
            ' comparisons never meet Nothing; the allegati tab keeps its document and image type
            ' filters, while righe and vocidispesa keep the row type and references.
            If (Request("tab") & "") = "allegati" Then
                Url = Url & "&tipodocumento=" & HttpUtility.JavaScriptStringEncode(Request("tipodocumento"))
                Url = Url & "&tipoimmagine=" & HttpUtility.JavaScriptStringEncode(Request("tipoimmagine"))
            ElseIf (Request("tab") & "") = "righe" OrElse (Request("tab") & "") = "vocidispesa" Then
                Url = Url & "&tiporiga=" & HttpUtility.JavaScriptStringEncode(Request("tiporiga"))
                ' The text '+ encodeURIComponent('...')+' closes the JavaScript literal,
                ' URL-encodes the value in the browser and reopens the literal. For a value X the
                ' script becomes AjaxExecute('...&riferimenti='+ encodeURIComponent('X')+'...'),
                ' and X first passes through Utility.ValidateString.
                Url = Url & "&riferimenti='+ encodeURIComponent('" & Utility.ValidateString(Request("riferimenti") & "", TelnoVan.TelnoVan.MatchType.All) & "')+'"
                Url = Url & "&datariferimenti='+ encodeURIComponent('" & Utility.ValidateString(Request("datariferimenti") & "", TelnoVan.TelnoVan.MatchType.All) & "')+'"
            End If
            ' The finished script calls AjaxExecute(url, container1, 'POST'); adding it to
            ' Me.Controls is what places it in the rendered response.
            Codice.InnerHtml = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(Codice)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Modifiche a DDT"
    ''' <summary>
    ''' Same pattern as the invoice card, but the app is always GestioneDDTVendita and the current
    ''' tab is forwarded so the DDT card reopens on the same tab.
    ''' </summary>
    Private Sub VaiSchedaDDT(Optional Informazioni As String = "")
        Try
            'se si e' in gestione il documento di vendita
            Dim Codice As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=GestioneDDTVendita"
            Url = Url & "&page=6"
            Url = Url & "&azione=caricatabella"
            Url = Url & "&informazioni=" & Informazioni
            Url = Url & "&tab=" & HttpUtility.JavaScriptStringEncode(Request("tab"))
            GeneraUrl(Url, True, False, False)
            Codice.InnerHtml = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(Codice)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Modifiche a Ordine"
    ''' <summary>
    ''' Informazioni is required here, and chiaveordine is forwarded so the order card loads the
    ''' same order.
    ''' </summary>
    Private Sub VaiSchedaOrdine(Informazioni As String)
        Try
            'se si e' in gestione il documento di vendita
            Dim Codice As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=GestioneOrdiniVendita"
            Url = Url & "&page=6"
            Url = Url & "&azione=caricatabella"
            Url = Url & "&informazioni=" & Informazioni
            Url = Url & "&chiaveordine=" & HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            GeneraUrl(Url, True, False, False)
            Codice.InnerHtml = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(Codice)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Ricerca Documento di Vendita"
    ''' <summary>
    ''' Reloads the search list (page=5) of the current app. Parametro is appended as given, so the
    ''' default empty value still yields an empty &amp;parametro= entry.
    ''' </summary>
    Private Sub VaiRicercaFattura(ByVal Informazioni As String, Optional ByVal Parametro As String = "")
        Try
            Dim Codice As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url = Url & "&page=5"
            Url = Url & "&azione=caricatabella"
            Url = Url & "&informazioni=" & Informazioni
            Url = Url & "&parametro=" & Parametro
            GeneraUrl(Url, True, False, True)
            Codice.InnerHtml = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(Codice)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Evento ZoomRequest"

#Region "Autofattura fornitore"

    ''' <summary>
    ''' Assembles the self-billing supplier dialog. The header builder runs before the body builder
    ''' so its table renders above the body's. The keyboard managers use the ids windowfornautofatt
    ''' and toolwindowfornautofatt, which must match the ids that OnCloseWindow and the confirm
    ''' button deactivate.
    ''' </summary>
    Private Sub GeneraWindowFornitoreAutofattura()
        Try
            Dim Window As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windowfornautofatt", True, Request("container2"))
            Window.Height = 150
            Window.Width = 460
            ' &= appends to whatever close script the WebWindow already holds instead of replacing
            ' it.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowfornautofatt');DeActivateFunctionKeyList('toolwindowfornautofatt');"
            ' A missing Language key shows the key itself as the text; the same fallback is used
            ' for every caption in this control.
            If Language.ContainsKey("gestionefornautofatt") Then
                Window.Title = Language("gestionefornautofatt")
            Else
                Window.Title = "gestionefornautofatt"
            End If
            GeneraWindowFornitoreAutofattura_Intestazione(Window)
            GeneraWindowFornitoreAutofattura_Body(Window)
            Me.Controls.Add(Window)
            Dim KeyboardList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            With KeyboardList
                ' Enter is bound to Me.ClientID plus _ButtonConferma, which matches the ID
                ' ButtonConferma given to the confirm button in the body builder.
                .EnterKey = Me.ClientID & "_ButtonConferma"
            End With
            Dim WindowKeyboard As New ControlliGrafici.KeyboardManager(Login, KeyboardList, "windowfornautofatt")
            Me.Controls.Add(WindowKeyboard)
            Dim ToolWindowKeyboard As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowfornautofatt")
            Me.Controls.Add(ToolWindowKeyboard)
            ' These divs get the client ids Me.ClientID_Container4 and Me.ClientID_Container5, the
            ' same ids the body passes to the supplier PopupRicerca. They are added even when the
            ' body builder has logged an error.
            Dim Container As HtmlGenericControl
            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)
            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

#Region "Intestazione"

    ''' <summary>
    ''' Adds a single row to the window: a fixed-width icon cell and a cell holding the localized
    ''' explanation text.
    ''' </summary>
    Private Sub GeneraWindowFornitoreAutofattura_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Cella As TableCell
            Dim Immagine As HtmlGenericControl
            Tabella = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Riga = New TableRow
            Cella = New TableCell

            Cella.Width = Unit.Pixel(60)
            Immagine = New HtmlGenericControl("DIV")
            Immagine.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Immagine)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionefornitoreautofattura") Then
                Cella.Text = Language("spiegazionefornitoreautofattura")
            Else
                Cella.Text = "spiegazionefornitoreautofattura"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Body"

    ''' <summary>
    ''' Opens its own ODBC connection and loads the invoice header so that the stored self-billing
    ''' supplier can prefill the search. It then nests a bordered table that holds the supplier
    ''' label, the search popup and the confirm button. If anything throws, nothing is added to the
    ''' window.
    ''' </summary>
    Private Sub GeneraWindowFornitoreAutofattura_Body(ByRef Window As WebWindow.WebWindow)
        Dim VenAppDBConnection As New Odbc.OdbcConnection
        Dim Tabella As Table
        Dim Riga As TableRow
        Dim Cella As TableCell
        Dim RicercaFornitore As PopUpRicerca.PopupRicerca

        Try
            VenAppDBConnection.ConnectionString = Login.DBAziendaString
            VenAppDBConnection.Open()
            Dim ChiaveFattura As Integer = 0
            ' AndAlso binds tighter than OrElse, so the test is (value not empty AndAlso not an
            ' integer) OrElse key <= 0. Traces: "abc" throws, "" leaves the key at 0 and throws,
            ' "-3" throws, "42" passes. The raw text goes into the message for the log.
            If (Request("chiavefattura") & "").Trim() <> "" AndAlso Not (Integer.TryParse((Request("chiavefattura") & "").Trim(), ChiaveFattura)) OrElse ChiaveFattura <= 0 _
                Then Throw New Exception("er_chiavefattura_" & (Request("chiavefattura") & "").Trim()) 'se l'id della chiave documento non non valido o la chiave documento e' <= 0 registra l'errore
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(VenAppDBConnection, ChiaveFattura)
            ' A Chiave that is not above zero means no header was found for that key, so the
            ' method throws before building anything.
            If Not TestataFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura) 'se non trovo la testata fattura
            Tabella = New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "PadCell"
            Dim TabellaBorder As Table = New Table
            TabellaBorder.CssClass = "WhiteTable"
            TabellaBorder.Width = Unit.Percentage(100)
            TabellaBorder.CellPadding = 3
            TabellaBorder.CellSpacing = 0
            Dim RigaBorder As TableRow = New TableRow
            Dim CellaBorder As TableCell = New TableCell
            CellaBorder.Width = Unit.Percentage(30)
            CellaBorder.CssClass = "BlueCell"
            If Language.ContainsKey("fornautofatt") Then
                CellaBorder.Text = Language("fornautofatt")
            Else
                CellaBorder.Text = "fornautofatt"
            End If
            If Language.ContainsKey("fornitoreautofattura") Then
                CellaBorder.ToolTip = Language("fornitoreautofattura")
            Else
                CellaBorder.ToolTip = "fornitoreautofattura"
            End If
            RigaBorder.Cells.Add(CellaBorder)
            CellaBorder = New TableCell
            CellaBorder.Width = Unit.Percentage(70)
            ' The two container ids match the divs added by GeneraWindowFornitoreAutofattura. The
            ' row limit for the options list comes from NumeroRigheAutocompletamento.
            RicercaFornitore = New PopUpRicerca.PopupRicerca(Login, "RicercaFornitore", "an_enti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            RicercaFornitore.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaFornitore.Width = Unit.Percentage(98)
            RicercaFornitore.DescriptionField = "RAGIONE"
            ' Results are limited by the filter TIPO='FORNITORE', and RAGIONE is the field shown
            ' as the description.
            RicercaFornitore.Filter = "TIPO='FORNITORE'"
            ' A posted fornitore takes priority over the stored one. For example, a posted F001 is
            ' shown even when the header stores F002. With neither value present, the search
            ' starts empty.
            If (Request("fornitore") & "").Trim() <> "" Then
                RicercaFornitore.Value = Request("fornitore")
            ElseIf (TestataFattura.FornitoreAutofattura & "").Trim <> "" Then
                RicercaFornitore.Value = (TestataFattura.FornitoreAutofattura & "").Trim
            End If
            CellaBorder.Controls.Add(RicercaFornitore)
            RigaBorder.Cells.Add(CellaBorder)
            TabellaBorder.Rows.Add(RigaBorder)
            RigaBorder = New TableRow
            CellaBorder = New TableCell
            CellaBorder.ColumnSpan = 2
            CellaBorder.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As HtmlInputButton = New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then ButtonConferma.Value = Language("conferma") Else ButtonConferma.Value = "conferma"
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url = Url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url = Url & "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' The supplier code is read from the popup's hidden field when the button is clicked,
            ' not when the page is built, using the same break-out-of-literal concatenation as the
            ' invoice card.
            Url = Url & "&fornitore='+ encodeURIComponent($('" & Me.ClientID & "_RicercaFornitore_Hidden').value) +'"
            GeneraUrl(Url, False, False, True)
            ' The key lists are deactivated first so the window's Enter binding stops. The script
            ' then posts the same app, page and azione with confermato=true into container2 and
            ' passes the windowfornautofatt object as the fourth argument.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowfornautofatt');DeActivateFunctionKeyList('toolwindowfornautofatt');AjaxExecute('" & Url & "&confermato=true', '" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST', windowfornautofatt);")
            CellaBorder.Controls.Add(ButtonConferma)
            RigaBorder.Cells.Add(CellaBorder)
            TabellaBorder.Rows.Add(RigaBorder)
            Cella.Controls.Add(TabellaBorder)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
            ' The connection is closed both here and in Finally. The enum State converts to True
            ' whenever it is not Closed (which is 0), so Finally closes only a connection left
            ' open by an exception.
            VenAppDBConnection.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        Finally
            If VenAppDBConnection.State Then VenAppDBConnection.Close()
        End Try
    End Sub

#End Region

#Region "Controlli"

    ''' <summary>
    ''' Returns an empty string when the data is valid, at_chiavefattura when the invoice key fails
    ''' the same test used by the body builder, and er_ControllaDatiFornitoreAutofattura when an
    ''' exception occurs.
    ''' </summary>
    Private Function ControllaDatiFornitoreAutofattura() As String
        Try
            Dim ChiaveFattura As Integer = 0
            If (Request("chiavefattura") & "").Trim() <> "" AndAlso Not (Integer.TryParse((Request("chiavefattura") & "").Trim(), ChiaveFattura)) OrElse ChiaveFattura <= 0 _
                Then Return "at_chiavefattura" 'se l'id della chiave fattura non non valido o la chiave fattura e' <= 0 registra l'errore
            Return ""
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return "er_ControllaDatiFornitoreAutofattura"
        End Try
    End Function

#End Region

#Region "Aggiorna Fornitore"

    ''' <summary>
    ''' Saves the posted supplier onto the invoice inside one transaction. A False result from
    ''' AggiornaFornitoreAutofattura is turned into an exception so that both rollback and error
    ''' navigation take the catch path. The supplier is trimmed, so a missing value is passed as an
    ''' empty string.
    ''' </summary>
    Private Sub ModificaFornitoreAutofattura()
        Dim VenAppDBConnection As New Odbc.OdbcConnection
        Dim VenAppDBTransaction As Odbc.OdbcTransaction = Nothing
        Try
            VenAppDBConnection.ConnectionString = Login.DBAziendaString
            VenAppDBConnection.Open()
            VenAppDBTransaction = VenAppDBConnection.BeginTransaction
            Dim ChiaveFattura As Integer = 0
            If (Request("chiavefattura") & "").Trim() <> "" AndAlso Not (Integer.TryParse((Request("chiavefattura") & "").Trim(), ChiaveFattura)) OrElse ChiaveFattura <= 0 _
                Then Throw New Exception("er_chiavefattura_" & (Request("chiavefattura") & "").Trim()) 'se l'id della chiave fattura non non valido o la chiave fattura e' <= 0 registra l'errore
            If Not FunzioniFattureVendita.AggiornaFornitoreAutofattura(VenAppDBConnection, VenAppDBTransaction, ChiaveFattura, (Request("fornitore") & "").Trim()) Then Throw New Exception("er_AggiornaFornitoreAutofattura_" & ChiaveFattura & "_" & (Request("fornitore") & "").Trim())
            ' Finalizza l'inserimento dati
            VenAppDBTransaction.Commit()
            ' The connection is closed before navigation, so the ok_ script is emitted only after
            ' the commit.
            VenAppDBConnection.Close()
            VaiSchedaFattura("ok_ModificaFornitoreAutofattura")
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' The transaction is Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only when a transaction exists.
            If VenAppDBTransaction IsNot Nothing Then VenAppDBTransaction.Rollback()
            ' The error path still emits navigation, which returns the client to the invoice card
            ' carrying the er_ code.
            VaiSchedaFattura("er_ModificaFornitoreAutofattura")
        Finally
            If VenAppDBConnection.State Then VenAppDBConnection.Close()
        End Try
    End Sub

#End Region

#End Region

#End Region

#Region "Note Fattura in transito"
    ''' <summary>
    ''' Builds the notes dialog for a single line. The search containers are added first, the table
    ''' content comes from GeneraWindowNoteRiga_Tabella, and the close script reloads the list that
    ''' matches the kind of line being edited.
    ''' </summary>
    Private Sub GeneraWindowNoteRiga()
        Try
            Dim Container As HtmlGenericControl = New HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

            'Proietto la finestra di dialogo
            Dim Window As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windownoteriga", True, Request("container2"))
            If Language.ContainsKey("gestionenote") Then
                Window.Title = Language("gestionenote")
            Else
                Window.Title = "gestionenote"
            End If
            Window.Height = 400
            Window.Width = 800

            GeneraWindowNoteRiga_Tabella(Window)

            'Gestisco il comando di uscita
            Window.OnCloseWindow = "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');"
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            ' The in-transit actions reload page=4 with GeneraUrl flags (True, True, False), and
            ' the posted-line actions reload page=6 with (True, False, True). Any other azione
            ' leaves only the app parameter in the Url.
            If Request("azione") & "" = "visualizzanoterigaintransito" OrElse Request("azione") & "" = "gestiscinoterigaintransito" OrElse Request("azione") & "" = "modificanotarigaintransito" Then
                Url = Url & "&page=4"
                Url = Url & "&azione=caricatabella"
                GeneraUrl(Url, True, True, False)
            ElseIf Request("azione") & "" = "visualizzanoteriga" OrElse Request("azione") & "" = "gestiscinoteriga" OrElse Request("azione") & "" = "modificanotariga" Then
                Url = Url & "&page=6"
                Url = Url & "&azione=caricatabella"
                GeneraUrl(Url, True, False, True)
            End If
            ' Closing the window both deactivates the key lists and reloads the list into
            ' container1.
            Window.OnCloseWindow &= "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(Window)

            'registro i gestori degli eventi utilizzati per gestire gli input da tastiera
            Dim KeyboardList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            With KeyboardList
                If Request("azione") & "" <> "visualizzanote" Then .EnterKey = Me.ClientID & "_ButtonConferma"
            End With
            Dim WindowKeyboard As New ControlliGrafici.KeyboardManager(Login, KeyboardList, "windownoteriga")
            Me.Controls.Add(WindowKeyboard)
            Dim ToolWindowKeyboard As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindownoteriga")
            Me.Controls.Add(ToolWindowKeyboard)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Both line structures start as new empty instances and only one is loaded, depending on
    ''' azione. The other keeps its default values, and both are passed to the header and body
    ''' builders.
    ''' </summary>
    Private Sub GeneraWindowNoteRiga_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim VenAppDBConnection As New Odbc.OdbcConnection
        Try
            VenAppDBConnection.ConnectionString = Login.DBAziendaString
            VenAppDBConnection.Open()
            Dim RigaFattura As New PWKernel.FunzioniFattureVendita.RigaFattura
            Dim RigaFatturaInTransito As New PWKernel.FunzioniFattureVendita.RigaFatturaInTransito
            If Request("azione") & "" = "visualizzanoterigaintransito" OrElse Request("azione") & "" = "gestiscinoterigaintransito" OrElse Request("azione") & "" = "modificanotarigaintransito" Then
                ' The chiaveriga request value is passed as received, and the third argument is
                ' True for both kinds of line.
                RigaFatturaInTransito = FunzioniFattureVendita.RecuperaRigaFatturaVendita_InTransito(VenAppDBConnection, Request("chiaveriga"), True)
            ElseIf Request("azione") & "" = "visualizzanoteriga" OrElse Request("azione") & "" = "gestiscinoteriga" OrElse Request("azione") & "" = "modificanotariga" Then
                RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(VenAppDBConnection, Request("chiaveriga"), True)
            End If
            GeneraWindowNoteRiga_Tabella_Intestazione(Window, RigaFattura, RigaFatturaInTransito)
            Dim ScrollTable As ControlliGrafici.ScrollTable
            ' The view-only actions build the scroll table with 300 where the editing actions use
            ' 200; view-only actions also get no insert footer.
            If Request("azione") & "" = "visualizzanoteriga" OrElse Request("azione") & "" = "visualizzanoterigaintransito" Then
                ScrollTable = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "TabellaNoteRiga", 300, True, 700, True, True)
            Else
                ScrollTable = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "TabellaNoteRiga", 200, True, 700, True, True)
            End If
            Window.Controls.Add(ScrollTable)
            ' The header and body are assigned after the ScrollTable has been added to the window.
            ScrollTable.Header = GeneraWindowNoteRiga_Tabella_Header()
            ScrollTable.Body = GeneraWindowNoteRiga_Tabella_Dati(RigaFattura, RigaFatturaInTransito)
            ' Only actions that allow editing get the footer returned by
            ' GeneraWindowNoteRiga_Tabella_Inserisci.
            If Request("azione") & "" <> "visualizzanoteriga" AndAlso Request("azione") & "" <> "visualizzanoterigaintransito" Then ScrollTable.Footer = GeneraWindowNoteRiga_Tabella_Inserisci()
            VenAppDBConnection.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        Finally
            If VenAppDBConnection.State Then VenAppDBConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The first row holds the icon and the localized explanation. The second row's cell is filled
    ''' by GeneraWindowNoteRiga_Tabella_Intestazione_DatiRiga, which receives whichever line
    ''' structure was loaded.
    ''' </summary>
    Private Sub GeneraWindowNoteRiga_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByVal RigaFatturaInTransito As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito)
        Try
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Cella As TableCell
            Dim Immagine As HtmlGenericControl
            Tabella = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)
            Cella.RowSpan = 5
            Immagine = New HtmlGenericControl("DIV")
            Immagine.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Immagine)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegestionenoteriga") Then
                Cella.Text = Language("spiegazionegestionenoteriga")
            Else
                Cella.Text = "spiegazionegestionenoteriga"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Riga = New TableRow
            Cella = New TableCell
            GeneraWindowNoteRiga_Tabella_Intestazione_DatiRiga(Cella, RigaFattura, RigaFatturaInTransito)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

#End Region

End Class
