' Drives the flow that adds rows to a sales invoice: a header form picks the customer, the sales
' reason code (causale) and the currency, a check validates that choice and handles customers past
' their obsolescence date, and insert routines copy delivery-note or order rows into a transit
' area or straight into an existing invoice. The form posts its values back through AjaxExecute,
' adding confermato=true on confirm and cambioelemento=true on a customer change.
' ControllaDatiNuoveRigheFatturaInTransito returns an empty string or a message key, and its two
' obsolescence keys are exactly the cases GeneraWindowElementoObsoleto turns into windows. Each
' insert routine runs its writes in one ODBC transaction and passes an ok_ or er_ key to the
' navigation call that follows. Every Catch logs the exception and none rethrows.
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    'Dichiaro le classi utilizzate da tutte le funzioni

#Region "Menu"

#Region "mnu_righeinserimento"

#Region "Wnd_Apri_inserimentorigheddttabella"

    ''' <summary>
    ''' Fills Window with the header form: customer, causale and currency search fields plus a
    ''' confirm button, all re-posting to the same window. On any exception the error is logged and
    ''' only what was already added to Window remains.
    ''' </summary>
    Private Sub GeneraWindowNuoveRigheFatturaInTransito_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim CNDitta As New OdbcConnection
        Try
            CNDitta.ConnectionString = Login.DBAziendaString
            CNDitta.Open()

            ' Called before the options table is added, so whatever it puts into Window comes
            ' before the form in the control collection.
            GeneraWindowNuoveRigheFatturaInTransito_Tabella_Intestazione(Window)

            'Verifico quale sia l'intestatario del documento
            Dim Intestatario As New FunzioniElementi.AnagraficaElementi
            ' The customer record is loaded only when one was posted. An empty Codice coming back
            ' means the lookup failed, and throwing sends control to the Catch, so the form is not
            ' built.
            If (Request("intestatario") & "").Trim <> "" Then
                Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(CNDitta, Request("intestatario"), FunzioniElementi.ModalitaRecuperoindirizzi.Default, False, False, False, False, False)
                If Intestatario.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Request("intestatario"))
            End If

            ' The string becomes the body of a single-quoted JavaScript literal. The first three
            ' values are escaped on the server, while each '+encodeURIComponent(...)+' splice
            ' closes the literal so the browser reads the hidden search inputs at click time, e.g.
            ' ...&causale='+encodeURIComponent($('X_RicercaCausale_Hidden').value)+'...
            Dim queryString As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app") & "")
            queryString &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page") & "")
            queryString &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            queryString &= "&intestatario='+encodeURIComponent($('" & ClientID & "_RicercaIntestatario_Hidden').value)+'"
            queryString &= "&causale='+encodeURIComponent($('" & ClientID & "_RicercaCausale_Hidden').value)+'"
            queryString &= "&valuta='+encodeURIComponent($('" & ClientID & "_RicercaValuta_Hidden').value)+'"
            GeneraUrl(queryString, True, False, False)

            ' Layout is an outer PadTable with a single cell holding TabellaTestata: three
            ' label/search rows, a spacer row and a button row.
            Dim TableRootOpzioni As New Table
            TableRootOpzioni.CssClass = "PadTable"
            TableRootOpzioni.Width = Unit.Percentage(100)

            Dim RowRootOpzioni As New TableRow
            Dim CellRootOpzioni As New TableCell
            CellRootOpzioni.CssClass = "PadCell"

            Dim TableOpzioni As New Table
            TableOpzioni.ID = "TabellaTestata"
            TableOpzioni.CssClass = "WhiteTable"
            TableOpzioni.Width = Unit.Percentage(100)
            TableOpzioni.CellPadding = 1
            TableOpzioni.CellSpacing = 0

            Dim RowOpzioni As New TableRow

            Dim CellOpzioni As New TableCell
            CellOpzioni.Width = Unit.Percentage(25)
            CellOpzioni.CssClass = "BlueCell"
            ' Every label falls back to its own lookup key when the language dictionary has no
            ' entry for it.
            If Language.ContainsKey("cliente") Then
                CellOpzioni.Text = Language("cliente")
            Else
                CellOpzioni.Text = "cliente"
            End If
            RowOpzioni.Cells.Add(CellOpzioni)

            CellOpzioni = New TableCell
            CellOpzioni.Width = Unit.Percentage(75)
            ' The hidden input read by the query string is named
            ' ClientID_RicercaIntestatario_Hidden, matching this control ID. All three search
            ' controls share the _Container4 and _Container5 containers.
            Dim RicercaCliente As New PopUpRicerca.PopupRicerca(Login, "RicercaIntestatario", "vl_enti_indi", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCliente.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaCliente.WidthWindow = 900
            RicercaCliente.Width = Unit.Percentage(98)
            RicercaCliente.DescriptionField = "RAGIONE"
            ' Picking another customer re-posts the form with cambioelemento=true, which makes the
            ' causale below fall back to the new customer's default.
            RicercaCliente.OnChangeValue = "DeActivateActionKeyList('windownuoverighefattura');DeActivateFunctionKeyList('toolwindownuoverighefattura');AjaxExecute('" & queryString & "&cambioelemento=true','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windownuoverighefattura');"
            RicercaCliente.HighLight = True
            ' Currency defaults to the loaded customer's currency. A currency posted in the
            ' request still takes precedence further down.
            Dim Valuta As String = ""
            If (Request("intestatario") & "").Trim <> "" Then
                RicercaCliente.Value = Request("intestatario")

                If Valuta = "" Then Valuta = Intestatario.Valuta & ""
            End If


            Dim Causale As String = ""
            ' The default causale is recomputed when none was posted or when the customer has just
            ' changed, so a causale chosen for the previous customer is not carried over. With no
            ' customer posted, Intestatario is the freshly created record and its Codice and
            ' Nazione are used as they are.
            If (Request("causale") & "").Trim = "" OrElse (Request("cambioelemento") & "").Trim = "true" Then
                Dim Nazione As String = (CStr(Intestatario.Nazione) & "").Trim
                Causale = FunzioniAnagrafiche.RecuperaCausaleVenditaDefault(CNDitta, Intestatario.Codice, Nazione)
                ' A missing default is normalised to an empty string, so the causale field is then
                ' left without a value.
                If Causale Is Nothing Then Causale = ""
            Else
                Causale = Request("causale")
            End If

            ' Lists agents and only those customers that are their own billing customer
            ' (CODICE=CLIENTEFATTURAZIONE), excluding status 'A' and other companies.
            RicercaCliente.Filter = " ((TIPO='CLIENTE' AND CODICE=CLIENTEFATTURAZIONE) OR TIPO='AGENTE') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
            ' When AUTORIZZATUTTIAGENTI parses as true, the filter is left unrestricted. A value
            ' that is not a boolean makes Boolean.Parse throw, which ends in the Catch.
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
                'L'operatore è autorizzato a visualizzare tutte gli agenti
            ElseIf ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                ' Turns the comma list into an SQL IN list, e.g. A1,A2 becomes AGENTE IN
                ' ('A1','A2'). The clause is ANDed onto the whole filter, so it restricts customer
                ' rows as well as agent rows.
                RicercaCliente.Filter &= " AND AGENTE IN ('" & ListaFunzioni("AGENTIAUTORIZZATI").Replace(",", "','") & "')"
            End If
            CellOpzioni.Controls.Add(RicercaCliente)
            RowOpzioni.Cells.Add(CellOpzioni)

            TableOpzioni.Rows.Add(RowOpzioni)

            RowOpzioni = New TableRow

            CellOpzioni = New TableCell
            CellOpzioni.Width = Unit.Percentage(25)
            CellOpzioni.CssClass = "BlueCell"
            If Language.ContainsKey("causale") Then
                CellOpzioni.Text = Language("causale")
            Else
                CellOpzioni.Text = "causale"
            End If
            RowOpzioni.Cells.Add(CellOpzioni)

            CellOpzioni = New TableCell
            CellOpzioni.Width = Unit.Percentage(75)
            ' The variable is reused for the causale search, which hides causale types P, T and O.
            RicercaCliente = New PopUpRicerca.PopupRicerca(Login, "RicercaCausale", "an_causaliven", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCliente.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaCliente.Filter = "TIPOCAUSALE NOT IN('P','T','O')"
            RicercaCliente.Width = Unit.Percentage(98)
            RicercaCliente.HighLight = True
            If Causale <> "" Then
                RicercaCliente.Value = Causale
            End If
            CellOpzioni.Controls.Add(RicercaCliente)
            RowOpzioni.Cells.Add(CellOpzioni)

            TableOpzioni.Rows.Add(RowOpzioni)

            RowOpzioni = New TableRow

            CellOpzioni = New TableCell
            CellOpzioni.Width = Unit.Percentage(25)
            CellOpzioni.CssClass = "BlueCell"
            If Language.ContainsKey("valuta") Then
                CellOpzioni.Text = Language("valuta")
            Else
                CellOpzioni.Text = "valuta"
            End If
            RowOpzioni.Cells.Add(CellOpzioni)

            CellOpzioni = New TableCell
            CellOpzioni.Width = Unit.Percentage(75)
            ' Currency is chosen from the nations table by its CODICEVALUTA and NOMEVALUTA
            ' columns, with company and status filtering turned off.
            RicercaCliente = New PopUpRicerca.PopupRicerca(Login, "RicercaValuta", "an_nazioni", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCliente.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaCliente.Width = Unit.Percentage(98)
            RicercaCliente.HighLight = True
            RicercaCliente.FiltraDitta = False
            RicercaCliente.FiltraStato = False
            RicercaCliente.CodeField = "CODICEVALUTA"
            RicercaCliente.DescriptionField = "NOMEVALUTA"
            ' A posted currency wins; otherwise the customer's currency from above is used, which
            ' is empty when no customer was posted.
            If (Request("valuta") & "").Trim <> "" Then
                RicercaCliente.Value = Request("valuta")
            Else
                RicercaCliente.Value = Valuta
            End If
            CellOpzioni.Controls.Add(RicercaCliente)
            RowOpzioni.Cells.Add(CellOpzioni)

            TableOpzioni.Rows.Add(RowOpzioni)

            RowOpzioni = New TableRow
            CellOpzioni = New TableCell
            CellOpzioni.ColumnSpan = 2
            CellOpzioni.Text = "&nbsp;"
            RowOpzioni.Cells.Add(CellOpzioni)
            TableOpzioni.Rows.Add(RowOpzioni)

            'Bottoni di selezione
            RowOpzioni = New TableRow

            CellOpzioni = New TableCell
            CellOpzioni.ColumnSpan = 2
            CellOpzioni.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonConferma As New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Appended only after OnChangeValue was built, so confermato=true travels with the
            ' confirm button and not with a customer change.
            queryString &= "&confermato=true"
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windownuoverighefattura');DeActivateFunctionKeyList('toolwindownuoverighefattura');AjaxExecute('" & queryString & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windownuoverighefattura');")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            CellOpzioni.Controls.Add(ButtonConferma)

            RowOpzioni.Cells.Add(CellOpzioni)
            TableOpzioni.Rows.Add(RowOpzioni)

            CellRootOpzioni.Controls.Add(TableOpzioni)
            RowRootOpzioni.Cells.Add(CellRootOpzioni)

            TableRootOpzioni.Rows.Add(RowRootOpzioni)

            Window.Controls.Add(TableRootOpzioni)

            ' Closed here on success; Finally closes the connection again only when an exception
            ' left it open.
            CNDitta.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If CNDitta.State <> ConnectionState.Closed Then CNDitta.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when the posted header is usable, otherwise a message key. Missing
    ''' fields are checked in order customer, causale, currency, and the first empty one decides the
    ''' key.
    ''' </summary>
    Private Function ControllaDatiNuoveRigheFatturaInTransito() As String
        Dim CNDitta As New OdbcConnection
        Try
            CNDitta.ConnectionString = Login.DBAziendaString
            CNDitta.Open()

            If (Request("intestatario") & "").Trim = "" Then
                Return "at_vuotocliente"
            ElseIf (Request("causale") & "").Trim = "" Then
                Return "at_vuotocausale"
            ElseIf (Request("valuta") & "").Trim = "" Then
                Return "at_vuotovaluta"
            End If

            Dim Intestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Request("intestatario"), FunzioniElementi.ModalitaRecuperoindirizzi.Default, False, True, False, False, False)
            If (Intestatario.Codice & "").Trim = "" Then Throw New Exception("er_prelevaanagraficaelementi_" & Request("intestatario"))
            ' Obsolescence applies only when the customer has a nonzero DataObsolescenza that
            ' today's numeric date has reached, and only while confermatoobs is absent. Once the
            ' user confirms the warning, the re-post skips this check.
            Dim ControlloObsolescenza As Boolean = ((Intestatario.AttributiFinanziari.DataObsolescenza) <> 0 AndAlso CDbl(Date.Now.ToString("yyyMMdd")) >= Intestatario.AttributiFinanziari.DataObsolescenza AndAlso (Request("confermatoobs") & "").Trim = "")
            'Verifico se l'elemento è scaduto
            If ControlloObsolescenza Then
                Dim FunzioniOrdini As New FunzioniOrdiniVendita(Login)
                Dim FunzioniDocumenti As New FunzioniDDTVendita(Login)

                ' With no open orders and no open delivery notes the customer is blocked
                ' (at_clienteobsoleto). If either kind is open, the result is only a warning the
                ' user can confirm (at_clienteobsoletosegnalazione).
                If Not FunzioniOrdini.ControllaPresenzaOrdiniApertiDaElemento(CNDitta, Request("intestatario"), True) AndAlso Not FunzioniDocumenti.ControllaPresenzaDDTApertiDaElemento(CNDitta, Request("intestatario"), True) Then
                    Return "at_clienteobsoleto"
                Else
                    Return "at_clienteobsoletosegnalazione"
                End If
            End If

            CNDitta.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, including a failed customer lookup, yields a non-empty error key, so
            ' the caller never treats a failure as valid data.
            Return "er_ControllaDatiNuoveRigheDDTInTransito"
        Finally
            If CNDitta.State <> ConnectionState.Closed Then CNDitta.Close()
        End Try
    End Function

    ''' <summary>
    ''' Shows the window matching the obsolescence key returned by the check; any other value of
    ''' Errore adds nothing. The substitute customer is looked up first, and a substitute code that
    ''' cannot be loaded throws.
    ''' </summary>
    Private Sub GeneraWindowElementoObsoleto(ByVal Errore As String)
        Dim CNDitta As New OdbcConnection
        Try
            CNDitta.ConnectionString = Login.DBAziendaString
            CNDitta.Open()

            Dim Sostituto As String = FunzioniElementi.RecuperaElementoSostitutivo(CNDitta, Request("intestatario"), 0)
            Dim AnagraficaSostituto As New FunzioniElementi.AnagraficaElementi
            If Sostituto <> "" Then
                AnagraficaSostituto = FunzioniElementi.PrelevaAnagraficaElementi(CNDitta, Sostituto, FunzioniElementi.ModalitaRecuperoindirizzi.Default, False, True, False, False, False)
                If (AnagraficaSostituto.Codice & "").Trim = "" Then Throw New Exception("er_prelevaanagraficaelementi_" & Sostituto)
            End If
            ' Blocked customer: with a substitute, a question window offers to re-post using the
            ' substitute; without one, only an error window is shown.
            If Errore = "at_clienteobsoleto" Then
                If (Sostituto & "").Trim <> "" Then
                    Dim QuestionWindow As New WebWindow.QuestionWindow(Login, "windowobsoleto")
                    QuestionWindow.Width = 500
                    QuestionWindow.Height = 100
                    If Language.ContainsKey("elementoobsoleto") Then
                        QuestionWindow.Title = Language("elementoobsoleto")
                    Else
                        QuestionWindow.Title = "elementoobsoleto"
                    End If
                    If Language.ContainsKey("elementosostitutivo") Then
                        QuestionWindow.Message &= Language("elementosostitutivo").Replace("%ELEMENTO%", AnagraficaSostituto.Codice & " - " & AnagraficaSostituto.RagioneSociale)
                    Else
                        QuestionWindow.Message &= "elementosostitutivo " & AnagraficaSostituto.Codice & " - " & AnagraficaSostituto.RagioneSociale
                    End If
                    ' The cloned request is given the name intestatario, and the substitute's code
                    ' is appended as intestatario, so answering yes re-runs the same action for
                    ' the substitute.
                    QuestionWindow.ActionOnYes = "AjaxExecute('" & Utility.CloneHttpRequest(Request, New ArrayList(New String() {"intestatario"})) & "&intestatario=" & HttpUtility.JavaScriptStringEncode(Sostituto & "") & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
                    Me.Controls.Add(QuestionWindow)
                Else
                    Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_elementoobsoleto", Request, "", "", "", "", "", ""))
                End If
            ElseIf Errore = "at_clienteobsoletosegnalazione" Then
                ' Answering yes re-posts the unchanged request plus confermatoobs=true, which
                ' switches off the obsolescence check on the next pass.
                Dim ActionOnYes As String = "AjaxExecute('" & Utility.CloneHttpRequest(Request, Nothing) & "&confermatoobs=true','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
                If Sostituto <> "" Then
                    Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_elementosostitutivo", Request, AnagraficaSostituto.Codice & " - " & AnagraficaSostituto.RagioneSociale, "", "", "", "", ActionOnYes))
                Else
                    Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_elementoobsoleto", Request, "", "", "", "", "", ActionOnYes))
                End If
            End If

            CNDitta.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If CNDitta.State <> ConnectionState.Closed Then CNDitta.Close()
        End Try
    End Sub

    ''' <summary>
    ''' After a successful check, emits a script that moves the whole page to default.aspx page 4.
    ''' It carries the customer as both intestatario and cliefatt, plus causale, valuta and sezione.
    ''' </summary>
    Private Sub NuoveRigheFatturaInTransito()
        Try
            Dim ObjScript As New HtmlGenericControl("SCRIPT")
            Dim queryString As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app") & "")
            queryString &= "&page=4"
            ' Each value is filtered by ValidateString on the server before being embedded in the
            ' script literal, then URI-encoded by the browser at run time.
            queryString &= "&intestatario='+encodeURIComponent('" & Utility.ValidateString(Request("intestatario") & "", MatchType.NoSymbol) & "')+'"
            queryString &= "&cliefatt='+encodeURIComponent('" & Utility.ValidateString(Request("intestatario") & "", MatchType.NoSymbol) & "')+'"
            queryString &= "&causale='+encodeURIComponent('" & Utility.ValidateString(Request("causale") & "", MatchType.NoSymbol) & "')+'"
            queryString &= "&valuta='+encodeURIComponent('" & Utility.ValidateString(Request("valuta") & "", MatchType.NoSymbol) & "')+'"
            queryString &= "&sezione='+encodeURIComponent('" & Utility.ValidateString(Request("sezione") & "", MatchType.NoSymbol) & "')+'"
            ObjScript.InnerHtml = "window.location.href = 'default.aspx?" & queryString & "'"

            Me.Controls.Add(ObjScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Wnd_Apri_inserimentoattachment"

    ''' <summary>
    ''' Reloads the transit-area table (page 4, azione=caricatabella) into container1 by Ajax,
    ''' passing the outcome key in informazioni so the reloaded page can show it.
    ''' </summary>
    Private Sub VaiAreaTransitoRigheFattura(Optional ByVal Informazioni As String = "")
        Try
            Dim ObjScript As New HtmlGenericControl("SCRIPT")
            Dim queryString As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app") & "")
            queryString &= "&page=4"
            queryString &= "&azione=caricatabella"
            queryString &= "&informazioni=" & Informazioni
            GeneraUrl(queryString, True, True, False)
            ObjScript.InnerHtml = "AjaxExecute('" & queryString & "','" & HttpUtility.JavaScriptStringEncode(Request("container1") & "") & "','POST');"

            Me.Controls.Add(ObjScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected delivery-note rows and then the selected order rows into the invoice
    ''' transit area within one transaction on CNDitta2. CNDitta1 is passed only as an extra
    ''' connection to the order-row insert.
    ''' </summary>
    Private Sub InserisciRigheInTransito()
        Dim CNDitta1 As New OdbcConnection
        Dim CNDitta2 As New OdbcConnection

        Dim Trans As OdbcTransaction = Nothing
        Try
            CNDitta1.ConnectionString = Login.DBAziendaString
            CNDitta1.Open()
            CNDitta2.ConnectionString = Login.DBAziendaString
            CNDitta2.Open()

            Trans = CNDitta2.BeginTransaction

            'Inserisco le rigehe da ddt
            If (Request("chiavirigheddt") & "").Trim <> "" Then
                ' Keys arrive comma-separated, and blank entries are skipped, so 12,,15 inserts
                ' rows 12 and 15. A non-numeric key makes CInt throw and rolls back the whole
                ' batch.
                Dim ChiaviRigheDaInserireDDT() As String = Request("chiavirigheddt").Split(","c)
                For Each ChiaveRiga As String In ChiaviRigheDaInserireDDT
                    If (ChiaveRiga & "").Trim = "" Then Continue For

                    Dim RetValue As Integer = FunzioniFattureVendita.InserisciRigaFatturaVenditaInTransito(CNDitta2, Trans, CInt(ChiaveRiga))
                    ' A result of zero or less aborts everything, so either all selected rows
                    ' reach the transit area or none do.
                    If RetValue <= 0 Then Throw New Exception("er_InserisciRigaFatturaVenditaInTransito_" & ChiaveRiga)
                Next
            End If

            'Inserisco le rigehe da ordine
            If (Request("chiavirigheordine") & "").Trim <> "" Then
                Dim ChiaviRigheDaInserireOrdine() As String = Request("chiavirigheordine").Split(","c)
                For Each ChiaveRiga As String In ChiaviRigheDaInserireOrdine
                    If (ChiaveRiga & "").Trim = "" Then Continue For

                    Dim RetValue As Integer = FunzioniFattureVendita.InserisciRigaFatturaVenditaInTransitoDaRigaOrdine(CNDitta2, Trans, CNDitta1, CInt(ChiaveRiga))
                    If RetValue <= 0 Then Throw New Exception("er_InserisciRigaFatturaVenditaInTransitoDaRigaOrdine_" & ChiaveRiga)
                Next
            End If

            Trans.Commit()

            CNDitta2.Close()
            CNDitta1.Close()

            VaiAreaTransitoRigheFattura("ok_inseriscirighe")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Trans is still Nothing when opening a connection or starting the transaction failed,
            ' so there is nothing to roll back in that case.
            If (Not Trans Is Nothing) Then Trans.Rollback()

            ' Navigation back to the transit area happens on failure too, carrying the error key
            ' instead of the success key.
            VaiAreaTransitoRigheFattura("er_inseriscirighe")
        Finally
            If CNDitta1.State <> ConnectionState.Closed Then CNDitta1.Close()
            If CNDitta2.State <> ConnectionState.Closed Then CNDitta2.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds the selected order rows directly to the existing invoice chiavefattura. The header
    ''' read, the row inserts and the header update share one transaction, while CNOrdini is a
    ''' separate connection passed to each row insert.
    ''' </summary>
    Private Sub InserisciRighe()
        Dim CNDitta As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing
        Dim CNOrdini As New OdbcConnection
        Try
            CNDitta.ConnectionString = Login.DBAziendaString
            CNDitta.Open()

            Trans = CNDitta.BeginTransaction
            CNOrdini.ConnectionString = Login.DBAziendaString
            CNOrdini.Open()

            ' The header is read inside the transaction. A Chiave of zero or less means no invoice
            ' was found, and the method throws before any row is written.
            Dim Testata As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(CNDitta, Trans, CInt(Request("chiavefattura")))
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

            'Inserisco delle rigehe da ordine
            If (Request("chiavirigheordine") & "").Trim <> "" Then
                Dim ChiaviRigheOrdineDaInserire() As String = Request("chiavirigheordine").Split(","c)
                For Each ChiaveRiga As String In ChiaviRigheOrdineDaInserire
                    If (ChiaveRiga & "").Trim = "" Then Continue For

                    ' Each row gets the invoice's original holder and billing customer from the
                    ' header, so every inserted row belongs to that same customer pairing.
                    If FunzioniFattureVendita.InserisciRigaFatturaVenditaDaRigaOrdine(CNOrdini, CNDitta, Trans, CInt(Request("chiavefattura") & ""), CInt(ChiaveRiga), Testata.IntestatarioOriginale, Testata.ClienteFatturazione, False) <= 0 Then Throw New Exception("er_InserisciRigaFatturaVenditaDaRigaOrdine")
                Next

                ' The header is recalculated once after all rows are in, and only when order keys
                ' were posted. A false result rolls back the inserted rows as well.
                If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(CNDitta, Trans, CInt(Request("chiavefattura")), True, "inseriscirighe", True, True, True, True) Then
                    Throw New Exception("er_AggiornaTestataFatturaVendita_" & Request("chiavefattura"))
                End If
            End If

            Trans.Commit()

            CNDitta.Close()
            CNOrdini.Close()

            ' On both success and failure control moves to the invoice card with an ok_ or er_
            ' key, so the user always leaves this action.
            VaiSchedaFattura("ok_inseriscirighe")
        Catch ex As Exception
            If Trans IsNot Nothing Then Trans.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            VaiSchedaFattura("er_inseriscirighe")
        Finally
            If CNDitta.State <> ConnectionState.Closed Then CNDitta.Close()
            If CNOrdini.State <> ConnectionState.Closed Then CNOrdini.Close()
        End Try
    End Sub

#End Region

#End Region

#End Region

End Class
