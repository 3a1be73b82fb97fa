' Renders the card of one proforma invoice as a user control that fills itself through Ajax. A
' first request with no table action writes three empty DIV containers and a script. That script
' calls the same page back with azione=caricatabella or passamodalitamodifica and the containers'
' client IDs. Later requests carry an azione that Page_Load sends to PreparaTabella or to the
' return actions, after InizializzaValori has loaded parameters, kernel helpers and the invoice
' header into shared fields. PreparaTabella opens the company ODBC connection, fixes view or edit
' mode from the record lock and passes the connection to the renderers.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports PassWeb
Imports PWKernel

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl
#Region "Variabili generali della pagina"
    ''' <summary>
    ''' Session login read at the start of each Page_Load; Utility, every kernel helper and every
    ''' error log use it, so it must be set before any other step.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label translations for the user's language; every lookup below falls back to the key itself
    ''' when an entry is missing, so an absent translation shows the raw key.
    ''' </summary>
    Dim Language As Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' User function switches for the app named in the request; features such as
    ''' GESTISCIFATTUREPROFORMA need the switch here and the parameter in ListaParametri both true.
    ''' </summary>
    Dim ListaFunzioni As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Application parameters for the app in the request; they supply the decimal counts, the
    ''' autocomplete rows, the default tab and the GESTISCIFATTUREPROFORMA switch.
    ''' </summary>
    Dim ListaParametri As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Parameters of the CICLOATTIVO section of GestionePegasoweb, loaded with the others on each
    ''' request.
    ''' </summary>
    Dim ListaParametriPegasoWeb As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' View or edit mode, set by PreparaTabella before the toolbar is built; StampaTabella_ToolBar
    ''' picks its buttons from it, so it must be assigned first.
    ''' </summary>
    Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda
    ''' <summary>
    ''' Header of the invoice named by chiavefattura; a Chiave of zero or less counts as not found.
    ''' Its Stampato flag chooses the PDF menu entries and its NumeroFattura titles the browser tab.
    ''' </summary>
    Dim TestataFatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma
    ''' <summary>
    ''' Kernel helpers, each built from the same Login in InizializzaValori on every request.
    ''' </summary>
    Dim FunzioniDocumentale As PWKernel.FunzioniDocumentale
    Dim FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    Dim FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
    Dim FunzioniProdotti As PWKernel.FunzioniProdotti
    Dim FunzioniAllestimentiVendita As PWKernel.FunzioniAllestimentiVendita
    Dim FunzioniLegami As PWKernel.FunzioniLegami

    'Parametri generali
    Dim NumeroDecimaliValori As Integer
    Dim NumeroDecimaliQuantita As Integer
    Dim NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Always 2; unlike the other three decimal counts it has no parameter override.
    ''' </summary>
    Dim NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Starts at 4 and is replaced by a non-blank RIGHEXAUTOCOMPLETAMENTO parameter.
    ''' </summary>
    Dim NumeroRigheAutocompletamento As Integer

    'Parametri esterni
    Dim ListaModuli As System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Function switches of GestioneDocumentale, loaded next to the app's own.
    ''' </summary>
    Dim ListaFunzioniDocumentale As System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Set from the company parameter TRUNCATEDESC; stays False when that parameter is absent or
    ''' blank.
    ''' </summary>
    Dim truncateDesc As Boolean = False
#End Region
#Region "FinestrePopup"
#End Region
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Me.ID = "SchedaFatturaProforma"
    End Sub

    ''' <summary>
    ''' Builds the JavaScript that posts Url through AjaxExecute and puts the reply into the element
    ''' whose ID is Container; the first-load script and every toolbar button and menu item use it.
    ''' </summary>
    Private Function ComponiChiamataAjax(ByVal Url As String, ByVal Container As String) As String
        ' Appending "" turns a missing value into an empty string. The URL's GeneraUrl fragments
        ' run in the browser; JavaScriptStringEncode keeps the container's quotes and backslashes
        ' from closing its single-quoted literal.
        Return "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Container & "") & "','POST');"
    End Function

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            ' The dictionary comes from the application's Dictionary folder in the login's
            ' language and is loaded before anything else, because every label lookup needs it.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")

            ' Runs before the dispatch so every branch sees the loaded fields, including the
            ' invoice header.
            InizializzaValori()

            ' IndexOf matches any azione containing caricatabella, so caricatabellatestata,
            ' caricatabellarighe, caricatabellaallegati, caricatabellanote and
            ' caricatabelladocumentilegati all reach PreparaTabella. Appending an empty string
            ' makes a missing azione fall through to GeneraContainer.
            If (Request("azione") & "").IndexOf("caricatabella") <> -1 _
                    OrElse Request("azione") & "" = "passamodalitamodifica" _
                    OrElse Request("azione") & "" = "passamodalitavisualizza" _
                    OrElse Request("azione") & "" = "ordinarighefattura" Then
                PreparaTabella()
                ' A non-empty informazioni value opens an information window after the table has
                ' been rendered.
                If Request("informazioni") <> "" Then
                    LanciaWindowInformazioni(Request("informazioni"))
                End If
            ElseIf Request("azione") & "" = "tornaaselezione" Then
                ' The return actions skip table rendering entirely.
                TornaASelezione()
            ElseIf Request("azione") & "" = "tornaadesktop" Then
                TornaADesktop()
            Else
                ' No recognised azione means the first load: only the containers and the script
                ' that requests their content are written.
                GeneraContainer()
            End If
        Catch ex As Exception
            ' Errors are only logged; the response keeps whatever controls were added before the
            ' failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Loads everything the renderers read and must run before PreparaTabella or GeneraContainer.
    ''' Any exception, including the missing-header one below, is logged here and the remaining
    ''' assignments are skipped, so Page_Load goes on with only the fields set so far.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            'Recupero il risultato delle funzioni utente
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            ListaParametriPegasoWeb = Utility.GetParameters("GestionePegasoweb", "CICLOATTIVO", True)
            ListaModuli = Utility.GetUserModules(Request("app"), True, False)
            'Recupero la chiave
            FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniDocumentale = New PWKernel.FunzioniDocumentale(Login)
            FunzioniAllestimentiVendita = New PWKernel.FunzioniAllestimentiVendita(Login)
            FunzioniLegami = New PWKernel.FunzioniLegami(Login)
            ListaFunzioniDocumentale = Utility.GetFunctions("GestioneDocumentale", "", True, False)

            ' A request without chiavefattura, or with an unknown key, yields a header whose
            ' Chiave is zero or less, and the check below rejects it.
            TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(Request("chiavefattura"))
            If TestataFatturaProforma.Chiave <= 0 Then
                Throw New Exception("er_TestataFatturaProforma")
            End If

            ' Each decimal count starts at 2 and is replaced only by a non-blank parameter. For
            ' example NUMERODECIMALIVALORI set to " 3" parses to 3, and a blank value keeps 2.
            ' Text that Integer.Parse cannot read throws and ends the initialisation here.
            NumeroDecimaliValori = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim() <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If
            NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim() <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If
            NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim() <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If

            NumeroDecimaliTotali = 2
            'recupera numero righe autocompletamento e imposta default a 4: 
            '1+sanzionepecuniaria + 2+importononimponibile + 3+speseincasso + 4-arrotondamento attivo
            NumeroRigheAutocompletamento = 4
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso (ListaParametri("RIGHEXAUTOCOMPLETAMENTO") & "").Trim <> "" Then
                ' The string is converted to Integer implicitly; a non-numeric value throws and
                ' ends the initialisation before truncateDesc is read.
                NumeroRigheAutocompletamento = ListaParametri("RIGHEXAUTOCOMPLETAMENTO")
            End If
            'recupera parametro x troncare la descrizione altrimenti va in errore nel documento
            If Login.ParametriAziendali.ContainsKey("TRUNCATEDESC") AndAlso (Login.ParametriAziendali("TRUNCATEDESC") & "").Trim() <> "" Then
                ' Boolean.Parse accepts True or False in any letter case once trimmed; any other
                ' text throws, is logged and leaves truncateDesc False.
                truncateDesc = Boolean.Parse((Login.ParametriAziendali("TRUNCATEDESC") & "").Trim())
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'Genera container principali
    Private Sub GeneraContainer()
        ' The three DIVs get the IDs Container1 to Container3 under this control. The same names
        ' are rebuilt below as ClientID plus _ContainerN and passed in the URL, so later requests
        ' know which element to fill.
        Try
            Dim Divs As System.Web.UI.HtmlControls.HtmlGenericControl
            Divs = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Divs.ID = "Container1"
            Me.Controls.Add(Divs)
            Divs = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Divs.ID = "Container2"
            Me.Controls.Add(Divs)
            Divs = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Divs.ID = "Container3"
            Me.Controls.Add(Divs)
            Dim Scripts As System.Web.UI.HtmlControls.HtmlGenericControl
            Scripts = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            ' modalitascheda=modifica on the first load opens the card straight in edit mode; any
            ' other value loads it for viewing.
            If (Request("modalitascheda") & "" = "modifica") Then
                Url &= "&azione=passamodalitamodifica"
            Else
                Url &= "&azione=caricatabella"
            End If
            Url &= "&container1=" & Me.ClientID & "_Container1"
            Url &= "&container2=" & Me.ClientID & "_Container2"
            Url &= "&container3=" & Me.ClientID & "_Container3"
            GeneraUrl(Url, False, True, False)
            ' A tab in the request wins. Otherwise the default is righe, replaced by the lowered
            ' TABDEFAULTSCHEDAFATTURA parameter and then by the function of the same name, and
            ' riassunto is turned back into righe. Example: parameter Testata with a blank
            ' function gives tab=testata; function Riassunto gives riassunto, then righe.
            If Request("tab") & "" <> "" Then
                Url &= "&tab=" & Request("tab")
            Else
                Dim tab As String = ""
                tab = "righe"
                If ListaParametri.ContainsKey("TABDEFAULTSCHEDAFATTURA") AndAlso (ListaParametri("TABDEFAULTSCHEDAFATTURA") & "").Trim <> "" Then
                    tab = ListaParametri("TABDEFAULTSCHEDAFATTURA").ToString().ToLower()
                End If
                If ListaFunzioni.ContainsKey("TABDEFAULTSCHEDAFATTURA") AndAlso (ListaFunzioni("TABDEFAULTSCHEDAFATTURA") & "").Trim <> "" Then
                    tab = ListaFunzioni("TABDEFAULTSCHEDAFATTURA").ToString().ToLower()
                End If
                If (tab = "riassunto") Then
                    tab = "righe"
                End If
                Url &= "&tab=" & tab
            End If
            ' The script targets Container1, so the first Ajax reply, toolbar and card, fills that
            ' DIV.
            Scripts.InnerHtml = ComponiChiamataAjax(Url, Me.ClientID & "_Container1")
            Me.Controls.Add(Scripts)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Handles every table action: it opens the company database, sets the tab title, fixes the
    ''' view or edit mode and then renders the part named by azione over the open connection. The
    ''' connection is closed after success and, in Finally, after any failure.
    ''' </summary>
    Private Sub PreparaTabella()
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Scripts As System.Web.UI.HtmlControls.HtmlGenericControl
            ' Aggiornamento titolo tab
            Scripts = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' Updates the browser tab with the invoice number in a short and a long form.
            Scripts.InnerHtml = Utility.CreaScriptAggirnaTab("Fatt. " & TestataFatturaProforma.NumeroFattura, "Fattura Proforma N° " & TestataFatturaProforma.NumeroFattura, "")
            Me.Controls.Add(Scripts)
            'Imposta modalità scheda
            Dim RecordLock As New TelnoVan.TelnoVan.RecordLock
            If Request("azione") & "" = "passamodalitavisualizza" Then
                ModalitaScheda = FunzioniFattureProforma.ImpostaModalitaFattureProforma(Request("chiavefattura"), RecordLock, "visualizza")
            ElseIf Request("azione") & "" = "passamodalitamodifica" AndAlso (ListaParametri.ContainsKey("GESTISCIFATTUREPROFORMA") AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTUREPROFORMA") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTUREPROFORMA")) AndAlso Boolean.Parse(ListaFunzioni("GESTISCIFATTUREPROFORMA") & "") Then
                ModalitaScheda = FunzioniFattureProforma.ImpostaModalitaFattureProforma(Request("chiavefattura"), RecordLock, "modifica")
            Else
                ModalitaScheda = FunzioniFattureProforma.ImpostaModalitaFattureProforma(Request("chiavefattura"), RecordLock, "")
            End If
            'Stampa tabella
            Select Case Request("azione") & ""
                ' Only the full-card actions draw the toolbar and the outer table; the other
                ' actions redraw a single section.
                Case "caricatabella", "passamodalitamodifica", "passamodalitavisualizza"
                    'Intestazione tabella principale
                    StampaTabella_ToolBar(RecordLock)
                    StampaTabella(DBData)
                Case "caricatabellatestata"
                    StampaTabellaTestata(DBData)
                Case "caricatabellarighe"
                    StampaTabellaRighe(DBData)
                Case "caricatabellaallegati"
                    StampaTabella_Allegati(DBData)
                Case "caricatabellanote"
                    StampaTabellaNote(DBData)
                Case "caricatabelladocumentilegati"
                    StampaTabellaDocumentiLegati(DBData)
                ' Reordering rows redraws only the rows section.
                Case "ordinarighefattura"
                    StampaTabellaRighe(DBData)
            End Select
            ' An edit request while another session holds the lock opens the blocked-record window
            ' with the holder's UserCode, after the card has been drawn.
            If Request("azione") & "" = "passamodalitamodifica" Then
                If RecordLock.isLock AndAlso RecordLock.UserCode <> Login.SessionID Then
                    LanciaWindowRecordBloccato(RecordLock.UserCode)
                End If
            End If
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Covers exceptions thrown before the Close above, so the connection is never left
            ' open.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub
