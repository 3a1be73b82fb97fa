' Builds the server-side parts of the proforma invoice screens for row notes, row description
' editing and the document-links window, and handles the matching confirm actions. Each builder
' reads its keys and the current action from Request. It renders buttons whose onclick calls
' AjaxExecute with a query string assembled here, so the next request carries azione, chiaveriga,
' chiavenota and the user's input back to the insert, modify or delete handlers. After a note is
' saved or removed, the handlers inject a script that reloads the note list into container2. The
' description handler writes through its own ODBC connection and transaction, then returns to the
' proforma card. Failures are logged with the current user, and the handlers also turn them into
' an error code passed to VaiSchedaFatturaProforma.
Imports PWKernel
Imports PWKernel.FunzioniFattureProforma
Imports PWKernel.GestioneIVA
Imports CambioValuta.FunzioniCambioValuta
Imports PWKernel.Magazzino
Imports PWKernel.FunzioniDocumenti
Imports PWKernel.FunzioniCommenti
Imports ControlliGrafici
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl
#Region "Note riga proforma"
    ''' <summary>
    ''' Builds the single-row input strip of the row-note window: a multiline note box, a
    ''' carry-over-to-invoice checkbox and one action button whose mode follows Request("azione").
    ''' It returns the Table, or Nothing after logging if anything throws, for example when
    ''' riportanotasufattura is not a valid Boolean.
    ''' </summary>
    Private Function GeneraWindowNoteRigaProforma_Tabella_Inserisci_Dati() As System.Web.UI.WebControls.Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            ' Starts as an empty note and is loaded from storage only when chiavenota is present
            ' and the action is modificanotarigaproforma. With any other action, the fallbacks
            ' below read the fields of this empty object.
            Dim NotaRiga As New FunzioniCommenti.Nota()
            If (Request("chiavenota") IsNot Nothing) AndAlso Request("chiavenota").Trim() <> "" Then
                If Request("azione") = "modificanotarigaproforma" Then
                    NotaRiga = FunzioniFattureProforma.RecuperaNotaRigaFatturaProforma(Request("chiavenota"), FunzioniCommenti.ModalitaRestituzioneNota.COMPLETA)
                End If
            End If

            Dim riga As New TableRow
            Dim colonnaInput As New TableCell
            colonnaInput.Width = Unit.Percentage(90)
            Dim TextBoxInput As New TextBox
            TextBoxInput.ID = "TextNota"
            TextBoxInput.MaxLength = 8000
            TextBoxInput.CssClass = "WhiteTable"
            TextBoxInput.Width = Unit.Percentage(98)
            TextBoxInput.TextMode = TextBoxMode.MultiLine
            TextBoxInput.Rows = 4
            Utility.AssegnaAttributiTextNota(TextBoxInput)

            ' Text already posted back in nota takes precedence over the stored note, so a
            ' redisplayed window keeps what the user typed. A new note with no chiavenota starts
            ' empty.
            If (Request("nota") IsNot Nothing) AndAlso Request("nota").Trim() <> "" Then
                TextBoxInput.Text = Request("nota")
            Else
                If (Request("chiavenota") IsNot Nothing) AndAlso Request("chiavenota").Trim() <> "" Then
                    TextBoxInput.Text = NotaRiga.Nota
                End If
            End If

            ' On the client, any keystroke that leaves the box non-empty ticks the carry-over
            ' checkbox, and clearing the box unticks it. The element IDs are this control's
            ' ClientID plus the server IDs TextNota and CheckRiportaNotaSuFattura, so renaming
            ' either control breaks this script and the URLs below.
            TextBoxInput.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextNota').value !=''){$('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked = false}")
            colonnaInput.Controls.Add(TextBoxInput)
            riga.Cells.Add(colonnaInput)

            colonnaInput = New TableCell
            colonnaInput.Width = Unit.Percentage(4)
            colonnaInput.HorizontalAlign = HorizontalAlign.Center

            Dim CheckRiportaNotaSuFattura As New System.Web.UI.HtmlControls.HtmlInputCheckBox
            CheckRiportaNotaSuFattura.ID = "CheckRiportaNotaSuFattura"

            ' Follows the same precedence as the note text: a posted value wins over the stored
            ' RIPORTASUFATTURA field. Boolean.Parse accepts only True or False in any letter case,
            ' so a value such as 1 throws and the method returns Nothing.
            If (Request("riportanotasufattura") IsNot Nothing) AndAlso Request("riportanotasufattura").Trim() <> "" Then
                CheckRiportaNotaSuFattura.Checked = Boolean.Parse(Request("riportanotasufattura"))
            Else
                If (Request("chiavenota") IsNot Nothing) AndAlso Request("chiavenota").Trim() <> "" Then
                    CheckRiportaNotaSuFattura.Checked = NotaRiga.CampiCodice("RIPORTASUFATTURA")
                End If
            End If
            colonnaInput.Controls.Add(CheckRiportaNotaSuFattura)
            riga.Cells.Add(colonnaInput)

            colonnaInput = New TableCell
            colonnaInput.Width = Unit.Percentage(6)
            colonnaInput.HorizontalAlign = HorizontalAlign.Center

            Dim ButtonAzione As New HtmlControls.HtmlInputButton
            Dim url As String = ""

            ' The url is a fragment of a JavaScript string literal. Server values pass through
            ' JavaScriptStringEncode so they cannot close the surrounding single quotes, while the
            ' '+ ... +' pieces break out of the literal to read the note and checkbox at click
            ' time. In edit mode the button resends the same azione with confermato=true and
            ' chiavenota, which ModificaNotaRigaProforma uses to find the record.
            If Request("azione") = "modificanotarigaproforma" Then
                ButtonAzione.Attributes.Add("class", "ButtonModify")
                url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                url = url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                url = url & "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
                url = url & "&confermato=" & "true"
                GeneraUrl(url, True, False, True)
                url = url & "&chiaveriga=" & HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
                url = url & "&chiavenota=" & HttpUtility.JavaScriptStringEncode(Request("chiavenota"))
                ' The note text is passed through encodeURIComponent and then escape. The save
                ' handlers apply one UrlDecode to Request("nota") before storing it.
                url = url & "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
                url = url & "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked)+'"
                ' Before posting, the keyboard lists registered for windownoteriga are switched
                ' off. The results go to the element named by container2, with windownoteriga as
                ' the fourth argument.
                ButtonAzione.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
            ElseIf Request("azione") = "gestiscinoterigaproforma" Then
                ButtonAzione.Attributes.Add("class", "ButtonAdd")
                url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                url = url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
                url = url & "&azione=" & "inseriscinotarigaproforma"
                GeneraUrl(url, True, False, True)
                url = url & "&chiaveriga=" & HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
                url = url & "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
                url = url & "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked)+'"
                ButtonAzione.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
            End If

            colonnaInput.Controls.Add(ButtonAzione)
            riga.Cells.Add(colonnaInput)

            Tabella.Rows.Add(riga)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reloads the row-note list after a change by adding a SCRIPT element that calls AjaxExecute
    ''' with azione=gestiscinoterigaproforma and the current chiaveriga, targeting container2. Any
    ''' exception here is swallowed without logging, so if the reload fails the list is not
    ''' refreshed, although the change saved earlier stays stored.
    ''' </summary>
    Private Sub RicaricaWindowNoteRigaProforma()

        Try
            'ricarico elenco note di riga
            Dim RefreashElenco As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            url = url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))

            url = url & "&azione=gestiscinoterigaproforma"
            url = url & "&chiaveriga=" & HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
            GeneraUrl(url, True, False, True)
            RefreashElenco.InnerHtml = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            Me.Controls.Add(RefreashElenco)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Inserisce una nota di riga fattura proforma nel DB
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InserisciNotaRigaProforma()
        Try

            ' chiavefattura is taken from the request, not from the row, and riportanotasufattura
            ' is passed as the raw request string. A False result is turned into an exception so
            ' the catch below logs it and redirects with er_inseriscinotariga.
            If FunzioniFattureProforma.InserisciNotaRigaFatturaProforma(Request("chiaveriga"),
                                                                        Request("chiavefattura"),
                                                                        System.Web.HttpUtility.UrlDecode(Request("nota")),
                                                                        FunzioniCommenti.TipoNota.NoteTestataProforma,
                                                                        Request("riportanotasufattura")) = False Then
                Throw New Exception("er_InserisciNotaRigaOrdine")
            End If

            'ricarico window note riga proforma
            RicaricaWindowNoteRigaProforma()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_inseriscinotariga", "")
        End Try
    End Sub
    ''' <summary>
    ''' Modifica una nota di riga fattura proforma nel DB
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModificaNotaRigaProforma()
        Try

            ' Only the note key, the decoded text and the carry-over flag are sent; the row key is
            ' not part of this update. On success the list window is reloaded; on failure the user
            ' is sent back to the proforma card with er_modificanotariga.
            If FunzioniFattureProforma.ModificaNotaRigaFatturaProforma(Request("chiavenota"), System.Web.HttpUtility.UrlDecode(Request("nota")), Request("riportanotasufattura")) = False Then
                Throw New Exception("er_ModificaNotaRigaFattura")
            End If

            'ricarico window note riga proforma
            RicaricaWindowNoteRigaProforma()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_modificanotariga", "")
        End Try
    End Sub
    ''' <summary>
    ''' elimina una nota riga fattura proforma dal DB
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EliminaNotaRigaProforma()
        Try
            ' A False return is raised as an exception, so logging and the er_eliminanotariga
            ' redirect happen in one place. The list is reloaded only on success.
            If FunzioniFattureProforma.EliminaNotaRigaFatturaProforma(Request("chiavenota"), True) = False Then
                Throw New Exception("er_EliminaNotaRigaFattura")
            End If

            'ricarico window note riga proforma
            RicaricaWindowNoteRigaProforma()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_eliminanotariga", "")
        End Try
    End Sub
