' Adds the server-side handlers of a user control that edits press, mould and compound
' combinations. They change one parameter value, copy a combination, and save an alert level,
' which is an enable flag plus a count of consecutive negative outcomes. They also build popup
' windows for the alert level and for notes. The alert-level window has a confirm button that
' re-sends the request with the current checkbox and textbox values; ModificaLivelloSegnalazioni
' then saves them and sends the browser back to the order tab or to the combination list,
' depending on "provenienza". The notes window reads its combination once over a single ODBC
' connection, and its header and body builders share that connection. Every method catches its own
' exceptions and logs them with Utility.LogRecord, so a failure leaves partial markup instead of
' reaching the caller.
Imports OnBarcode.Barcode
Imports OnBarcode.Barcode.BarcodeScanner
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls.WebControl
Imports TelnoVan.TelnoVan
Imports OrdLavExterno
Partial Public Class AssegnaParametriMacchine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Modifica il valore di un parametro della combinazione
    ''' </summary>
    ''' <remarks>
    ''' Parametri passati in request:
    ''' Chiave --> chiave del record/parametro da modificare
    ''' Parametro --> parametro da modificare
    ''' </remarks>
    Private Sub ModificaParametroCombinazione()
        Try
            Dim Funzioni As New PWKernel.FunzioniOrdiniProduzione(Login)
            ' The comma is turned into a dot before parsing with FormatoDecimali, so a value typed
            ' as 12,5 reaches the parser as 12.5. A missing value becomes an empty string,
            ' Decimal.Parse throws, and the Catch logs it without saving, so both numeric values
            ' are required.
            Dim ValoreNumerico1 As Decimal = Decimal.Parse((Request("valorenumerico1") & "").Replace(",", "."), FormatoDecimali)
            Dim ValoreNumerico2 As Decimal = Decimal.Parse((Request("valorenumerico2") & "").Replace(",", "."), FormatoDecimali)
            Dim Tolleranza As Decimal = 0

            ' Tolerance is optional: a blank or whitespace-only value keeps the default 0.
            If (Request("tolleranza") & "").Trim <> "" Then Tolleranza = Decimal.Parse(((Request("tolleranza") & "").Replace(",", ".")), FormatoDecimali)
            Dim TipoTolleranza As PWKernel.FunzioniOrdiniProduzione.TipoTolleranza = PWKernel.FunzioniOrdiniProduzione.TipoTolleranza.Assoluta
            ' Type defaults to Assoluta; a non-blank value goes through CInt, and non-numeric text
            ' throws into the Catch before anything is saved.
            If (Request("tipotolleranza") & "").Trim <> "" Then TipoTolleranza = CInt((Request("tipotolleranza") & "").Trim)

            ' Only the text value is guarded with & "", so a missing valoretestuale is sent as an
            ' empty string, while chiave and parametro are passed as read from the request.
            Dim EsitoModifica As Boolean = Funzioni.ModificaCombinazionePresseStampiMescole_Parametri(Request("chiave"), Request("parametro"), Request("valoretestuale") & "", ValoreNumerico1, ValoreNumerico2, TipoTolleranza, Tolleranza)
            ' A False result is turned into an exception so that it is logged through the same
            ' Catch as a parse failure; the method renders nothing either way.
            If EsitoModifica = False Then Throw New Exception("er_ModificaCombinazionePresseStampiMescole_Parametri")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Copia una specifica combinazione
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CopiaCombinazionePresseStampiMescole()
        Try
            Dim Funzioni As New PWKernel.FunzioniOrdiniProduzione(Login)
            Dim NumeroEsitiNegativi As Integer = 0
            ' A blank count stays 0; non-numeric text makes Integer.Parse throw, and the copy is
            ' not attempted.
            If (Request("numeroesitinegativi") & "").Trim <> "" Then NumeroEsitiNegativi = Integer.Parse((Request("numeroesitinegativi") & "").Trim)
            ' The flag is mandatory here: an empty attivasegnalazione makes Boolean.Parse throw.
            ' Boolean.Parse accepts "true" or "false" in any letter case.
            Dim EsitoCopia As Boolean = Funzioni.CopiaCombinazionePresseStampiMescole(Request("chiavecombinazione"), Request("pressa"), Request("stampo"), Request("mescola"), Request("prodotto"), Request("fornitore"), Boolean.Parse((Request("attivasegnalazione") & "").Trim), NumeroEsitiNegativi)
            If EsitoCopia = False Then Throw New Exception("er_CopiaCombinazionePresseStampiMescole")

            ' The list is opened after success and again from the Catch, so the user returns to
            ' the combination list whatever the outcome.
            VaiElencoCombinazioni()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiElencoCombinazioni()
        End Try

    End Sub

    ''' <summary>
    ''' Genera la window con la gestione del livello segnalazione per lo stampo-mescola
    ''' </summary>
    ''' <remarks>
    ''' Parametri passati in request:
    ''' ChiaveCombinazione --> chiave dello stampo-mescola
    ''' Container2 --> container su cui caricare la pagina
    ''' </remarks>
    Private Sub GeneraWindowLivelloSegnalazioni()
        Try
            ' The id "windowlivellosegnalazioni" is also used by the keyboard manager and by the
            ' confirm button's AjaxExecute call, so all of them must use the same string. The
            ' window is loaded into the container named by container2.
            Dim WindowNote As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windowlivellosegnalazioni", True, Request("container2"))
            ' Labels are looked up in Language and fall back to the key itself when missing; every
            ' caption in this file follows the same pattern.
            If Language.ContainsKey("livellosegnalazioni") Then WindowNote.Title = Language("livellosegnalazioni") Else WindowNote.Title = "livellosegnalazioni"
            WindowNote.Width = 400
            WindowNote.Height = 200
            ' The header and table are built into the window before the close script is set and
            ' before the window is added to the control tree.
            GeneraWindowLivelloSegnalazioni_Tabella(WindowNote) 'tabella
            ' Closing the window deactivates both key lists that are registered below under these
            ' two names.
            WindowNote.OnCloseWindow = "DeActivateActionKeyList('windowlivellosegnalazioni');DeActivateFunctionKeyList('toolwindowlivellosegnalazioni');" 'disattivo action e function key:tastiere 
            Me.Controls.Add(WindowNote)

            ''''''''''''''''''''''''''''''''''''''''''''''''
            'Tastiera 
            ''''''''''''''''''''''''''''''''''''''''''''''''
            'attivo gestione tasto invio 
            Dim ButtonList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client id of the button whose ID is "ButtonConferma" in the
            ' table builder. This pairs up only if the child's client id is this control's
            ' ClientID plus an underscore.
            ButtonList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ActionKey As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, ButtonList, "windowlivellosegnalazioni")
            Me.Controls.Add(ActionKey)

            'inizializzo tastiera function key
            Dim FunctionKey As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowlivellosegnalazioni")
            Me.Controls.Add(FunctionKey)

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

    ''' <summary>
    ''' GESTIONE LIVELLO SEGNALAZIONI - Tabella window 
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks>
    ''' Parametri passati in request:
    ''' ChiaveCombinazione --> chiave dello stampo-mescola
    ''' Provenienza --> provenienza del dato (schedaordineproduzione o elencocombinazioni)
    '''         - ordineproduzione
    '''         - vuoto
    ''' </remarks>
    Private Sub GeneraWindowLivelloSegnalazioni_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            'intestazione
            GeneraWindowLivelloSegnalazioni_Tabella_Intestazione(Window)

            ' Only one of these two records is loaded, depending on provenienza; the other stays a
            ' fresh instance. That is why each later check pairs the record with its own
            ' provenienza test.
            Dim CombinazioneSuOrdine As New PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine
            Dim Combinazione As New PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole
            If (Request("provenienza") & "") = "ordineproduzione" Then
                'recupero Swtampo-Mescola in linea 
                'OrdProduzioneStruttura
                CombinazioneSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine(Request("chiavecombinazione"))
                ' A key of zero or less means the record was not found. The throw skips the data
                ' table, so the window shows only the header already added.
                If CombinazioneSuOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaCombinazionePresseStampiMescoleSuOrdine" & Request("chiavecombinazione"))
            Else
                'recupero dal record dei default
                'an_ordini_produzione_combinazioni_presse_stampi_mescole
                Combinazione = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole(Request("chiavecombinazione"))
                If Combinazione.Chiave <= 0 Then Throw New Exception("er_RecuperaCombinazionePresseStampiMescole_" & Request("chiavecombinazione"))
            End If

            'DATI 
            '--> campo attivo 
            '--> numero esiti negativi 
            Dim TableOuter As New System.Web.UI.WebControls.Table
            TableOuter.CssClass = "PadTable"
            TableOuter.Width = Unit.Percentage(100) 'occupa tutta la window
            Dim TableOuterRow As New System.Web.UI.WebControls.TableRow

            Dim TableOuterCell As New System.Web.UI.WebControls.TableCell
            TableOuterCell.CssClass = "PadCell"

            Dim Table0 As New System.Web.UI.WebControls.Table
            Table0.CssClass = "WhiteTable" 'occupa tutta la window
            Table0.Width = Unit.Percentage(100) 'occupa tutta la window
            Table0.CellPadding = 1
            Table0.CellSpacing = 0

            'ATTIVA SEGNALAZIONE ---------------------------------
            Dim Row01 As New System.Web.UI.WebControls.TableRow
            Dim Cell011 As New System.Web.UI.WebControls.TableCell
            ' Row01 and Cell011 are reassigned for every row and cell, so each Add call must come
            ' before the next New.
            Row01 = New System.Web.UI.WebControls.TableRow

            Cell011 = New System.Web.UI.WebControls.TableCell
            Cell011.Width = Unit.Percentage(50)
            If Language.ContainsKey("attivasegnalazione") Then Cell011.Text = Language("attivasegnalazione") Else Cell011.Text = "attivasegnalazione"
            Row01.Cells.Add(Cell011)

            Cell011 = New System.Web.UI.WebControls.TableCell
            Cell011.Width = Unit.Percentage(50)
            ' The checkbox's client id, ClientID plus "_CheckAttivaSegnalazione", is read in the
            ' browser by the confirm button's script.
            Dim CheckAttivaSegnalazione As New HtmlControls.HtmlInputCheckBox
            CheckAttivaSegnalazione.ID = "CheckAttivaSegnalazione"
            ' Values passed in the request take priority over the stored ones, so a reopened
            ' window keeps what the user typed. Any non-empty request value, true or false, is
            ' taken here. Text
            ' that Boolean.Parse cannot read throws, and the whole table is skipped.
            If (Request("attivasegnalazione") & "") <> "" Then
                'riaprowindow
                CheckAttivaSegnalazione.Checked = Boolean.Parse(Request("attivasegnalazione"))
            ElseIf ((Request("provenienza") & "").Trim = "ordineproduzione" AndAlso CombinazioneSuOrdine.AttivaSegnalazione = True) OrElse _
            ((Request("provenienza") & "").Trim = "" AndAlso Combinazione.AttivaSegnalazione = True) Then
                ' With no request value, the stored flag is used, but only when provenienza is
                ' exactly "ordineproduzione" or blank after trimming. Otherwise the box stays
                ' unchecked.
                CheckAttivaSegnalazione.Checked = True
            End If
            Cell011.Controls.Add(CheckAttivaSegnalazione)
            Row01.Cells.Add(Cell011)
            Table0.Rows.Add(Row01)

            'NUMERO ESITI NEGATIVI CONSECUTIVI
            Row01 = New System.Web.UI.WebControls.TableRow
            Cell011 = New System.Web.UI.WebControls.TableCell
            Cell011.Width = Unit.Percentage(50)
            If Language.ContainsKey("numeroesitinegativi") Then Cell011.Text = Language("numeroesitinegativi") Else Cell011.Text = "numeroesitinegativi"
            Row01.Cells.Add(Cell011)

            Cell011 = New System.Web.UI.WebControls.TableCell
            Cell011.Width = Unit.Percentage(50)
            Dim TextNumeroEsitiNegativi As New TextBox
            TextNumeroEsitiNegativi.ID = "TextNumeroEsitiNegativi"
            ' On each keyup the client function CheckTextBoxValue is called with the mode
            ' 'number'.
            TextNumeroEsitiNegativi.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            TextNumeroEsitiNegativi.CssClass = "InputWhiteRight"
            TextNumeroEsitiNegativi.Width = Unit.Pixel(80)
            ' A value from the request wins over the stored one. A stored count is shown only when
            ' it is zero or more; for example, a stored -1 leaves the box empty.
            If (Request("numeroesitinegativi") & "") <> "" Then
                'riaprowindow passandomi variabili
                TextNumeroEsitiNegativi.Text = Request("numeroesitinegativi")

            ElseIf (Request("provenienza") & "").Trim = "ordineproduzione" AndAlso CombinazioneSuOrdine.NumeroEsitiNegativi >= 0 Then
                'recupero dato
                TextNumeroEsitiNegativi.Text = CombinazioneSuOrdine.NumeroEsitiNegativi

            ElseIf (Request("provenienza") & "").Trim = "" AndAlso Combinazione.NumeroEsitiNegativi >= 0 Then
                'recupero dato
                TextNumeroEsitiNegativi.Text = Combinazione.NumeroEsitiNegativi

            End If
            Cell011.Controls.Add(TextNumeroEsitiNegativi)
            Row01.Cells.Add(Cell011)
            Table0.Rows.Add(Row01)

            'RIGA VUOTA ----------------------------------
            Row01 = New System.Web.UI.WebControls.TableRow
            Cell011 = New System.Web.UI.WebControls.TableCell
            Cell011.ColumnSpan = 2
            ' The non-breaking space keeps the spacer row from collapsing to zero height.
            Cell011.Text = "&nbsp;"
            Row01.Cells.Add(Cell011)
            Table0.Rows.Add(Row01)

            'PULSANTE -----------------------------------
            Row01 = New System.Web.UI.WebControls.TableRow
            Cell011 = New System.Web.UI.WebControls.TableCell
            Cell011.ColumnSpan = 2
            Cell011.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonModifica As New System.Web.UI.HtmlControls.HtmlInputButton
            ButtonModifica.ID = "ButtonConferma"
            ButtonModifica.Attributes.Add("class", "ButtonBlue")
            ' Url becomes the body of a single-quoted JavaScript string. The next two parts close
            ' that literal, append encodeURIComponent of the live checkbox and textbox values at
            ' click time, and reopen it. A ticked box therefore sends attivasegnalazione=true,
            ' which Boolean.Parse reads back on the server.
            Dim Url = "app=" & Uri.EscapeDataString(Request("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            Url &= "&attivasegnalazione='+ encodeURIComponent($('" & Me.ClientID & "_CheckAttivaSegnalazione').checked) +'"
            Url &= "&numeroesitinegativi='+ encodeURIComponent($('" & Me.ClientID & "_TextNumeroEsitiNegativi').value) +'"
            ' The remaining parameters are appended only after GeneraUrl has been applied to the
            ' base part.
            GeneraUrl(Url, True, True, True, True)
            ' The resubmitted request carries confermato=true and the same chiavecombinazione.
            ' ModificaLivelloSegnalazioni reads chiavecombinazione and provenienza, and
            ' VaiSchedaOrdineProduzione reads chiaveordine.
            Url &= "&confermato=true"
            Url &= "&chiavecombinazione=" & Uri.EscapeDataString(Request("chiavecombinazione") & "")
            ' For any other origin, provenienza is left out, so the save takes its default-record
            ' branch and then returns to the combination list.
            If (Request("provenienza") & "").Trim = "ordineproduzione" Then
                Url &= "&provenienza=" & Uri.EscapeDataString(Request("provenienza") & "")
                Url &= "&chiaveordine=" & Uri.EscapeDataString(Request("chiaveordine") & "")
            End If
            'disattivo action e function key per pulizia finestra sottostante 
            ButtonModifica.Attributes.Add("onclick", "DeActivateActionKeyList('windowlivellosegnalazioni');DeActivateFunctionKeyList('toolwindowlivellosegnalazioni');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlivellosegnalazioni');")
            If Language.ContainsKey("conferma") Then ButtonModifica.Value = Language("conferma") Else ButtonModifica.Value = "conferma"
            Cell011.Controls.Add(ButtonModifica)
            Row01.Cells.Add(Cell011)
            Table0.Rows.Add(Row01)
            TableOuterCell.Controls.Add(Table0)
            TableOuterRow.Cells.Add(TableOuterCell)
            TableOuter.Rows.Add(TableOuterRow)
            ' The finished table is attached only at the end, so an exception anywhere above
            ' leaves the window with just its header.
            Window.Controls.Add(TableOuter)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' GESTIONE LIVELLO SEGNALAZIONI - Tabella window - Intestazione 
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowLivelloSegnalazioni_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try

            '''''''''''''''''''''''''''''''''''''''''''''''''''
            'intestazione 
            '''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim TableIntestazione As New System.Web.UI.WebControls.Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 3
            Dim RowIntestazione As New System.Web.UI.WebControls.TableRow
            Dim CellIntestazione As New System.Web.UI.WebControls.TableCell

            'icona
            CellIntestazione.Width = Unit.Pixel(60)
            'icona
            Dim Icona As New HtmlGenericControl("DIV")
            ' The icon's style is the fixed "IconDiv" class plus the class name taken from
            ' Login.Icona.
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            CellIntestazione.Controls.Add(Icona)
            RowIntestazione.Cells.Add(CellIntestazione)

            'titolo
            CellIntestazione = New System.Web.UI.WebControls.TableCell
            ' The explanation cell has no width, so it takes whatever remains after the 60-pixel
            ' icon cell.
            If Language.ContainsKey("spiegazionelivellosegnalazioni") Then CellIntestazione.Text = Language("spiegazionelivellosegnalazioni") Else CellIntestazione.Text = "spiegazionelivellosegnalazioni"
            RowIntestazione.Cells.Add(CellIntestazione)

            TableIntestazione.Rows.Add(RowIntestazione)
            Window.Controls.Add(TableIntestazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' VaiSchedaOrdineProduzione
    ''' </summary>
    ''' <remarks>
    ''' Parametri passati in request:
    ''' </remarks>
    Private Sub VaiSchedaOrdineProduzione()

        Try
            ' Navigation happens in the browser through this emitted script, which calls
            ' AjaxExecute on container1; there is no server redirect.
            Dim HTMLScript As New HtmlGenericControl("SCRIPT")
            Dim Url = "app=" & Uri.EscapeDataString(Request("app") & "")
            ' The page value is fixed here, unlike the other URLs in this file, which copy page
            ' from the request; the tab parameter selects stampipressemescole.
            Url &= "&page=6"
            Url &= "&azione=caricatabella"
            Url &= "&tab=stampipressemescole"
            Url &= "&chiaveordine=" & Uri.EscapeDataString(Request("chiaveordine") & "")
            GeneraUrl(Url, True, True, True, True)
            HTMLScript.InnerHtml = "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"
            Me.Controls.Add(HTMLScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Salva livello segnalazioni
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModificaLivelloSegnalazioni()

        Try
            Dim NumeroEsitiNegativi As Integer = 0
            ' A blank count is saved as 0; non-numeric text throws, and nothing is saved.
            If (Request("numeroesitinegativi") & "").Trim <> "" Then NumeroEsitiNegativi = Integer.Parse((Request("numeroesitinegativi") & "").Trim)

            If (Request("provenienza") & "").Trim = "ordineproduzione" Then

                ' Here attivasegnalazione is not guarded with & "", so a missing parameter passes
                ' Nothing to Boolean.Parse, which throws. The confirm button always sends "true"
                ' or "false".
                Dim EsitoUpdate As Boolean = FunzioniOrdiniProduzione.ModificaLivelloSegnalazioniCombinazionePresseStampiMescoleSuOrdine(Request("chiavecombinazione"), Boolean.Parse(Request("attivasegnalazione")), NumeroEsitiNegativi)
                ' A failed update is raised so that the Catch logs it; the Catch then navigates to
                ' the same destination as success would.
                If EsitoUpdate = False Then Throw New Exception("er_ModificaLivelloSegnalazioniCombinazionePresseStampiMescoleSuOrdine_" & Request("chiavecombinazione"))

                'apro elenco combinazioni
                VaiSchedaOrdineProduzione()
            Else
                Dim EsitoUpdate As Boolean = FunzioniOrdiniProduzione.ModificaLivelloSegnalazioniCombinazionePresseStampiMescole(Request("chiavecombinazione"), Boolean.Parse(Request("attivasegnalazione")), NumeroEsitiNegativi)
                If EsitoUpdate = False Then Throw New Exception("er_ModificaLivelloSegnalazioniCombinazionePresseStampiMescole_" & Request("chiavecombinazione"))

                'apro elenco combinazioni
                VaiElencoCombinazioni()
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The destination is chosen with the same trimmed provenienza test as above, so the
            ' user lands on the same view whether or not the save succeeded.
            If (Request("provenienza") & "").Trim = "ordineproduzione" Then
                'apro elenco combinazioni
                VaiSchedaOrdineProduzione()
            Else
                'apro elenco combinazioni
                VaiElencoCombinazioni()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Gestione note--> genera window di gestione delle note legate ad un guscio/targa/mescola
    ''' </summary>
    ''' <remarks>
    ''' ChiaveImpianto
    ''' ChiaveCombinazione 
    ''' Provenienza --> da dove viene richiamata la finestra
    ''' - elencoimpianti
    ''' - elencocombinazioni 
    ''' </remarks>
    Private Sub GeneraWindowNote()
        Try
            ' The notes window uses its own id "windownote", which is shared by its close script
            ' and both keyboard managers.
            Dim WindowNote As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windownote", True, Request("container2"))
            If Language.ContainsKey("gestionenote") Then WindowNote.Title = Language("gestionenote") Else WindowNote.Title = "gestionenote"
            WindowNote.Height = 400
            WindowNote.Width = 800
            GeneraWindowNote_Tabella(WindowNote) 'tabella

            WindowNote.OnCloseWindow = "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');" 'disattivo action e function key:tastiere  


            Dim Url As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url &= "&azione=caricatabella"
            GeneraUrl(Url, True, True, True, True)
            ' On close, after the keys are deactivated, the list in container1 is reloaded with
            ' azione=caricatabella, so notes changes show up once the window is gone.
            WindowNote.OnCloseWindow &= "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"
            Me.Controls.Add(WindowNote)

            'Tastiera - attivo gestione tasto invio solo per le note
            Dim ButtonList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound only outside the read-only visualizzanote mode, the same condition
            ' under which the insert footer is built.
            If (Request("azione") & "") <> "visualizzanote" Then ButtonList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ActionKey As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, ButtonList, "windownote")
            Me.Controls.Add(ActionKey)

            'inizializzo tastiera function key
            Dim FunctionKey As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindownote")
            Me.Controls.Add(FunctionKey)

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

    ''' <summary>
    ''' GESTIONE NOTE - Tabella window 
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowNote_Tabella(ByRef Window As WebWindow.WebWindow)
        ' One connection is opened here and passed to the header and body builders, so all lookups
        ' share it. Finally closes it on every exit path where it is still open.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Combinazione As New PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole
            ' This overload reads through the open DBData connection, unlike the overload used for
            ' the alert-level window.
            Combinazione = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole(DBData, Request("chiavecombinazione"))
            ' When the record is missing, the exception comes before the header and scroll table
            ' are added, so the window keeps only its title.
            If Combinazione.Chiave <= 0 Then Throw New Exception("er_ RecuperaCombinazionePresseStampiMescole")

            'intestazione
            GeneraWindowNote_Tabella_Intestazione(DBData, Window, Combinazione)

            Dim Tabella As ControlliGrafici.ScrollTable
            ' Read-only mode passes 297 instead of 200 as the fourth argument; it is also the mode
            ' that gets no insert footer.
            If (Request("azione") & "") = "visualizzanote" Then
                Tabella = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollnote", 297, True, 700, True, True)
            Else
                Tabella = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollnote", 200, True, 700, True, True)
            End If
            ' The scroll table is added to the window first and its Header, Body and Footer are
            ' filled afterwards.
            Window.Controls.Add(Tabella)

            'header della tabella
            Tabella.Header = GeneraWindowNote_Tabella_Header()

            'Body della tabella
            Tabella.Body = GeneraWindowNote_Tabella_Dati(DBData, Combinazione)

            'note inserimento
            If (Request("azione") & "") <> "visualizzanote" Then
                'footer
                Tabella.Footer = GeneraWindowNote_Tabella_Inserisci()
            End If

            ' The explicit close on success means the check in Finally closes the connection only
            ' when an exception came first.
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub


    Private Sub GeneraWindowNote_Tabella_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef Window As WebWindow.WebWindow, ByVal Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole)
        Try
            'intestazione 
            Dim TableIntestazione As New System.Web.UI.WebControls.Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 0
            Dim RowIntestazione As New System.Web.UI.WebControls.TableRow
            Dim CellIntestazione As New System.Web.UI.WebControls.TableCell

            'icona
            CellIntestazione.Width = Unit.Pixel(60)
            CellIntestazione.RowSpan = 5
            'icona
            Dim Icona As New HtmlGenericControl("DIV")
            ' This window uses the fixed icon class "IconDiv OrdiniVendita" instead of the login
            ' icon used by the alert-level header.
            Icona.Attributes.Add("Class", "IconDiv OrdiniVendita")
            CellIntestazione.Controls.Add(Icona)
            RowIntestazione.Cells.Add(CellIntestazione)

            'titolo colonna
            CellIntestazione = New System.Web.UI.WebControls.TableCell
            CellIntestazione.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegestionenote") Then CellIntestazione.Text = Language("spiegazionegestionenote") Else CellIntestazione.Text = "spiegazionegestionenote"
            RowIntestazione.Cells.Add(CellIntestazione)
            TableIntestazione.Rows.Add(RowIntestazione)

            RowIntestazione = New System.Web.UI.WebControls.TableRow
            CellIntestazione = New System.Web.UI.WebControls.TableCell

            'dati intestazione -->stampo-mescola
            GeneraWindowNote_Tabella_Intestazione_DatiRiga(DBData, CellIntestazione, Combinazione)

            RowIntestazione.Cells.Add(CellIntestazione)
            TableIntestazione.Rows.Add(RowIntestazione)


            Window.Controls.Add(TableIntestazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ''' <summary>
    ''' The nested grid has two rows of label and value pairs: product and mould in the first row,
    ''' press and compound in the second. Each value is shown as code, dash, description.
    ''' </summary>
    Private Sub GeneraWindowNote_Tabella_Intestazione_DatiRiga(ByRef DBData As Odbc.OdbcConnection, ByRef CellPrincipale As System.Web.UI.WebControls.TableCell, ByVal Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole)
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As New System.Web.UI.WebControls.TableRow
            Dim Cella As New System.Web.UI.WebControls.TableCell

            'prodotto
            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            ' The 15% and 35% widths set in the first row also give the column widths to the
            ' second row, whose cells have no width.
            Cella.Width = Unit.Percentage(15)
            If Language.ContainsKey("prodotto") Then Cella.Text = Language("prodotto") Else Cella.Text = "prodotto"
            Riga.Cells.Add(Cella)
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Unit.Percentage(35)
            Dim DesProdotto As String = ""
            ' Descriptions come from Utility.GetCodeValue on table an_prod for product, mould and
            ' compound, and on an_prz_impianti for the press. The & "" turns a Nothing result into
            ' an empty string before Length is read.
            DesProdotto = Utility.GetCodeValue(DBData, "an_prod", Combinazione.Prodotto) & ""
            ' A 25-character description keeps its first 20 characters plus "...", 23 in all; one
            ' of exactly 20 stays as it is.
            If DesProdotto.Length > 20 Then
                DesProdotto = DesProdotto.Substring(0, 20)
                DesProdotto &= "..."
            End If
            Cella.Text = Combinazione.Prodotto & " - " & DesProdotto
            Riga.Cells.Add(Cella)

            'stampo
            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(15)
            If Language.ContainsKey("stampo") Then Cella.Text = Language("stampo") Else Cella.Text = "stampo"
            Riga.Cells.Add(Cella)
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Unit.Percentage(35)
            ' DesProdotto is reused for every lookup, so each block must assign it before the
            ' truncation check.
            DesProdotto = Utility.GetCodeValue(DBData, "an_prod", Combinazione.Stampo) & ""
            If DesProdotto.Length > 20 Then
                DesProdotto = DesProdotto.Substring(0, 20)
                DesProdotto &= "..."
            End If
            Cella.Text = Combinazione.Stampo & " - " & DesProdotto
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)


            Riga = New Web.UI.WebControls.TableRow
            'pressa
            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("pressa") Then Cella.Text = Language("pressa") Else Cella.Text = "pressa"
            Riga.Cells.Add(Cella)
            Cella = New Web.UI.WebControls.TableCell
            DesProdotto = Utility.GetCodeValue(DBData, "an_prz_impianti", Combinazione.Pressa) & ""
            If DesProdotto.Length > 20 Then
                DesProdotto = DesProdotto.Substring(0, 20)
                DesProdotto &= "..."
            End If
            Cella.Text = Combinazione.Pressa & " - " & DesProdotto
            Riga.Cells.Add(Cella)

            'mescola
            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("mescola") Then Cella.Text = Language("mescola") Else Cella.Text = "mescola"
            Riga.Cells.Add(Cella)
            Cella = New Web.UI.WebControls.TableCell
            DesProdotto = Utility.GetCodeValue(DBData, "an_prod", Combinazione.Mescola) & ""
            If DesProdotto.Length > 20 Then
                DesProdotto = DesProdotto.Substring(0, 20)
                DesProdotto &= "..."
            End If
            Cella.Text = Combinazione.Mescola & " - " & DesProdotto
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            CellPrincipale.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' GESTIONE NOTE - Tabella window - Header
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GeneraWindowNote_Tabella_Header() As Table
        ' The table is declared outside Try so that it can still be returned. On failure it is set
        ' to Nothing, and the caller receives no header.
        Dim TableHeader As New System.Web.UI.WebControls.Table
        Try
            'creo la tabella header
            TableHeader.CssClass = "HeaderTable"
            TableHeader.Width = Unit.Percentage(100)
            TableHeader.CellSpacing = 0
            TableHeader.CellSpacing = 0
            Dim RowHeader As New System.Web.UI.WebControls.TableRow
            RowHeader.CssClass = "HeaderRow"
            Dim CellHeader As New System.Web.UI.WebControls.TableCell

            'descrizione breve
            CellHeader.Width = Unit.Percentage(84)
            CellHeader.ColumnSpan = 5
            If Language.ContainsKey("note") Then CellHeader.Text = Language("note") Else CellHeader.Text = "note"
            RowHeader.Cells.Add(CellHeader)

            CellHeader = New System.Web.UI.WebControls.TableCell
            CellHeader.Width = Unit.Percentage(6)
            CellHeader.Text = ""
            RowHeader.Cells.Add(CellHeader)

            TableHeader.Rows.Add(RowHeader)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Setting Nothing here means a partly built header is never handed to the scroll
            ' table.
            TableHeader = Nothing
        End Try

        Return TableHeader
    End Function

End Class
