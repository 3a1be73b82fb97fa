' Builds two windows on this production-order control: a yes/no question for reopening an order,
' and an editor for an hours record together with its pauses and defects. RiapriOrdineProduzione
' does the reopening and then returns to the order sheet with an ok or error message key. In the
' editor, GeneraWindowModificaRilevazione creates the window and its keyboard lists and then calls
' _Tabella. _Tabella opens a single ODBC connection and adds the header through _Intestazione. It
' then loads the record, its work centre, its phase and its specifications. After that it builds
' one query string, which is passed to the data, pause and defect builders and to the confirm
' button. The counts of new pauses and new defects travel in that query string, and the confermato
' value adjusts them on each postback.
#Region " Imports "
Imports ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
Imports ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

#End Region

Partial Public Class OperazioniOrdine
    Inherits UserControl

#Region " Const: 1 - 999 "

#End Region

#Region " Const: 1001 - 1999 "

#End Region

#Region " Const: 2001 - 2999 "

#End Region

#Region " Const: 3001 - 3999 "

#End Region

#Region " Const: 4001 - 4999 "

#End Region

#Region " Const: 5001 - .... "

#End Region

#Region " Classi Riempimento "


#End Region

#Region " Proprieta' Pagina "
#End Region


    ''' <summary>
    ''' The Yes action sends back app, page, azione and chiaveordine with confermato=true added, so
    ''' the next request can be told apart from the first display of the question.
    ''' </summary>
    Private Sub GeneraWindowRiapriOrdineProduzione()
        Dim NewWindow As WebWindow.QuestionWindow
        Dim Url As String
        Try
            'CREO L'OGGETTO WEBWINDOW
            NewWindow = New WebWindow.QuestionWindow(Login, "windowriapriordineproduzione")
            NewWindow.Width = 300
            NewWindow.Height = 100
            ' When the language dictionary lacks a key, the raw key is shown as the text instead
            ' of raising an error; every label in this file uses the same fallback.
            If Language.ContainsKey("riapriordineproduzione") Then NewWindow.Title = Language.Item("riapriordineproduzione") Else NewWindow.Title = "riapriordineproduzione"
            ' Uses += so any text already in Message is kept and the question is appended to it.
            If Language.ContainsKey("domandariapriordineproduzione") Then NewWindow.Message += Language.Item("domandariapriordineproduzione") Else NewWindow.Message += "domandariapriordineproduzione"

            Url = "app=" & Request.Item("app")
            Url &= "&page=" & Request.Item("page")
            Url &= "&azione=" & Request.Item("azione")

            '16/02/2021 - bad request
            Url &= "&chiaveordine=" & Request.Item("chiaveordine")

            '#3384 - se si arriva da ricerca avanzata riporto i parametri nell'URL
            ' The URL goes as it is into the Yes action's quoted literal, where its fragments run.
            Me.GeneraUrl(Url, True, True, False)

            '#4504 - passo come container quello che arriva dalla window
            Dim container As String
            ' Encoded as a JavaScript string because it is placed between single quotes in the
            ' AjaxExecute call; the response goes to this container.
            container = HttpUtility.JavaScriptStringEncode(Request.Item("container2"))
            NewWindow.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & container & "','POST');"

            Me.Controls.Add(NewWindow)
        Catch ex As Exception
            ' On any exception the error is only logged, and since the window has not been added
            ' yet, the page renders without it.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string on every path except an exception, so no check here ever fails; a
    ''' non-empty result is an error key.
    ''' </summary>
    Private Function ControllaDatiRiapriOrdineProduzione() As String
        Try
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiConfermaFineProduzione"
        End Try
    End Function

    Private Sub RiapriOrdineProduzione()
        Dim esito As Boolean
        Try
            ' The order key comes straight from the request, and the Boolean result is the only
            ' success signal.
            esito = FunzioniOrdiniProduzione.RiapriOrdineProduzione(Request.Item("chiaveordine"))
            ' Turns a false result into an exception, so both kinds of failure reach the same
            ' catch and the same error navigation.
            If Not esito Then Throw New Exception("er_RiapriOrdineProduzione")

            'CHIUDE LA WINDOW E SEGNALA SUCCESSO
            VaiSchedaOrdine("ok_riapriordineproduzione")
        Catch ex As Exception
            ' The error is logged first, and then the window is closed with the error key in place
            ' of the success key.
            Utility.LogRecord(ex, Login.Utente)

            'CHIUDE LA WINDOW E SEGNALA CHE CI SONO STATI ERRORI
            VaiSchedaOrdine("er_riapriordineproduzione")
        End Try
    End Sub

    ''' <summary>
    ''' The window is built first and filled by _Tabella; the keyboard managers and extra containers
    ''' are added after the window.
    ''' </summary>
    Private Sub GeneraWindowModificaRilevazione()
        Dim NewWindow As WebWindow.WebWindow
        Try
            'CREO L'OGGETTO WEBWINDOW
            NewWindow = New WebWindow.WebWindow(Login, "windowmodificarilevazione", True, Request.Item("container2"))
            If Language.ContainsKey("modificarilevazione") Then NewWindow.Title = Language.Item("modificarilevazione") Else NewWindow.Title = "modificarilevazione"
            NewWindow.Width = 1165
            NewWindow.Height = 500

            'GENERO LA TABELLA
            GeneraWindowModificaRilevazione_Tabella(NewWindow)

            'ALLA CHIUSURA DELLA WINDOW DISATTIVO LE LISTE DEI TASTI
            NewWindow.OnCloseWindow &= "DeActivateActionKeyList('windowmodificarilevazione');DeActivateFunctionKeyList('toolwindowmodificarilevazione');"

            'SE NECESSARIO INTERCETTO IL TASTO ESC E CHIUDO LA WINDOW CHE STA SOTTO PER NON EFFETTUARE IL RELOAD DELLA PAGINA
            If (Request.Item("azioneorigine") & "") = "inseriscirilevazione" Then
                ' Only when the editor was opened from the insert flow does closing it also post
                ' chiusurainseriscirilevazione, carrying the order and record keys.
                Dim UrlChiudi As String
                UrlChiudi = "app=" & Request.Item("app")
                UrlChiudi &= "&page=" & Request.Item("page")
                UrlChiudi &= "&azione=chiusurainseriscirilevazione"
                UrlChiudi &= "&chiaveordine=" & Request.Item("chiaveordine")
                UrlChiudi &= "&chiaverilevazione=" & Request.Item("chiaverilevazione")

                Me.GeneraUrl(UrlChiudi, True, True, False)

                ' Appended after the DeActivate calls already in OnCloseWindow, so the key lists
                ' are switched off before this post runs.
                NewWindow.OnCloseWindow &= "AjaxExecute('" & UrlChiudi & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"
            End If
            Me.Controls.Add(NewWindow)

            'GESTIONE KEYBOARD MANAGER ESC E chiudi
            Dim keyboard As ControlliGrafici.KeyboardManager
            ' The list IDs windowmodificarilevazione and toolwindowmodificarilevazione must match
            ' the IDs used by the DeActivate calls in OnCloseWindow and in the confirm button.
            keyboard = New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowmodificarilevazione")
            Me.Controls.Add(keyboard)
            Dim keyboard2 As ControlliGrafici.KeyboardManager
            keyboard2 = New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowmodificarilevazione")
            Me.Controls.Add(keyboard2)

            Dim newdiv As HtmlGenericControl
            ' Two empty DIVs with the fixed IDs Container4 and Container5 are rendered after the
            ' window and the keyboard managers.
            newdiv = New HtmlGenericControl("DIV")
            newdiv.ID = "Container4"
            Me.Controls.Add(newdiv)

            newdiv = New HtmlGenericControl("DIV")
            newdiv.ID = "Container5"
            Me.Controls.Add(newdiv)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' One connection is opened here and shared by every loader and every section builder. It is
    ''' closed at the end, and closed again in Finally if it is still open, so it is released even
    ''' when an exception cuts the method short.
    ''' </summary>
    Private Sub GeneraWindowModificaRilevazione_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Conn As New OdbcConnection
        Try
            'CONNESSIONE
            Conn.ConnectionString = Login.DBAziendaString
            ' The header is added before any record is loaded, so if a later step throws, the
            ' window keeps the header but gets no form.
            Conn.Open()

            'CREO LA TABELLA INTESTAZIONE
            GeneraWindowModificaRilevazione_Tabella_Intestazione(Window)

            Dim objRilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre
            objRilevazione = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Conn, Request.Item("chiaverilevazione"))
            ' A key of zero or less means the record was not found; the exception skips the whole
            ' form.
            If objRilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")

            Dim objCentroDiLavoro As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
            objCentroDiLavoro = FunzioniAnagrafiche.RecuperaImpiantoProduzione(Conn, objRilevazione.CentroDiLavoro)
            ' The work centre counts as found only when its code is not blank after trimming.
            If (objCentroDiLavoro.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCentroDiLavoro")

            Dim objFase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            objFase = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Conn, objRilevazione.ChiaveFase)
            ' The phase key is added to the message so the log shows which phase could not be
            ' loaded.
            If objFase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione " & objRilevazione.ChiaveFase)

            Dim objSpecUMFase As PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione = Nothing
            Dim objSpecCoeffUMFase As PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione = Nothing
            ' Specifications are looked up only when both parameters are non-empty; otherwise both
            ' objects stay Nothing.
            If ListaParametri.GetString("SPECIFICAUMRILEVAZIONE").IsNotEmpty AndAlso ListaParametri.GetString("SPECIFICACOEFFUMRILEVAZIONE").IsNotEmpty Then
                Dim lSpecifiche As List(Of PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione)
                lSpecifiche = FunzioniOrdiniProduzione.RecuperaSpecificheProduzioneFase(Conn, objFase.Chiave)
                If lSpecifiche Is Nothing Then Throw New Exception("er_RecuperaSpecificheProduzione_" & objFase.Chiave)
                ' FirstOrDefault gives Nothing when no specification in the phase has the
                ' configured code.
                objSpecUMFase = lSpecifiche.FirstOrDefault(Function(x) x.CodiceSpecifica = ListaParametri.GetString("SPECIFICAUMRILEVAZIONE"))
                objSpecCoeffUMFase = lSpecifiche.FirstOrDefault(Function(x) x.CodiceSpecifica = ListaParametri.GetString("SPECIFICACOEFFUMRILEVAZIONE"))
            End If

            'GESTIONE numerostampata 26/06/2020
            Dim bNumerostampata As Boolean = False
            ' Boolean.Parse accepts only true or false, in any letter case; any other value throws
            ' and ends in the catch.
            If ListaParametri.ContainsKey("UTILIZZANUMEROSTAMPATEHTP") AndAlso Boolean.Parse(ListaParametri.Item("UTILIZZANUMEROSTAMPATEHTP")) Then

                Dim objFasePresso As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
                objFasePresso = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(Conn, objFase.CodiceFase)
                If (objFasePresso.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & objFase.CodiceFase)

                Dim objCombinazioneOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(Conn, objRilevazione.ChiaveOrdine)
                ' Press-count mode needs both a press/mould/compound combination on the order (key
                ' above zero) and a phase registered as moulding; in every other case the form
                ' uses quantity.
                If objCombinazioneOrdine.Chiave > 0 AndAlso objFasePresso.isStampaggio Then
                    bNumerostampata = True
                End If
            End If
            '#####

            'CREO IL FORM CON TUTTI I DATI
            Dim url As String = "app=" & Request.Item("app")
            ' The url is later placed inside a single-quoted JavaScript literal. Each fragment
            ' such as "' + expr +'" closes that literal, appends an expression that the browser
            ' evaluates at click time, and reopens it. For example, &orarilevazioneini= is
            ' followed by the current value of the hour textbox.
            url &= "&page=" & Request.Item("page")
            url &= "&azione=" & Request.Item("azione")
            url &= "&chiaveordine=" & Request.Item("chiaveordine")
            url &= "&chiaverilevazione=" & Request.Item("chiaverilevazione")
            '21/12/2022 #8321
            url &= "&azioneorigine=" & Request.Item("azioneorigine")

            ' The query goes as it is into the quoted literal, where its GeneraUrl fragments run.
            Me.GeneraUrl(url, True, True, False)

            'AGGIUNGO TUTTI I DATI DELLA PAGINA
            url &= "&datarilevazioneini=' + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneIni_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneIni_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneIni_Giorno').value, 2) +'"
            ' Every control ID is Me.ClientID plus a suffix, so these suffixes must match the IDs
            ' that the section builders give their controls, or the lookup finds no element.
            url &= "&orarilevazioneini='+ encodeURIComponent($('" & Me.ClientID & "_TextOraRilevazioneIni').value)+'"
            url &= "&minutirilevazioneini='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiRilevazioniIni').value)+'"

            url &= "&datarilevazionefine=' + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneFine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneFine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataRilevazioneFine_Giorno').value, 2) +'"
            url &= "&orarilevazionefine='+ encodeURIComponent($('" & Me.ClientID & "_TextOraRilevazioneFine').value)+'"
            url &= "&minutirilevazionefine='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiRilevazioneFine').value)+'"

            url &= "&numerodipendenti='+ encodeURIComponent($('" & Me.ClientID & "_TextNumDipendenti').value)+'"
            ' Employees are read from the hidden field of the search control, not from a visible
            ' textbox.
            url &= "&dipendenti='+ encodeURIComponent($('" & Me.ClientID & "_RicercaDipendenti_Hidden').value)+'"
            url &= "&numeromacchine='+ encodeURIComponent($('" & Me.ClientID & "_TextNumMacchine').value)+'"
            url &= "&peso='+ encodeURIComponent($('" & Me.ClientID & "_TextPeso').value)+'"

            'GESTIONE numerostampata 26/06/2020
            If bNumerostampata Then
                ' Only one of numerostampata and quantita is sent, chosen by the same flag that
                ' _Dati receives, so the field it draws matches the field read here.
                url &= "&numerostampata='+ encodeURIComponent($('" & Me.ClientID & "_TextNumeroStampata').value)+'"
            Else
                url &= "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita').value)+'"

                ' quantitaspecifica is sent only when both the unit-of-measure specification value
                ' and the coefficient specification value are non-empty.
                If objSpecUMFase.Valore.IsNotEmpty AndAlso objSpecCoeffUMFase.Valore.IsNotEmpty Then
                    url &= "&quantitaspecifica='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaSpecifica').value)+'"
                End If
            End If
            '#####

            If objCentroDiLavoro.Controllo Then url &= "&quantitacontrollata='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaControllata').value)+'"

            'GESTIONE PAUSE
            Dim Pause As ArrayList = FunzioniOrdiniProduzione.RecuperaPauseRilevazioniDaChiaveRilevazione(Conn, objRilevazione.Chiave)
            ' Each existing pause adds seven parameters named with its key; a pause with key 12
            ' gives datapausaini12 through motivazpausa12.
            For Each objPausa As PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre In Pause
                url &= "&datapausaini" & objPausa.Chiave & "=' + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIni" & objPausa.Chiave & "_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIni" & objPausa.Chiave & "_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIni" & objPausa.Chiave & "_Giorno').value, 2) +'"
                url &= "&orapausaini" & objPausa.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOraPausaIni" & objPausa.Chiave & "').value)+'"
                url &= "&minutipausaini" & objPausa.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiPausaIni" & objPausa.Chiave & "').value)+'"
                url &= "&datapausafine" & objPausa.Chiave & "=' + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFine" & objPausa.Chiave & "_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFine" & objPausa.Chiave & "_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFine" & objPausa.Chiave & "_Giorno').value, 2) +'"
                url &= "&orapausafine" & objPausa.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextOraPausaFine" & objPausa.Chiave & "').value)+'"
                url &= "&minutipausafine" & objPausa.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiPausaFine" & objPausa.Chiave & "').value)+'"
                url &= "&motivazpausa" & objPausa.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMotivazPausa" & objPausa.Chiave & "_Hidden').value)+'"
            Next

            'AGGIUNGO ULTERIORI PAUSE
            Dim NumNuovePause As Integer = 0

            'AGGIORNO CONTATORE DELLE PAUSE
            If (Request.Item("numeronuovepause") & "").Trim <> "" Then NumNuovePause = Integer.Parse(Request.Item("numeronuovepause") & "")
            ' The count from the request is adjusted by the button pressed: numeronuovepause=2
            ' with confermato=aggiungipausa gives 3, and the loop below then emits fields for new
            ' pauses 1 to 3. A non-numeric count makes Integer.Parse throw, which ends the form.
            If (Request.Item("confermato") & "").Trim = "aggiungipausa" Then NumNuovePause += 1
            ' A count of zero or less makes the loop below run no times, and that value is still
            ' written into the url.
            If (Request.Item("confermato") & "").Trim = "eliminapausanuo" Then NumNuovePause -= 1

            ' Carrying the adjusted count in the url makes the next add, remove or confirm start
            ' from it.
            url &= "&numeronuovepause=" & NumNuovePause
            'CREO LE NUOVE PAUSE
            For i As Integer = 1 To NumNuovePause
                ' New pauses are numbered from 1 with the Nuo suffix, so their names do not
                ' overlap the key-based names of saved pauses.
                url &= "&datapausaininuo" & i & _
                                "=' + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIniNuo" & i & "_Anno').value, 4) + " & _
                                "PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIniNuo" & i & "_Mese').value, 2) + " & _
                                "PadLeftNumber($('" & Me.ClientID & "_SelDataPausaIniNuo" & i & "_Giorno').value, 2) +'"

                url &= "&orapausaininuo" & i & _
                                "='+ encodeURIComponent($('" & Me.ClientID & "_TextOraPausaIniNuo" & i & "').value)+'"
                url &= "&minutipausaininuo" & i & _
                                "='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiPausaIniNuo" & i & "').value)+'"

                url &= "&datapausafinenuo" & i & _
                                "=' + PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFineNuo" & i & "_Anno').value, 4) + " & _
                                "PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFineNuo" & i & "_Mese').value, 2) + " & _
                                "PadLeftNumber($('" & Me.ClientID & "_SelDataPausaFineNuo" & i & "_Giorno').value, 2) +'"

                url &= "&orapausafinenuo" & i & _
                                "='+ encodeURIComponent($('" & Me.ClientID & "_TextOraPausaFineNuo" & i & "').value)+'"
                url &= "&minutipausafinenuo" & i & _
                                "='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiPausaFineNuo" & i & "').value)+'"

                url &= "&motivazpausanuo" & i & _
                                "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMotivazPausaNuo" & i & "_Hidden').value)+'"
            Next

            'GESTIONE DIFETTOSITA
            Dim Difettosita As ArrayList = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(Conn, objRilevazione.Chiave)
            ' Each saved defect sends only its count, under a name that carries its key.
            For Each objDifettosita As PWKernel.FunzioniOrdiniProduzione.Difettosita In Difettosita
                url &= "&numdif" & objDifettosita.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextNumDif" & objDifettosita.Chiave & "').value)+'"
            Next

            Dim NumNuoveDifettosita As Integer = 0

            'AGGIORNO CONTATORE DELLE DIFETTOSITA
            If (Request.Item("numeronuovedif") & "").Trim <> "" Then NumNuoveDifettosita = Integer.Parse(Request.Item("numeronuovedif") & "")
            ' Uses the same counter scheme as pauses: aggiungidifettosita adds one row and
            ' eliminadifettositanuo removes one.
            If (Request.Item("confermato") & "").Trim = "aggiungidifettosita" Then NumNuoveDifettosita += 1
            If (Request.Item("confermato") & "").Trim = "eliminadifettositanuo" Then NumNuoveDifettosita -= 1

            url &= "&numeronuovedif=" & NumNuoveDifettosita
            'CREO LE NUOVE DIFETTOSITA
            For i As Integer = 1 To NumNuoveDifettosita
                ' Each new defect sends the chosen type from the hidden search field and its
                ' count.
                url &= "&difettositanuo" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_RicercaDifettositaNuo" & i & "_Hidden').value)+'"
                url &= "&numdifnuo" & i & "='+ encodeURIComponent($('" & Me.ClientID & "_TextNumDifNuo" & i & "').value)+'"
            Next

            'TABELLA PRINCIPALE
            Dim tbl As Table
            Dim riga As TableRow
            Dim colonna As TableCell
            ' The layout has three rows: a data row spanning two columns, a row with pauses at 60%
            ' and defects at 40%, and a button row.
            tbl = New Table
            tbl.CssClass = "PadTable"
            'RIGA 1 - DATI PRINCIPALI
            riga = New TableRow
            colonna = New TableCell
            colonna.ColumnSpan = 2
            colonna.CssClass = "PadCell"
            Dim tbl2 As Table
            Dim riga2 As TableRow
            Dim colonna2 As TableCell
            tbl2 = New Table
            tbl2.CssClass = "WhiteTable"
            riga2 = New TableRow
            colonna2 = New TableCell
            ' Receives the press-count flag, the work centre and both specifications, so it draws
            ' exactly the fields the url reads.
            GeneraWindowModificaRilevazione_Tabella_Dati(Conn, Window, colonna2, objRilevazione, bNumerostampata, objCentroDiLavoro, objSpecUMFase, objSpecCoeffUMFase)
            riga2.Cells.Add(colonna2)
            tbl2.Rows.Add(riga2)
            colonna.Controls.Add(tbl2)
            riga.Cells.Add(colonna)
            tbl.Rows.Add(riga)

            'RIGA 2 - TABELLA PER PAUSE E DIFETTOSITA
            riga = New TableRow
            'COLONNA 1 - TABELLA PER PAUSE'
            colonna = New TableCell
            colonna.CssClass = "PadCell"
            colonna.Width = New Unit(60, UnitType.Percentage)
            tbl2 = New Table
            tbl2.CssClass = "WhiteTable"
            riga2 = New TableRow
            colonna2 = New TableCell
            ' Receives the full url and NumNuovePause, so it draws as many new pause rows as the
            ' url reads.
            GeneraWindowModificaRilevazione_Tabella_Pause(Conn, colonna2, objRilevazione.Chiave, Pause, NumNuovePause, url)
            riga2.Cells.Add(colonna2)
            tbl2.Rows.Add(riga2)
            colonna.Controls.Add(tbl2)
            riga.Cells.Add(colonna)
            'COLONNA 2 - TABELLA PER DIFETTOSITA'
            colonna = New TableCell
            colonna.CssClass = "PadCell"
            colonna.Width = New Unit(40, UnitType.Percentage)
            tbl2 = New Table
            tbl2.CssClass = "WhiteTable"
            riga2 = New TableRow
            colonna2 = New TableCell
            ' Gets the defects list already loaded for the url, so the rows drawn match the numdif
            ' parameters.
            GeneraWindowModificaRilevazione_Tabella_Difettosita(Conn, colonna2, objRilevazione.Chiave, Difettosita, NumNuoveDifettosita, url)
            riga2.Cells.Add(colonna2)
            tbl2.Rows.Add(riga2)
            colonna.Controls.Add(tbl2)
            riga.Cells.Add(colonna)
            tbl.Rows.Add(riga)

            'RIGA 3 - PULSANTI
            riga = New TableRow
            colonna = New TableCell()
            colonna.ColumnSpan = 2
            colonna.CssClass = "PadCell"
            tbl2 = New Table
            tbl2.CssClass = "WhiteTable"
            riga2 = New TableRow
            colonna2 = New TableCell
            colonna2.HorizontalAlign = HorizontalAlign.Right

            'PULSANTE CONFERMA
            Dim LinkConferma As HtmlInputButton = New HtmlInputButton
            LinkConferma.Attributes.Add("class", "ButtonBlue")

            If Language.ContainsKey("conferma") Then LinkConferma.Value = Language.Item("conferma") Else LinkConferma.Value = "conferma"
            ' Confirm first switches off both key lists, then posts the url with confermato=true
            ' to container2; the fourth argument is the window ID.
            LinkConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificarilevazione');DeActivateFunctionKeyList('toolwindowmodificarilevazione');" & _
                                "AjaxExecute('" & url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowmodificarilevazione');")
            colonna2.Controls.Add(LinkConferma)

            riga2.Cells.Add(colonna2)
            tbl2.Rows.Add(riga2)
            colonna.Controls.Add(tbl2)
            riga.Cells.Add(colonna)
            tbl.Rows.Add(riga)
            ' The body table is added to the window only after all its rows are built, so an
            ' exception earlier leaves the window without it.
            Window.Controls.Add(tbl)

            Conn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Runs after the explicit Close on success and after any exception, closing the
            ' connection only if it is still open.
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a full-width header row to the window: an icon cell 60 pixels wide and a cell with the
    ''' explanatory text.
    ''' </summary>
    Private Sub GeneraWindowModificaRilevazione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Colonna As TableCell

            'TABELLA 1 - INTESTAZIONE
            Tabella = New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            'RIGA
            Riga = New TableRow
            '–––––––––––––––––––– ICONA
            Colonna = New TableCell
            Colonna.Width = Unit.Pixel(60)
            Dim NewDiv As HtmlGenericControl
            NewDiv = New HtmlGenericControl("DIV")
            ' The CSS class joins IconDiv with the icon class held by Login.
            NewDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Colonna.Controls.Add(NewDiv)
            Riga.Cells.Add(Colonna)
            '–––––––––––––––––––– TESTO
            Colonna = New TableCell
            If Language.ContainsKey("spiegazionemodificarilevazione") Then Colonna.Text = Language.Item("spiegazionemodificarilevazione") Else Colonna.Text = "spiegazionemodificarilevazione"
            Riga.Cells.Add(Colonna)

            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            ' A failure here is only logged, and _Tabella goes on to load the record without the
            ' header.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