#Region "Toolbar - ToolbarButton e ToolbarSelect"
    ''' <summary>
    ''' Builds the card toolbar: a mode button, the revise, cancel and copy actions allowed in the
    ''' current mode, a PDF menu on F9 and a return menu on F12. Actions that redraw the card post
    ''' to the same page into container1; document operations post to page 10 into container2.
    ''' </summary>
    Private Sub StampaTabella_ToolBar(ByVal RecordLock As TelnoVan.TelnoVan.RecordLock)
        Try
            Dim Tab As New ControlliGrafici.ToolBar(Login, "toolschedafattura", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Dim Titolo As String = ""
            Dim Url As String = ""
            ' In view mode the edit button appears only when proforma management is enabled in
            ' both parameters and functions.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizza Then
                '------------
                '--toolbar--
                '------------
                If ListaParametri.ContainsKey("GESTISCIFATTUREPROFORMA") AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTUREPROFORMA") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTUREPROFORMA") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIFATTUREPROFORMA") & "") Then
                    'ModificaRegistrazioneContabile
                    If Not RecordLock.isLock OrElse (RecordLock.isLock AndAlso RecordLock.UserCode = Login.SessionID) Then
                        Url = "app=" & Request("app")
                        Url &= "&page=" & Request("page")
                        Url &= "&azione=passamodalitamodifica"
                        GeneraUrl(Url, True, True, True)

                        If Language.ContainsKey("passaamodalitamodifica") Then
                            Titolo = Language("passaamodalitamodifica")
                        Else
                            Titolo = "passaamodalitamodifica"
                        End If
                        Tab.AddButton(ComponiChiamataAjax(Url, Request("container1")), "ButtonModify", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                    Else
                        ' Another session holds the lock, so the button opens the lock details of
                        ' page 10 in container2.
                        Url = "app=" & Request("app")
                        Url &= "&page=10"
                        Url &= "&azione=informazionirecordlock"
                        ' The holder's code is encrypted with this session's ID and then
                        ' URL-encoded, so it travels as a single query value.
                        Url &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RecordLock.UserCode & ""))
                        GeneraUrl(Url, True, True, True)
                        If Language.ContainsKey("elementoinuso") Then
                            Titolo = Language("elementoinuso")
                        Else
                            Titolo = "elementoinuso"
                        End If
                        Tab.AddButton(ComponiChiamataAjax(Url, Request("container2")), "ButtonError", "<font class='RedCell'>" & Titolo & "</font>", ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                    End If
                End If
            Else
                ' Any mode other than Visualizza gets the back-to-view button and the revision
                ' action on F2.
                If Language.ContainsKey("passaamodalitavisualizza") Then
                    Titolo = Language("passaamodalitavisualizza")
                Else
                    Titolo = "passaamodalitavisualizza"
                End If
                Url = "app=" & Request("app")
                Url &= "&page=" & Request("page")
                Url &= "&azione=passamodalitavisualizza"
                GeneraUrl(Url, True, True, True)
                Tab.AddButton(ComponiChiamataAjax(Url, Request("container1")), "ButtonRefresh", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                'crea revisione
                If Language.ContainsKey("crearevisione") Then
                    Titolo = Language("crearevisione")
                Else
                    Titolo = "crearevisione"
                End If
                Url = "app=" & Request("app")
                Url &= "&page=" & 10
                Url &= "&azione=revisionefattura"
                GeneraUrl(Url, True, True, True)
                Tab.AddButton(ComponiChiamataAjax(Url, Request("container2")), "ButtonReview", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)
            End If
            ' Cancel (F3) and copy (F4) exist only in Modifica; copy also needs proforma
            ' management enabled.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                'elimina (annulla)
                If Language.ContainsKey("annullafattura") Then
                    Titolo = Language("annullafattura")
                Else
                    Titolo = "annullafattura"
                End If
                Url = "app=" & Request("app")
                Url &= "&page=" & 10
                Url &= "&azione=annullafatturaproforma"
                GeneraUrl(Url, True, True, True)
                Tab.AddButton(ComponiChiamataAjax(Url, Request("container2")), "ButtonDelete", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key, Nothing)
                'Copia
                If ListaParametri.ContainsKey("GESTISCIFATTUREPROFORMA") AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTUREPROFORMA") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTUREPROFORMA") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIFATTUREPROFORMA") & "") Then
                    If Language.ContainsKey("copiafattura") Then
                        Titolo = Language("copiafattura")
                    Else
                        Titolo = "copiafattura"
                    End If
                    Url = "app=" & Request("app")
                    Url &= "&page=" & 10
                    Url &= "&azione=copiafatturaproforma"
                    GeneraUrl(Url, True, True, True)
                    Tab.AddButton(ComponiChiamataAjax(Url, Request("container2")), "ButtonCopy", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
                End If
            End If

            ' Items of the PDF menu; which ones appear depends on Stampato and on the mode.
            Dim ToolItems As New ArrayList
            Dim TabItem As ControlliGrafici.ToolBar.OpzioniToolItem
            ' A printed invoice offers its archived PDF and regeneration; an unprinted one offers
            ' a preview.
            If TestataFatturaProforma.Stampato Then
                TabItem = New ControlliGrafici.ToolBar.OpzioniToolItem
                If Language.ContainsKey("docarchiviatopdf") Then
                    TabItem.Descrizione = Language("docarchiviatopdf")
                Else
                    TabItem.Descrizione = "docarchiviatopdf"

                End If
                TabItem.Icona = "Pdf"
                Url = "app=" & Request("app")
                Url &= "&page=" & 10
                Url &= "&azione=docarchiviatopdf"
                GeneraUrl(Url, True, True, True)
                TabItem.JavaScripts = ComponiChiamataAjax(Url, Request("container2"))
                ToolItems.Add(TabItem)


                'VisualizzaDocumento
                TabItem = New ControlliGrafici.ToolBar.OpzioniToolItem
                If Language.ContainsKey("rigeneradoc") Then
                    TabItem.Descrizione = Language("rigeneradoc")
                Else
                    TabItem.Descrizione = "rigeneradoc"
                End If
                TabItem.Icona = "Reload"
                Url = "app=" & Request("app")
                Url &= "&page=" & 10
                Url &= "&azione=rigeneradoc"
                GeneraUrl(Url, True, True, True)


                TabItem.JavaScripts = ComponiChiamataAjax(Url, Request("container2"))
                ToolItems.Add(TabItem)
            Else
                'VisualizzaDocumento
                TabItem = New ControlliGrafici.ToolBar.OpzioniToolItem
                If Language.ContainsKey("anteprimapdf") Then
                    TabItem.Descrizione = Language("anteprimapdf")
                Else
                    TabItem.Descrizione = "anteprimapdf"
                End If
                TabItem.Icona = "Pdf"
                Url = "app=" & Request("app")
                Url &= "&page=" & 10
                Url &= "&azione=anteprimapdf"
                GeneraUrl(Url, True, True, True)
                TabItem.JavaScripts = ComponiChiamataAjax(Url, Request("container2"))
                ToolItems.Add(TabItem)
            End If

            ' In edit mode an unprinted invoice can also be archived as PDF; the mail items follow
            ' below.
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                If Not TestataFatturaProforma.Stampato Then
                    'ArchiviaPdf
                    TabItem = New ControlliGrafici.ToolBar.OpzioniToolItem
                    TabItem.Icona = "Pdf"
                    If Language.ContainsKey("archiviapdf") Then
                        TabItem.Descrizione = Language("archiviapdf")
                    Else
                        TabItem.Descrizione = "archiviapdf"
                    End If
                    Url = "app=" & Request("app")
                    Url &= "&page=" & 10
                    Url &= "&azione=archiviapdf"
                    GeneraUrl(Url, True, True, True)
                    TabItem.JavaScripts = ComponiChiamataAjax(Url, Request("container2"))
                    ToolItems.Add(TabItem)
                End If

                ' This local list hides the ListaModuli field and holds the GestioneDocumentale
                ' modules, not the app's own.
                Dim ListaModuli As Generic.Dictionary(Of String, String) = Utility.GetUserModules("GestioneDocumentale", True, False)
                ' With INVIODOCUMENTI true, an unprinted invoice gets archive-and-mail and a
                ' printed one gets mail only. A non-boolean module value makes Boolean.Parse
                ' throw, which is logged, and the toolbar is not added.
                If ListaModuli.ContainsKey("INVIODOCUMENTI") AndAlso Boolean.Parse(ListaModuli("INVIODOCUMENTI")) AndAlso Not TestataFatturaProforma.Stampato Then
                    TabItem = New ControlliGrafici.ToolBar.OpzioniToolItem
                    TabItem.Icona = "Mail"
                    If Language.ContainsKey("archiviapdfinviamail") Then
                        TabItem.Descrizione = Language("archiviapdfinviamail")
                    Else
                        TabItem.Descrizione = "archiviapdfinviamail"
                    End If
                    Url = "app=" & Request("app")
                    Url &= "&page=" & 10
                    Url &= "&azione=archiviapdfinviamail"
                    GeneraUrl(Url, True, True, True)
                    TabItem.JavaScripts = ComponiChiamataAjax(Url, Request("container2"))
                    ToolItems.Add(TabItem)
                ElseIf ListaModuli.ContainsKey("INVIODOCUMENTI") AndAlso Boolean.Parse(ListaModuli("INVIODOCUMENTI")) AndAlso TestataFatturaProforma.Stampato Then
                    TabItem = New ControlliGrafici.ToolBar.OpzioniToolItem
                    TabItem.Icona = "Mail"
                    If Language.ContainsKey("inviamail") Then
                        TabItem.Descrizione = Language("inviamail")
                    Else
                        TabItem.Descrizione = "inviamail"
                    End If
                    Url = "app=" & Request("app")
                    Url &= "&page=" & 10
                    Url &= "&azione=inviamail"

                    GeneraUrl(Url, True, True, True)
                    TabItem.JavaScripts = ComponiChiamataAjax(Url, Request("container2"))
                    ToolItems.Add(TabItem)
                End If
            End If

            If Language.ContainsKey("documentopdf") Then
                Titolo = Language("documentopdf")
            Else
                Titolo = "documentopdf"
            End If
            ' The PDF button has an empty script and serves as the holder of the menu items
            ' collected above.
            Tab.AddButton("", "ButtonFilePdf", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F9Key, ToolItems)
            'tornaaselezione - torna
            Dim ToolBarItems As New ArrayList
            Dim ToolBarItem As ControlliGrafici.ToolBar.OpzioniToolItem
            'tornaaselezione
            ToolBarItem = New ControlliGrafici.ToolBar.OpzioniToolItem
            If Language.ContainsKey("tornaaselezione") Then
                ToolBarItem.Descrizione = Language("tornaaselezione")
            Else
                ToolBarItem.Descrizione = "tornaaselezione"
            End If
            ToolBarItem.Icona = "ReturnSelection"
            Url = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=tornaaselezione"
            GeneraUrl(Url, True, True, True)
            ToolBarItem.JavaScripts = ComponiChiamataAjax(Url, Request("container1"))
            ToolBarItems.Add(ToolBarItem)
            'tornaadesktop
            ToolBarItem = New ControlliGrafici.ToolBar.OpzioniToolItem
            If Language.ContainsKey("tornaadesktop") Then
                ToolBarItem.Descrizione = Language("tornaadesktop")
            Else
                ToolBarItem.Descrizione = "tornaadesktop"
            End If
            ToolBarItem.Icona = "ReturnDesktop"
            Url = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=tornaadesktop"
            GeneraUrl(Url, True, True, True)
            ToolBarItem.JavaScripts = ComponiChiamataAjax(Url, Request("container1"))
            ToolBarItems.Add(ToolBarItem)
            If Language.ContainsKey("torna") Then
                Titolo = Language("torna")
            Else
                Titolo = "torna"
            End If
            Tab.AddButton("", "ButtonDesktop", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F12Key, ToolBarItems)
            ' The toolbar is added only when every step above succeeded; after an exception it is
            ' dropped and the error logged.
            Me.Controls.Add(Tab)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
#Region "Stampa tabella"
    'stampa tabella
    Private Sub StampaTabella(ByRef DBData As OdbcConnection)
        ' Stacks three full-width rows: the header with a grey bottom border, the output of
        ' StampaTabella_Tabs, and the data container aligned to the top.
        Try
            Dim TheTable As New System.Web.UI.WebControls.Table
            Dim TheRow As TableRow
            Dim TheCell As TableCell
            TheTable.Width = Unit.Percentage(100)
            TheTable.CellPadding = 0
            TheTable.CellSpacing = 0

            'Tabella intestazione
            TheRow = New TableRow
            TheCell = New TableCell
            TheCell.Width = Unit.Percentage(100)
            ' When StampaTabella_Intestazione fails it returns Nothing. ControlCollection.Add
            ' throws on Nothing, so the handler below logs the error and no table is added.
            TheCell.Controls.Add(StampaTabella_Intestazione(DBData))
            TheCell.Style.Add("border-bottom", "1px solid #999999")
            TheRow.Cells.Add(TheCell)
            TheTable.Rows.Add(TheRow)
            'Tab
            TheRow = New TableRow
            TheCell = New TableCell
            TheCell.Width = Unit.Percentage(100)
            TheCell.Controls.Add(StampaTabella_Tabs)
            TheRow.Cells.Add(TheCell)
            TheTable.Rows.Add(TheRow)
            'Dati
            TheRow = New TableRow
            TheCell = New TableCell
            TheCell.VerticalAlign = VerticalAlign.Top
            TheCell.Controls.Add(StampaTabella_ContainerDati())
            TheRow.Cells.Add(TheCell)
            TheTable.Rows.Add(TheRow)

            Me.Controls.Add(TheTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#Region "Intestazione tabella e dati fattura"
    ''' <summary>
    ''' Returns a two-cell header: an 80-pixel cell with the FattureVendita icon classes, and the
    ''' invoice data table built over DBData.
    ''' </summary>
    Private Function StampaTabella_Intestazione(ByRef DBData As OdbcConnection) As System.Web.UI.WebControls.Table
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Dim Riga As TableRow
            Dim Cella As TableCell
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 2
            Tabella.CellSpacing = 0
            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Pixel(80)
            Dim IconDiv As System.Web.UI.HtmlControls.HtmlGenericControl
            IconDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(IconDiv)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Controls.Add(StampaTabella_Intestazione_DatiFattura(DBData))
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error is logged and Nothing is returned in place of a partial table.
            Return Nothing
        End Try
    End Function
#Region "testata fattura - stampa tabella dati"
#End Region
#End Region
#End Region
#Region "Documenti legati: elenco fatture emesse legate a ddt di uscita"

#End Region
End Class