#End Region
#Region "Modifica descrizione riga proforma"
    ''' <summary>
    ''' Shows the 400 by 200 window for editing one row's product description;
    ''' GeneraWindowModificaDescrizione_Tabella builds its content. It also registers two
    ''' KeyboardManagers named windowmodificadescrizione and toolwindowmodificadescrizione.
    ''' OnCloseWindow and the confirm button deactivate lists by those same names, so the names must
    ''' stay in step.
    ''' </summary>
    Private Sub GeneraWindowModificaDescrizione()
        Try
            Dim window As New WebWindow.WebWindow(Login, "windowmodificadescrizione", True, Request("container2"))

            '----titolo
            If Language.ContainsKey("titolomodificadescrizione") Then
                window.Title = Language("titolomodificadescrizione")
            Else
                window.Title = "titolomodificadescrizione"
            End If
            window.Width = 400
            window.Height = 200
            GeneraWindowModificaDescrizione_Tabella(window)
            window.OnCloseWindow = "DeActivateActionKeyList('windowmodificadescrizione');DeActivateFunctionKeyList('toolwindowmodificadescrizione');"
            Me.Controls.Add(window)

            ' Enter in this window is bound to the confirm button by client ID. The ID is built
            ' from this control's ClientID and the server ID ButtonConferma set in
            ' GeneraWindowModificaDescrizione_Tabella.
            Dim Action As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            'invio
            Action.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim keyboardManager As New ControlliGrafici.KeyboardManager(Login, Action, "windowmodificadescrizione")
            Me.Controls.Add(keyboardManager)

            'combinazione tasti
            Dim keyboardMangerTool As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowmodificadescrizione")
            Me.Controls.Add(keyboardMangerTool)

            'na picca di div
            Dim div As HtmlControls.HtmlGenericControl
            div = New HtmlControls.HtmlGenericControl("DIV")
            div.ID = "Container4"
            Me.Controls.Add(div)
            div = New HtmlControls.HtmlGenericControl("DIV")
            div.ID = "Container5"
            Me.Controls.Add(div)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the description window: the header is added first, then the current row is loaded to
    ''' prefill the text box. If chiaveriga does not resolve to a row with a positive Chiave, the
    ''' exception is logged and the window keeps only the header.
    ''' </summary>
    Private Sub GeneraWindowModificaDescrizione_Tabella(ByRef Window As WebWindow.WebWindow)
        Try

            'intestazione
            GeneraWindowModificaDescrizione_Tabella_Intestazione(Window)

            'recupero riga proforma (x la descrizione prodotto)
            Dim RigaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(Request("chiaveriga"), False, FunzioniCommenti.ModalitaRestituzioneNota.COMPLETA)
            If RigaProforma.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request("chiaveriga"))
            'mi segno i controlli case input x poter recuperare in seguito il valore digitato dall'utente
            Dim TextDescriziione As TextBox = Nothing

            '<table>
            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            '<tr>
            Dim riga As New TableRow
            '<td>
            Dim colonnaTabella As New TableCell
            colonnaTabella.CssClass = "PadCell"

            '<table type=white>
            Dim tabellaSfondoWhite As New Table
            tabellaSfondoWhite.CssClass = "WhiteTable"
            tabellaSfondoWhite.Width = Unit.Percentage(100)
            tabellaSfondoWhite.CellPadding = 1
            tabellaSfondoWhite.CellSpacing = 0

            Dim rigaInput As New TableRow
            Dim colonnaInput As TableCell
            'td descrizione
            colonnaInput = New TableCell
            colonnaInput.Width = Unit.Percentage(30)
            colonnaInput.CssClass = "BlueCell"
            ' Every label falls back to its own lookup key when the Language dictionary has no
            ' entry, so a missing translation shows the key instead of failing.
            If Language.ContainsKey("descrizione") Then
                colonnaInput.Text = Language("descrizione")
            Else
                colonnaInput.Text = "descrizione"
            End If
            rigaInput.Cells.Add(colonnaInput)
            'td input
            colonnaInput = New TableCell
            colonnaInput.Width = Unit.Percentage(70)
            'creo text value
            TextDescriziione = New TextBox
            TextDescriziione.ID = "TextDescProdotto"
            TextDescriziione.Width = Unit.Percentage(90)
            TextDescriziione.CssClass = "InputWhite"
            TextDescriziione.MaxLength = 255
            'valore descrizione prodotto
            If Request("descprodotto") IsNot Nothing AndAlso Request("descprodotto").Trim <> "" Then
                TextDescriziione.Text = Request("descprodotto")
            Else
                TextDescriziione.Text = RigaProforma.DescrizioneProdotto
            End If
            colonnaInput.Controls.Add(TextDescriziione)
            rigaInput.Cells.Add(colonnaInput)
            tabellaSfondoWhite.Rows.Add(rigaInput)
            '</tr>

            '<tr>
            '<td colspn=2 >
            rigaInput = New TableRow
            colonnaInput = New TableCell

            colonnaInput.HorizontalAlign = HorizontalAlign.Right
            colonnaInput.ColumnSpan = 2
            colonnaInput.Text = "&nbsp;"
            rigaInput.Cells.Add(colonnaInput)
            tabellaSfondoWhite.Rows.Add(rigaInput)
            '</tr>

            '<tr>
            rigaInput = New TableRow
            colonnaInput = New TableCell
            'button conferma modifica descrizione prodotto
            colonnaInput.HorizontalAlign = HorizontalAlign.Right
            colonnaInput.ColumnSpan = 2
            Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                Button.Value = Language("conferma")
            Else
                Button.Value = "conferma"
            End If

            'url conferma modifica descrizione
            Dim url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            url = url & "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            url = url & "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            url = url & "&confermato=" & "true"
            url = url & "&descprodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextDescProdotto').value) +'"
            url = url & "&chiaveriga=" & HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
            GeneraUrl(url, False, True, True)
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificadescrizione');DeActivateFunctionKeyList('toolwindowmodificadescrizione');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificadescrizione');")

            colonnaInput.Controls.Add(Button)
            rigaInput.Cells.Add(colonnaInput)
            tabellaSfondoWhite.Rows.Add(rigaInput)

            colonnaTabella.Controls.Add(tabellaSfondoWhite)
            riga.Cells.Add(colonnaTabella)
            Tabella.Rows.Add(riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the header strip of the description window, a 60-pixel icon cell and a caption cell,
    ''' and adds it to the window before the input table.
    ''' </summary>
    Private Sub GeneraWindowModificaDescrizione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try
            '<table>
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            '<tr>
            Dim riga As New TableRow

            '<td icona>
            Dim colonnaTabella As New TableCell
            colonnaTabella.Width = Unit.Pixel(60)
            Dim div As New HtmlControls.HtmlGenericControl("DIV")
            div.Attributes.Add("Class", "IconDiv FattureVendita")
            colonnaTabella.Controls.Add(div)
            riga.Cells.Add(colonnaTabella)

            '<td intestazione>
            colonnaTabella = New TableCell
            colonnaTabella.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionemodificadescrizione") Then
                colonnaTabella.Text = Language("intestazionemodificadescrizione")
            Else
                colonnaTabella.Text = "intestazionemodificadescrizione"
            End If
            riga.Cells.Add(colonnaTabella)
            Tabella.Rows.Add(riga)
            '</tr>

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Saves a new product description for one proforma row. A blank or whitespace-only
    ''' descprodotto reopens the edit window with an at_descrizione alert and never touches the
    ''' database. Otherwise the row and its invoice header are read on a dedicated ODBC connection.
    ''' A transaction is opened and the row rewritten only when the trimmed description differs from
    ''' the stored one.
    ''' </summary>
    Private Sub ModificaDescrizioneRiga()
        Dim conn As New System.Data.Odbc.OdbcConnection
        Dim trans As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            Dim Descrizione As String = ""
            ' The value is trimmed once here, so an input made only of spaces becomes empty and
            ' takes the alert branch.
            If Request("descprodotto") IsNot Nothing Then Descrizione = Request("descprodotto").Trim

            If Descrizione <> "" Then
                'connessione al database
                conn.ConnectionString = Login.DBAziendaString
                conn.Open()

                Dim RigaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(conn, Request("chiaveriga"), False, FunzioniCommenti.ModalitaRestituzioneNota.COMPLETA)
                If RigaProforma.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request("chiaveriga"))
                Dim FatturaProforma As New PWKernel.FunzioniFattureProforma.TestataFatturaProforma
                ' trans is still Nothing here, so the header is read outside any transaction. The
                ' header supplies ScontoPagamento for the rewrite below.
                FatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(conn, trans, RigaProforma.ChiaveFattura)

                ' Example: a stored "Vite M6 " and a typed " Vite M6" both trim to "Vite M6", so
                ' nothing is written, yet the user still receives ok_modificadescrizione.
                If RigaProforma.DescrizioneProdotto.Trim() <> Descrizione.Trim() Then
                    'modifica riga
                    trans = conn.BeginTransaction
                    ' Every other argument is copied unchanged from the loaded row, so this call
                    ' rewrites the whole row with only the description replaced. A False result is
                    ' raised as an exception, and the catch rolls the transaction back.
                    If FunzioniFattureProforma.ModificaRigaFatturaProforma(conn, trans,
                          RigaProforma.Chiave, RigaProforma.Prodotto, RigaProforma.Quantita,
                          RigaProforma.Prezzo, RigaProforma.Sconto1, RigaProforma.Sconto2,
                          RigaProforma.Sconto3, RigaProforma.Sconto4, RigaProforma.Sconto5,
                          RigaProforma.Sconto6, RigaProforma.Sconto7, RigaProforma.Sconto8,
                          RigaProforma.Sconto9, RigaProforma.ScontoNC, RigaProforma.CodiceIva,
                          RigaProforma.Riferimenti, RigaProforma.DataRiferimenti, RigaProforma.Omaggio,
                          True, Descrizione,
                          RigaProforma.UMVendita, RigaProforma.QuantitaVendita, RigaProforma.PrezzoVendita, RigaProforma.Valuta, FatturaProforma.ScontoPagamento, RigaProforma.Cambio) = False Then
                        Throw New Exception("er_ModificaRigaFatturaProforma_" & Request("chiaveriga"))
                    End If
                    trans.Commit()
                End If

                conn.Close()
                'vado in scheda proforma
                VaiSchedaFatturaProforma("ok_modificadescrizione", "")
            Else
                'se la descrizione è composta da soli spazi o è vuota
                GeneraWindowModificaDescrizione()

                ' The alert is added after the reopened edit window and receives the
                ' at_descrizione key together with the current request.
                Dim WindowPWAlert As New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_descrizione", Request, "", "", "", "", "", "")
                Me.Controls.Add(WindowPWAlert)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' trans is assigned only once BeginTransaction runs, so errors during the initial
            ' reads skip the rollback. The Finally block then closes the connection if the normal
            ' Close was not reached.
            If trans IsNot Nothing Then trans.Rollback()
            VaiSchedaFatturaProforma("er_modificadescrizione", "")
        Finally
            If conn.State <> Data.ConnectionState.Closed Then conn.Close()
        End Try
    End Sub
#End Region
#Region "Legami con altri documenti (Sessione acquisti)"

    ''' <summary>
    ''' Shows the 700 by 300 document-links window and passes Errore through to
    ''' GeneraWindowLegaDocumento_Tabella, which builds the content. Unlike the description window,
    ''' its action KeyboardManager gets a new list with no Enter key assigned.
    ''' </summary>
    Private Sub GeneraWindowLegaDocumento(ByVal Errore As String)
        Try
            Dim window As New WebWindow.WebWindow(Login, "windowlegamidocumento", True, Request("container2"))

            '----titolo
            If Language.ContainsKey("legamidocumento") Then
                window.Title = Language("legamidocumento")
            Else
                window.Title = "legamidocumento"
            End If

            window.Width = 700
            window.Height = 300

            GeneraWindowLegaDocumento_Tabella(window, Errore)

            ' The close handler switches off the two keyboard lists registered just below under
            ' the same window-based names.
            window.OnCloseWindow = "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');"
            Me.Controls.Add(window)

            Dim keyboardManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowlegamidocumento")
            Me.Controls.Add(keyboardManager)

            'combinazione tasti
            Dim keyboardMangerTool As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowlegamidocumento")
            Me.Controls.Add(keyboardMangerTool)

            'na picca di divv
            Dim div As HtmlControls.HtmlGenericControl
            div = New HtmlControls.HtmlGenericControl("DIV")
            div.ID = "Container4"
            Me.Controls.Add(div)
            div = New HtmlControls.HtmlGenericControl("DIV")
            div.ID = "Container5"
            Me.Controls.Add(div)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region
End Class
