Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Drawing.Image
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.CalendarFormat
Imports TelnoVan.TelnoVan.WeekRow

''' <summary>
'''		Summary description for AreaTransitoRigheFattura.
''' </summary>
Partial Public Class AreaTransitoRigheFattura
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Built in Page_Load from the session login and used throughout for dictionary, function and
    ''' parameter loading, code-to-description lookups in the database, script helpers and error
    ''' logging. Every catch block in the class logs through it, so it has to exist before any
    ''' rendering method runs.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Caption dictionary for the user's language. Most captions are read with the same pattern:
    ''' use the entry when the key exists, otherwise show the key itself, so a missing translation
    ''' appears as a raw lowercase key such as ricarica instead of raising an error.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Function switches for the application named by the app request value. Here it only decides,
    ''' together with the GESTISCIFATTURE parameter, whether the create-invoice buttons appear, and
    ''' it is handed to the outcome window built in Page_Load.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Application parameters keyed by upper-case name. Boolean flags are read with Boolean.Parse,
    ''' so a key that is present but holds text other than True or False throws; the exception is
    ''' caught by whichever method read it, and that method's output is then missing from the page.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Session login structure: supplies the company database connection string, the company
    ''' parameters TRUNCATEDESC and UTILIZZAUMVENDITA, the web alias and root path used for product
    ''' images, and the user name passed to the error log.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

    ''' <summary>
    ''' Raw righeselezionate request value, stored as an empty string when the request does not
    ''' carry it.
    ''' </summary>
    Private RigheSelezionate As String

    ''' <summary>
    ''' Mode returned by ImpostaModalitaFattureInTransito for the current customer. When it comes
    ''' back as Visualizza, StampaTabella shows only the locked-record window and renders no table.
    ''' </summary>
    Private ModalitaFatturaInTransito As ModalitaScheda

    ''' <summary>
    ''' Kernel helpers, each created in InizializzaValori with the current login, so they are new
    ''' for every request; the rendering methods call them for DDT, invoice, order, product and
    ''' document data.
    ''' </summary>
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDocumentale As PWKernel.FunzioniDocumentale
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita
    Private FunzioniCampagnePromozionali As PWKernel.FunzioniCampagnePromozionali

    ''' <summary>
    ''' Decimal counts feed .NET numeric format strings built as N plus the count: with
    ''' NumeroDecimaliQuantita at 3, a quantity of 12.5 prints as 12.500 with the culture's
    ''' separators. Values, quantities and discounts start at 2 and can be overridden by parameters.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Set to 2 by InizializzaValori without any parameter lookup, so computed amounts ignore the
    ''' configured value decimals.
    ''' </summary>
    Private NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Row count taken from RIGHEXAUTOCOMPLETAMENTO, 4 when the parameter is missing or blank.
    ''' </summary>
    Private NumeroRigheAutocompletamento As Integer

    ''' <summary>
    ''' When True, the description cells of DDT, transit and order rows get the textTruncate class;
    ''' set from the TRUNCATEDESC company parameter and otherwise left False.
    ''' </summary>
    Dim truncateDesc As Boolean = False

    ''' <summary>
    ''' Fixes the control ID on every request. Element ids such as the containers, DropModalita and
    ''' ButtonCerca are written into scripts as ClientID, underscore, child ID, and the AJAX
    ''' requests that arrive later must produce the same ClientID so those ids still match the
    ''' elements already in the browser.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Me.ID = "AreaTransitoRigheFattura"
    End Sub

    ''' <summary>
    ''' Entry point for both request kinds: the shell request with no action and the AJAX requests
    ''' that render the table. It loads login, dictionary, functions and parameters, initialises the
    ''' shared fields, then dispatches on the azione request value.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Recupero il login e inizializzo le utility
        Login = CType(Session("PWLOGIN"), StrutturaLogin)
        ' These two statements run before the Try, so the catch below, which itself logs through
        ' Utility, only covers work done once Utility exists.
        Utility = New TelnoVan.TelnoVan(Login)

        Try

            'Carico il Language
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")
            'Carico le funzioni
            ListaFunzioni = Utility.GetFunctions(CType(Request("app"), String), "", True, False)
            'Carico i parametri
            ListaParametri = Utility.GetParameters(CType(Request("app"), String), "", True)

            'Inizializzo le variabili
            InizializzaValori()

            ' An absent azione is Nothing, and VB string comparison treats Nothing as equal to an
            ' empty string, so a missing and an empty action both take the shell branch. Any other
            ' value, whatever its text (showtable, caricatabella, ordinarighefattura), renders the
            ' full table.
            Select Case CType(Request("azione"), String)
                Case ""
                    ' First load: only empty containers and a script that calls this same page
                    ' back with azione=showtable, so the table is built in a second, asynchronous
                    ' request.
                    GeneraContainer()
                Case Else
                    StampaTabella()
                    ' The outcome (ok_, er_ key) of the action of page 3 that reloaded the area.
                    If (Request("informazioni") & "").Trim <> "" Then Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request))
            End Select

        Catch ex As Exception
            ' Logs with the fixed second argument PWNET, where the other methods pass
            ' Login.Utente.
            Utility.LogRecord(ex, "PWNET")
        End Try

    End Sub

    ''' <summary>
    ''' Writes three DIV containers and an inline script that runs AjaxExecute at once. The script
    ''' posts back to the same app and page with azione=showtable and passes the client ids of all
    ''' three containers, so that every later button knows where to load its answer; the response
    ''' itself replaces the content of Container1.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            Dim container1 As New HtmlGenericControl("DIV")
            container1.ID = "Container1"
            Me.Controls.Add(container1)

            Dim container2 As New HtmlGenericControl("DIV")
            container2.ID = "Container2"
            Me.Controls.Add(container2)

            Dim container3 As New HtmlGenericControl("DIV")
            container3.ID = "Container3"
            Me.Controls.Add(container3)

            ' The script body is one JavaScript call whose first argument is a single-quoted
            ' string literal assembled piece by piece below; every fragment appended has to keep
            ' that literal balanced.
            Dim myScript As New HtmlGenericControl("SCRIPT")

            ' ParametroScript escapes the request values for a JavaScript string, so app and page
            ' are copied as they arrived on the current request.
            myScript.InnerHtml = "AjaxExecute('app=" & ParametroScript("app")
            myScript.InnerHtml += "&page=" & ParametroScript("page")
            myScript.InnerHtml += "&azione=showtable"

            ' Client ids are composed by hand as ClientID, underscore, child ID, matching how the
            ' containers added to this naming container are rendered; the fixed ID set in
            ' Page_Init keeps them the same across requests.
            myScript.InnerHtml += "&container1=" & Me.ClientID & "_" & container1.ID
            myScript.InnerHtml += "&container2=" & Me.ClientID & "_" & container2.ID
            myScript.InnerHtml += "&container3=" & Me.ClientID & "_" & container3.ID

            myScript.InnerHtml += "&sezione=" & ParametroScript("sezione")
            ' The splice closes the literal, calls encodeURIComponent in the browser on a literal
            ' holding the value returned by Utility.ValidateString, and reopens the literal. For
            ' cliefatt C001 the emitted text reads
            ' &cliefatt='+encodeURIComponent('C001')+'&causale=..., so the three document keys are
            ' URL-encoded on the client while the other values are not.
            myScript.InnerHtml += "&cliefatt='+encodeURIComponent('" & Utility.ValidateString(CType(Request("cliefatt"), String) & "", MatchType.Generico) & "')+'"
            myScript.InnerHtml += "&causale='+encodeURIComponent('" & Utility.ValidateString(CType(Request("causale"), String) & "", MatchType.Generico) & "')+'"
            myScript.InnerHtml += "&valuta='+encodeURIComponent('" & Utility.ValidateString(CType(Request("valuta"), String) & "", MatchType.Generico) & "')+'"

            ' The four find values are forwarded untouched; GeneraUrl copies them again into every
            ' action URL built while the table is shown, so they survive each round trip.
            myScript.InnerHtml += "&findcliefatt=" & ParametroScript("findcliefatt")
            myScript.InnerHtml += "&findcliesped=" & ParametroScript("findcliesped")
            myScript.InnerHtml += "&findcausale=" & ParametroScript("findcausale")
            myScript.InnerHtml += "&findmodalitapagamento=" & ParametroScript("findmodalitapagamento")

            ' Closes the URL literal, names Container1 as the element that receives the response
            ' and selects POST.
            myScript.InnerHtml += "','" & Me.ClientID & "_" & container1.ID & "','POST');"

            Me.Controls.Add(myScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the kernel helpers and reads display settings from parameters; it must run after
    ''' ListaParametri has been loaded in Page_Load. One Try covers every step, so an exception in
    ''' any parse leaves all settings after it unset.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniDocumentale = New PWKernel.FunzioniDocumentale(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
            FunzioniCampagnePromozionali = New PWKernel.FunzioniCampagnePromozionali(Login)

            RigheSelezionate = CType(Request("righeselezionate"), String)
            If RigheSelezionate Is Nothing Then RigheSelezionate = ""

            'Recupero il numero dei decimali con cui visualizzare i valori
            NumeroDecimaliValori = 2
            ' Integer.Parse accepts only a whole number: 3 gives three decimals, while 2.5 or text
            ' throws and jumps to the catch, where NumeroDecimaliValori keeps its 2 but the
            ' quantity, discount and total counts stay 0 and truncateDesc stays False.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))

            'Recupero il numero dei decimali con cui visualizzare le quantita
            NumeroDecimaliQuantita = 2
            ' Same rule for quantities; this count also formats weights in every row.
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))

            'Recupero il numero dei decimali con cui visualizzare gli sconti
            NumeroDecimaliSconti = 2
            ' This count formats only the three discounts printed in the discount cell; the amount
            ' is formatted with the totals count.
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))

            'Recupero il numero dei decimali con cui visualizzare i totali
            NumeroDecimaliTotali = 2


            'Recupero le righe dell'autocompletamento
            NumeroRigheAutocompletamento = 4
            ' CType uses VB numeric conversion instead of Integer.Parse, so fractional text is
            ' rounded rather than rejected: 4.6 becomes 5, and 4.5 becomes 4 under banker's
            ' rounding.
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso (ListaParametri("RIGHEXAUTOCOMPLETAMENTO") & "").Trim <> "" Then NumeroRigheAutocompletamento = CType(ListaParametri("RIGHEXAUTOCOMPLETAMENTO"), Integer)

            ' truncateDesc
            If Login.ParametriAziendali.ContainsKey("TRUNCATEDESC") AndAlso (Login.ParametriAziendali("TRUNCATEDESC") & "").Trim <> "" Then truncateDesc = Boolean.Parse(CStr((Login.ParametriAziendali("TRUNCATEDESC") & "").Trim))

        Catch ex As Exception
            ' Reached also when TRUNCATEDESC holds text other than True or False, since
            ' Boolean.Parse throws on it; truncateDesc then keeps its field default of False.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the named request value escaped for use inside a JavaScript string literal, or an
    ''' empty string when the request lacks it. It does not URL-encode, so characters such as &amp;
    ''' or = in a value reach the URL unchanged; the three document keys use encodeURIComponent
    ''' instead.
    ''' </summary>
    Private Function ParametroScript(ByVal Nome As String) As String
        Return HttpUtility.JavaScriptStringEncode(CType(Request(Nome), String) & "")
    End Function

    ''' <summary>
    ''' Appends to the URL passed by reference the context every action needs: container ids, footer
    ''' id and section always; customer, causale, currency and find filters when ChiaviDDTInTransito
    ''' is True; the current view mode when ModalitaVisualizza is True. Callers that already put a
    ''' live modalitavisualizza expression into the URL pass False for the last flag, so the key is
    ''' not sent twice.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal ChiaviDDTInTransito As Boolean, ByVal ModalitaVisualizza As Boolean)
        Try
            ' Container ids are copied from the incoming request, not rebuilt, because in a table
            ' request they were supplied by the shell script and must keep pointing at the shell's
            ' DIVs.
            Url += "&container1=" & ParametroScript("container1")
            Url += "&container2=" & ParametroScript("container2")
            Url += "&container3=" & ParametroScript("container3")
            ' The footer id is the only one built here from this control's own ClientID, so it
            ' does not depend on the request.
            Url += "&containerfooter=" & Me.ClientID & "_ContainerFooter"
            Url += "&sezione=" & ParametroScript("sezione")

            If ChiaviDDTInTransito Then
                ' Same encodeURIComponent splice as in GeneraContainer. It works because every
                ' caller in this class embeds the finished URL inside a single-quoted JavaScript
                ' string, either as the first AjaxExecute argument or in a window.location.href
                ' assignment.
                Url += "&cliefatt='+encodeURIComponent('" & Utility.ValidateString(CType(Request("cliefatt"), String) & "", MatchType.Generico) & "')+'"
                Url += "&causale='+encodeURIComponent('" & Utility.ValidateString(CType(Request("causale"), String) & "", MatchType.Generico) & "')+'"
                Url += "&valuta='+encodeURIComponent('" & Utility.ValidateString(CType(Request("valuta"), String) & "", MatchType.Generico) & "')+'"

                Url += "&findcliefatt=" & ParametroScript("findcliefatt")
                Url += "&findcliesped=" & ParametroScript("findcliesped")
                Url += "&findcausale=" & ParametroScript("findcausale")
                Url += "&findmodalitapagamento=" & ParametroScript("findmodalitapagamento")
            End If
            ' Forwards the view mode chosen earlier, so actions triggered from the table come back
            ' in the same classica or dettagliata layout.
            If ModalitaVisualizza Then Url += "&modalitavisualizza=" & ParametroScript("modalitavisualizza")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole table view over one connection: tab-update script, lock check, loading of
    ''' transit lines, detection of order lines to be proportioned, then toolbar, header, scroll
    ''' table and keyboard shortcuts, added to Controls in that order, which is also the order in
    ''' which they render.
    ''' </summary>
    Private Sub StampaTabella()
        ' Declared outside the Try so the Finally block can close it on every exit path, including
        ' the early exit for a locked record.
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim myScript As New HtmlGenericControl("SCRIPT")
            ' Emits the script produced by Utility.CreaScriptAggirnaTab with the two captions
            ' given here, ahead of everything else in the response.
            myScript.InnerHtml = Utility.CreaScriptAggirnaTab("Fatt Vendita", "Righe sospese Fatture Vendita", "")
            Me.Controls.Add(myScript)

            Dim RecordLock As RecordLock
            ' Requests edit mode for the customer's transit invoice; the RecordLock variable is
            ' handed to this call and then to LanciaWindowRecordBloccato when the answer is
            ' Visualizza.
            ModalitaFatturaInTransito = FunzioniFattureVendita.ImpostaModalitaFattureInTransito(CType(Request("cliefatt"), String), RecordLock, "modifica")
            If ModalitaFatturaInTransito = ModalitaScheda.Visualizza Then
                ' In view-only mode the response carries just the tab script and the lock window;
                ' Exit Sub still passes through Finally, which closes the connection.
                LanciaWindowRecordBloccato(RecordLock)
                Exit Sub
            End If

            Dim Causale As String = CType(Request("causale"), String)
            If Causale Is Nothing Then Causale = ""
            ' When NONFILTRAREPERCAUSALEVENDITA is True the causale is blanked, and that blank
            ' value is what every later kernel call of this rendering receives, here and in
            ' StampaTabella_Dati. A present but non-boolean parameter makes Boolean.Parse throw,
            ' and the whole table is skipped with only the error logged.
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then Causale = ""
            ' Transit lines for the customer and causale; this list is the reference every later
            ' step uses to tell whether a DDT or order line is already in transit.
            Dim RigheFatture As ArrayList = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(DBData, CType(Request("cliefatt"), String), Causale, True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto, "")

            ' Becomes True when any order behind the transit lines has a line whose
            ' ProporzionaValoreSuFatt converts to True. With transit lines on orders 5, 5 and 7,
            ' order 5 is read once, and if it holds such a line the scan stops before order 7 is
            ' read.
            Dim trovatoRigaDaProporzionare As Boolean = False
            If Not RigheFatture Is Nothing AndAlso RigheFatture.Count > 0 Then
                Dim listaOrdini As New ArrayList
                Dim righeOrdineProp As ArrayList = Nothing
                For Each rigaOrigine As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito In RigheFatture
                    Dim rigaFattura As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = CType(rigaOrigine, PWKernel.FunzioniFattureVendita.RigaFatturaInTransito)
                    ' listaOrdini remembers order keys already examined, so repeated transit lines
                    ' of one order cost a single query, and lines with no order (key 0 or less)
                    ' are skipped.
                    If Not listaOrdini.Contains(rigaFattura.ChiaveOrdine) AndAlso rigaFattura.ChiaveOrdine > 0 Then
                        righeOrdineProp = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBData, rigaFattura.ChiaveOrdine, "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto, 2, "", "", "", 0, 0)
                        If Not righeOrdineProp Is Nothing AndAlso righeOrdineProp.Count > 0 Then
                            For Each rigaOrdineProp As PWKernel.FunzioniOrdiniVendita.RigaOrdine In righeOrdineProp
                                If Convert.ToBoolean(rigaOrdineProp.ProporzionaValoreSuFatt) Then
                                    trovatoRigaDaProporzionare = True
                                    Exit For
                                End If
                            Next
                        End If
                        listaOrdini.Add(rigaFattura.ChiaveOrdine)
                    End If

                    ' The inner Exit For only leaves the order-line loop; this check ends the scan
                    ' over transit lines as soon as one flagged line has been found.
                    If trovatoRigaDaProporzionare Then
                        Exit For
                    End If

                Next
            End If

            ' The flag drives both the re-proportion toolbar button and the warning banner at the
            ' top of the grid body.
            StampaTabella_ToolBar(DBData, RecordLock, trovatoRigaDaProporzionare)

            StampaTabella_Intestazione(DBData)

            ' The scroll table is added to Controls before its Header and Body are assigned; both
            ' are plain Table objects returned by the helpers below, and Body is Nothing when
            ' StampaTabella_Dati failed.
            Dim ScTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScroolAreaTransito", 98, False, 0, True, True)

            Me.Controls.Add(ScTable)

            ScTable.Header = StampaTabella_HeaderRow()
            ' The body receives the transit list and the causale left after the parameter check,
            ' so its kernel lookups use the same filter as the list above.
            ScTable.Body = StampaTabella_Dati(DBData, RigheFatture, Causale, trovatoRigaDaProporzionare)

            ' Binds the Enter key to the element with client id ClientID_ButtonCerca through the
            ' keyboard manager.
            Dim ButtonList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ButtonList.EnterKey = Me.ClientID & "_ButtonCerca"
            Dim Shortcut As New ControlliGrafici.KeyboardManager(Login, ButtonList, "areatransitorigheordine")
            Me.Controls.Add(Shortcut)

            ' Explicit close on the normal path; the Finally check then finds the connection
            ' closed and does nothing.
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection after an exception or the early exit, whenever it is not
            ' already closed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the action toolbar. In the prefatture section it offers only the pro-forma button;
    ''' otherwise the create-invoice button appears when invoice management is enabled, plus a
    ''' re-proportion button when flagged order lines exist. Reload, back-to-selection and
    ''' back-to-desktop buttons are added in every case, then the view-mode caption.
    ''' </summary>
    Private Sub StampaTabella_ToolBar(ByRef DBData As OdbcConnection, ByVal RecordLock As TelnoVan.TelnoVan.RecordLock, ByVal trovatoRigaDaProporzionare As Boolean)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolareatransitorighefattura", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            ToolBar.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard

            'Verifico quale pulsante di ricerca mostrare
            Dim Tooltip As String = ""
            Dim MyUrl As String = ""
            ' Section comparison is exact and case-sensitive after trimming; any other section, an
            ' empty one included, takes the invoice branch.
            If (CType(Request("sezione"), String) & "").Trim = "prefatture" Then
                MyUrl = "app=" & ParametroScript("app")
                MyUrl += "&page=3"
                MyUrl += "&azione=trasformarighefatturaintransito"
                ' Same page 3 action as the invoice button, marked with prefattura=true.
                MyUrl += "&prefattura=true"
                GeneraUrl(MyUrl, True, True)
                If Language.ContainsKey("creaprefattura") Then Tooltip = Language.Item("creaprefattura") Else Tooltip = "creaprefattura"
                ' The script posts to page 3 and loads the answer into container2; like the
                ' invoice button it is bound to F4.
                ToolBar.AddButton("AjaxExecute('" & MyUrl & "','" & ParametroScript("container2") & "','POST')", "ButtonOffer", Tooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
            Else
                Dim GestisciFatture As Boolean
                ' Invoice management needs the GESTISCIFATTURE parameter parsed as True, the key
                ' present in ListaFunzioni, and that function value parsed as True; a True
                ' parameter with no function entry gives False. A present but empty parameter or
                ' function value makes Boolean.Parse throw, and the whole toolbar is then not
                ' added.
                If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTURE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTURE") Then
                    GestisciFatture = Boolean.Parse(ListaFunzioni("GESTISCIFATTURE") & "")
                Else
                    GestisciFatture = False
                End If
                If GestisciFatture Then
                    MyUrl = "app=" & ParametroScript("app")
                    MyUrl += "&page=3"
                    MyUrl += "&azione=trasformarighefatturaintransito"
                    GeneraUrl(MyUrl, True, True)
                    If Language.ContainsKey("creafattura") Then Tooltip = Language.Item("creafattura") Else Tooltip = "creafattura"
                    ' Page 3 actions load into container2, so the grid in container1 stays in
                    ' place until it is reloaded.
                    ToolBar.AddButton("AjaxExecute('" & MyUrl & "','" & ParametroScript("container2") & "','POST')", "ButtonAccept", Tooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)

                    ' Offered only when StampaTabella found an order line flagged for
                    ' proportioning; it uses the same F4 key as the invoice button above.
                    If trovatoRigaDaProporzionare Then
                        MyUrl = "app=" & ParametroScript("app")
                        MyUrl += "&page=3"
                        MyUrl += "&azione=riproporzionaspeseintransito"
                        GeneraUrl(MyUrl, True, True)
                        If Language.ContainsKey("riproporzionaspese") Then Tooltip = Language.Item("riproporzionaspese") Else Tooltip = "riproporzionaspese"
                        ToolBar.AddButton("AjaxExecute('" & MyUrl & "','" & ParametroScript("container2") & "','POST')", "ButtonError", Tooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
                    End If
                End If
            End If

            MyUrl = "app=" & ParametroScript("app")
            MyUrl += "&page=" & ParametroScript("page")
            MyUrl += "&azione=caricatabella"
            ' The mode is not fixed here: the literal is closed so the browser reads
            ' DropModalita's current value when the button is clicked. That is why GeneraUrl is
            ' called next with ModalitaVisualizza set to False.
            MyUrl += "&modalitavisualizza='+ $('" & Me.ClientID & "_DropModalita').value +'"

            GeneraUrl(MyUrl, True, False)

            If Language.ContainsKey("ricarica") Then Tooltip = Language.Item("ricarica") Else Tooltip = "ricarica"
            ' Reload targets container1, so the whole area, toolbar included, is rebuilt by a new
            ' caricatabella request.
            ToolBar.AddButton("AjaxExecute('" & MyUrl & "','" & ParametroScript("container1") & "','POST')", "ButtonRefresh", Tooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)


            If Language.ContainsKey("tornaaselezione") Then Tooltip = Language.Item("tornaaselezione") Else Tooltip = "tornaaselezione"
            ' Back to the selection page by full navigation, carrying customer, causale, currency
            ' and find filters in the query string.
            MyUrl = "app=" & ParametroScript("app") & "&page=2"
            GeneraUrl(MyUrl, True, False)
            ' window.location.href replaces the page, so unlike the AJAX buttons this leaves the
            ' area entirely.
            ToolBar.AddButton("window.location.href='default.aspx?" & MyUrl & "';", "ButtonDesktop", Tooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F12Key, Nothing)

            If Language.ContainsKey("tornaadesktop") Then Tooltip = Language.Item("tornaadesktop") Else Tooltip = "tornaadesktop"
            ' Desktop button: only app and page 1, with no context; it shares the ButtonDesktop
            ' style and F12 key with the button above.
            ToolBar.AddButton("window.location.href = 'default.aspx?app=" & ParametroScript("app") & "&page=1';", "ButtonDesktop", Tooltip, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F12Key, Nothing)

            ' The caption is attached before the toolbar is added to Controls.
            StampaTabella_ToolBar_Caption(ToolBar)

            Me.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the caption on the right of the toolbar: a label and the DropModalita list of view
    ''' modes, whose change event reloads container1 with the chosen mode exactly as the reload
    ''' button does.
    ''' </summary>
    Private Sub StampaTabella_ToolBar_Caption(ByRef ToolBar As ControlliGrafici.ToolBar)
        Try
            Dim MyTable As New Table
            MyTable.Width = Unit.Percentage(100)

            Dim MyRow As New TableRow
            Dim MyCell As New TableCell
            MyCell.HorizontalAlign = HorizontalAlign.Right

            Dim MyLabel As New Label
            If Language.ContainsKey("modalita") Then MyLabel.Text = Language.Item("modalita") Else MyLabel.Text = "modalita"

            MyCell.Controls.Add(MyLabel)

            Dim MyDrop As New DropDownList
            MyDrop.ID = "DropModalita"
            MyDrop.CssClass = "InputWhite"

            Dim MyItem As New ListItem
            MyItem.Value = "classica"
            If Language.ContainsKey("visualclassica") Then MyItem.Text = Language.Item("visualclassica") Else MyItem.Text = "visualclassica"
            MyDrop.Items.Add(MyItem)

            ' The detailed layout is not offered when the current action is ordinarighefattura, so
            ' that request only has the classica item.
            If CType(Request("azione"), String) <> "ordinarighefattura" Then
                MyItem = New ListItem
                MyItem.Value = "dettagliata"
                If Language.ContainsKey("visualdettagliata") Then MyItem.Text = Language.Item("visualdettagliata") Else MyItem.Text = "visualdettagliata"
                MyDrop.Items.Add(MyItem)
            End If

            ' Keeps the list in step with the mode the current table was rendered in. A requested
            ' value not among the items makes the SelectedValue setter throw; the error is logged
            ' and the toolbar then has no caption, as with dettagliata on an ordinarighefattura
            ' request.
            If (CType(Request("modalitavisualizza"), String) & "").Trim <> "" Then
                MyDrop.SelectedValue = CType(Request("modalitavisualizza"), String)
            Else
                MyDrop.SelectedValue = "classica"
            End If

            ' Same URL as the reload button, with the live drop-down value spliced in when the
            ' change event fires.
            Dim MyUrl As String = "app=" & ParametroScript("app")
            MyUrl += "&page=" & ParametroScript("page")
            MyUrl += "&azione=caricatabella"
            MyUrl += "&modalitavisualizza='+ $('" & Me.ClientID & "_DropModalita').value +'"
            GeneraUrl(MyUrl, True, False)
            ' The list reloads as soon as its value changes, with no separate confirmation.
            MyDrop.Attributes.Add("onchange", "AjaxExecute('" & MyUrl & "','" & ParametroScript("container1") & "','POST')")
            MyCell.Controls.Add(MyDrop)

            MyRow.Cells.Add(MyCell)
            MyTable.Rows.Add(MyRow)

            ToolBar.Caption = MyTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the page header: an icon cell spanning two rows, the translated title, and below it the
    ''' customer, causale and currency block built by StampaTabella_Intestazione_Dati.
    ''' </summary>
    Private Sub StampaTabella_Intestazione(ByRef DBData As OdbcConnection)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim MyRow As New TableRow
            Dim MyCell As New TableCell

            MyCell.Width = Unit.Pixel(60)
            MyCell.RowSpan = 2

            Dim MyDiv As New HtmlGenericControl("DIV")
            MyDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            MyCell.Controls.Add(MyDiv)
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneareatransitorighefattura") Then MyCell.Text = Language.Item("intestazioneareatransitorighefattura") Else MyCell.Text = "intestazioneareatransitorighefattura"
            MyRow.Cells.Add(MyCell)

            Tabella.Rows.Add(MyRow)

            MyRow = New TableRow
            MyCell = New TableCell

            MyCell.Controls.Add(StampaTabella_Intestazione_Dati(DBData))
            MyRow.Cells.Add(MyCell)

            Tabella.Rows.Add(MyRow)

            Me.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a two-row table describing the current keys: customer code and name, then causale,
    ''' currency and an empty filler. Codes from the request are HTML-encoded and followed by
    ''' descriptions fetched by Utility.GetCodeValue from an_enti, an_causaliven and an_nazioni.
    ''' </summary>
    Private Function StampaTabella_Intestazione_Dati(ByRef DBData As OdbcConnection) As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim MyRow As New TableRow
            Dim MyCell As New TableCell

            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(10)
            ' Caption cells take 10 percent and the second row's values 20 each plus a 40 percent
            ' filler, which adds up to 100; the customer value spans the four right-hand cells.
            If Language.ContainsKey("cliente") Then MyCell.Text = Language.Item("cliente") Else MyCell.Text = "cliente"
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.ColumnSpan = 4
            ' Appending an empty string turns a Nothing lookup result into text, so an unknown
            ' customer shows its code followed by a dash.
            MyCell.Text &= HttpUtility.HtmlEncode(CType(Request("cliefatt"), String)) & " - " & Utility.GetCodeValue(DBData, "an_enti", CType(Request("cliefatt"), String), "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
            MyRow.Cells.Add(MyCell)

            Tabella.Rows.Add(MyRow)

            MyRow = New TableRow
            MyCell = New TableCell

            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("causale") Then MyCell.Text = Language.Item("causale") Else MyCell.Text = "causale"
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(20)
            MyCell.Text += HttpUtility.HtmlEncode(CType(Request("causale"), String)) & " - " & Utility.GetCodeValue(DBData, "an_causaliven", CType(Request("causale"), String), "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("valuta") Then MyCell.Text = Language.Item("valuta") Else MyCell.Text = "valuta"
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(20)
            ' Currency is looked up by CODICEVALUTA in the countries table and NOMEVALUTA is
            ' shown; the boolean argument passed True to the other lookups is False here.
            MyCell.Text += HttpUtility.HtmlEncode(CType(Request("valuta"), String)) & " - " & Utility.GetCodeValue(DBData, "an_nazioni", CType(Request("valuta"), String), "CODICEVALUTA", "NOMEVALUTA", False, Nothing, "", -1).ToString
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(40)
            MyCell.Text = ""
            MyRow.Cells.Add(MyCell)

            Tabella.Rows.Add(MyRow)

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the column header that the scroll table keeps above the body. Widths add up to 100
    ''' percent: product 41, order 14, delivery date 6, weight 6, quantity 8, UM 2, price 6,
    ''' discounts 6, amount 6, VAT 3 and an empty 2. With product photos on, a 6 percent photo
    ''' column is added and the product column shrinks to 35, keeping the total at 100.
    ''' </summary>
    Private Function StampaTabella_HeaderRow() As Table
        Try
            Dim Tabella As New Table
            Dim MyRow As TableRow
            Dim MyCell As TableHeaderCell

            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            Tabella.CssClass = "TableGenerica"

            'Carico l'intestazione
            MyRow = New TableRow
            MyRow.CssClass = "HeaderRow"

            'imposto visualizzazione immagine
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                MyCell = New TableHeaderCell
                MyCell.Width = Unit.Percentage(6)
                MyRow.Cells.Add(MyCell)
            End If

            'Prodotto
            MyCell = New TableHeaderCell
            ' The 41 and 35 widths are repeated in every row builder; changing one means changing
            ' them all so body and header columns stay aligned.
            Dim textWidth As Integer = 41
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                textWidth -= 6
            End If
            MyCell.Width = Unit.Percentage(textWidth)
            If Language.ContainsKey("articolo") Then MyCell.Text = Language.Item("articolo") Else MyCell.Text = "articolo"
            MyRow.Cells.Add(MyCell)

            'Ordine
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(14)
            If Language.ContainsKey("ordine") Then MyCell.Text = Language.Item("ordine") Else MyCell.Text = "ordine"
            MyRow.Cells.Add(MyCell)

            'Data di consegna
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(6)
            ' Short fixed caption, with the translated name given as a hover title instead.
            MyCell.Text = "Dt.Con"
            If Language.ContainsKey("dataconsegna") Then MyCell.Attributes.Add("title", Language.Item("dataconsegna")) Else MyCell.Attributes.Add("title", "dataconsegna")
            MyRow.Cells.Add(MyCell)


            'Peso'
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("peso") Then MyCell.Text = Language.Item("peso") Else MyCell.Text = "peso"
            MyRow.Cells.Add(MyCell)

            'Qta'
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(8)
            If Language.ContainsKey("quantita") Then MyCell.Text = Language.Item("quantita") Else MyCell.Text = "quantita"
            MyRow.Cells.Add(MyCell)

            'UM'
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(2)
            MyRow.Cells.Add(MyCell)

            'Prezzo'
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("prezzo") Then MyCell.Text = Language.Item("prezzo") Else MyCell.Text = "prezzo"
            MyRow.Cells.Add(MyCell)

            'Sconti'
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("sconti") Then MyCell.Text = Language.Item("sconti") Else MyCell.Text = "sconti"
            MyRow.Cells.Add(MyCell)

            'Importo'
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("totale") Then MyCell.Text = Language.Item("totale") Else MyCell.Text = "totale"
            MyRow.Cells.Add(MyCell)

            'Iva'
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(3)
            MyCell.Text = "Iva"
            MyRow.Cells.Add(MyCell)

            'Colonna vuota'
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(2)
            MyRow.Cells.Add(MyCell)

            Tabella.Rows.Add(MyRow)

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid body in three passes: warning banners, then one section per DDT not fully
    ''' invoiced, then order lines not fully invoiced. The last parameter arrives as a String; the
    ''' Boolean passed by StampaTabella becomes True or False text and CType turns it back. Any
    ''' exception, including the one thrown for a missing DDT header, discards the whole body and
    ''' returns Nothing.
    ''' </summary>
    Private Function StampaTabella_Dati(ByRef DBdata As OdbcConnection, ByVal RigheFatturaInTransito As ArrayList, ByVal Causale As String, ByVal trovatoRigaDaProporzionare As String) As Table
        Try
            Dim Tabella As New Table
            Tabella.ID = "TableRighe"
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            Dim MyRow As TableRow = Nothing
            Dim MyCell As TableCell = Nothing

            ' Description caches shared by all rows of this request, keyed by product code and by
            ' expense-item code, so each code is looked up once however many rows use it.
            Dim HashProd As New Hashtable
            Dim HashVociSpesa As New Hashtable

            ' Collects DDT lines rendered as not yet in transit; the order pass checks it to skip
            ' order lines already visible through a DDT.
            Dim listaOrdini As New ArrayList
            ' When present, the proportioning banner is the first row of the body.
            If CType(trovatoRigaDaProporzionare, Boolean) Then
                MyRow = New TableRow
                MyRow.CssClass = "OrangeRow"
                MyCell = New TableCell
                ' Banner span: 12 cells, the number a full data row has, plus one for the photo
                ' column and one more when VISUALIZZACAMPOMAGAZZINO is on.
                Dim colSpan As Integer = 12
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then colSpan += 1
                If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then colSpan += 1
                MyCell.ColumnSpan = colSpan
                MyCell.CssClass = "BoldRedCell"
                ' The translated text is wrapped in line breaks; the fallback key is shown without
                ' them.
                If Language.ContainsKey("presenzarighedaproporzionare") Then MyCell.Text = "<BR>" + Language.Item("presenzarighedaproporzionare") + "<BR><BR>" Else MyCell.Text = "presenzarighedaproporzionare"
                MyRow.Cells.Add(MyCell)
                Tabella.Rows.Add(MyRow)
            End If

            'righe in transito raggruppate per ddt
            Dim RigheFatturaTransitoDDT As New ArrayList
            ' chiaviDDTNonEvase gathers, without duplicates, the keys of DDTs not fully invoiced
            ' plus the DDT key of each transit line. The transit lines are scanned inside the loop
            ' over the kernel's keys, so they contribute only when that list is not empty, and a
            ' transit line with no DDT adds its own ChiaveDDT value as well.
            Dim chiaviDDTNonEvase As New ArrayList
            Dim arrayChiaviDdt As ArrayList = FunzioniDDTVendita.RecuperaChiaviDDTNonEvaseCompletamenteNiU(DBdata, CType(Request("cliefatt"), String), Causale, "", TelnoVan.TelnoVan.BooleanFilter.Tutti, 0, 0, "", Nothing, Nothing, "", 0, 0, False, 0D, Nothing, Nothing)

            For Each chiaveDdt As Integer In arrayChiaviDdt
                If Not chiaviDDTNonEvase.Contains(chiaveDdt) Then
                    chiaviDDTNonEvase.Add(chiaveDdt)
                End If

                For Each rigaTransitoOrigine As Object In RigheFatturaInTransito
                    Dim riga As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = CType(rigaTransitoOrigine, PWKernel.FunzioniFattureVendita.RigaFatturaInTransito)
                    If Not chiaviDDTNonEvase.Contains(riga.ChiaveDDT) Then
                        chiaviDDTNonEvase.Add(riga.ChiaveDDT)
                    End If
                    ' RigheFatturaTransitoDDT collects the distinct ChiaveOrdine values of the
                    ' transit lines, used by the banner check below.
                    If Not RigheFatturaTransitoDDT.Contains(riga.ChiaveOrdine) Then RigheFatturaTransitoDDT.Add(riga.ChiaveOrdine)
                Next
            Next

            ' Ascending sort, so DDT sections appear in key order regardless of where each key
            ' came from.
            chiaviDDTNonEvase.Sort()

            'cerco righe raggruppate per ordine doppioni
            Dim sonoPresentiRigheCollegateAdOrdini As Boolean = False
            ' Shows one warning banner when any of those orders still has an expense or discount
            ' line not completely invoiced; both loops stop at the first such line, so the banner
            ' appears at most once.
            For Each chiaveOrdine As Integer In RigheFatturaTransitoDDT
                Dim righeOrdine As ArrayList = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBdata, chiaveOrdine, "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto, "", "", "", "", 0, 0)
                For Each rigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine In righeOrdine
                    Dim rigaOrdineTemp As PWKernel.FunzioniOrdiniVendita.RigaOrdine = rigaOrdine
                    If (rigaOrdineTemp.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VocediSpesa OrElse rigaOrdineTemp.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto) AndAlso rigaOrdineTemp.AvanzamentoFatturazione <> PWKernel.FunzioniOrdiniVendita.Avanzamento.Completamente Then
                        sonoPresentiRigheCollegateAdOrdini = True
                        MyRow = New TableRow
                        MyRow.CssClass = "OrangeRow"
                        MyCell = New TableCell
                        Dim colSpan As Integer = 12
                        If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then colSpan += 1
                        If ListaParametri.ContainsKey("VISUALIZZACAMPOMAGAZZINO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZACAMPOMAGAZZINO")) Then colSpan += 1
                        MyCell.ColumnSpan = colSpan
                        MyCell.CssClass = "BoldRedCell"
                        If Language.ContainsKey("presenzarighesolovalorecollegate") Then MyCell.Text = "<BR>" + Language.Item("presenzarighesolovalorecollegate") + "<BR><BR>" Else MyCell.Text = "presenzarighesolovalorecollegate"
                        MyRow.Cells.Add(MyCell)
                        Tabella.Rows.Add(MyRow)
                    End If
                    If sonoPresentiRigheCollegateAdOrdini Then
                        Exit For
                    End If
                Next
                If sonoPresentiRigheCollegateAdOrdini Then
                    Exit For
                End If
            Next

            ' Promotion caches filled by RecuperaCampagnaPromozionale: details by promotion key
            ' and campaign headers by campaign key, shared by the DDT and order passes.
            Dim HashDettagliPromo As New Hashtable
            Dim HashTestataPromo As New Hashtable

            'processo le ddt 
            If chiaviDDTNonEvase.Count > 0 Then
                MyRow = New TableRow
                MyRow.CssClass = "BlueTitle"
                MyCell = New TableCell
                Dim colSpan As Integer = 12
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then colSpan += 1
                MyCell.ColumnSpan = colSpan
                If Language.ContainsKey("ddtnonfatturate") Then MyCell.Text = Language.Item("ddtnonfatturate") Else MyCell.Text = "ddtnonfatturate"
                MyRow.Cells.Add(MyCell)
                Tabella.Rows.Add(MyRow)
                ' Reset per DDT, so each DDT prints its header row at most once, and only when one
                ' of its lines passes the filters.
                Dim stampaTestata As Boolean = True
                Dim righeDdt As ArrayList = Nothing
                For Each DDT As Integer In chiaviDDTNonEvase
                    stampaTestata = True
                    ' All lines of the DDT are loaded; the progress and filter checks below decide
                    ' which of them appear.
                    righeDdt = FunzioniDDTVendita.RecuperaRigheDDTVendita(DBdata, DDT, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto, "", 0, "")
                    For Each rigaddt As PWKernel.FunzioniDDTVendita.RigaDDT In righeDdt
                        Dim riga As PWKernel.FunzioniDDTVendita.RigaDDT = rigaddt
                        'gestione dell'id per il raggruppamento degli ordini
                        If riga.AvanzamentoFatturazione = PWKernel.FunzioniDDTVendita.Avanzamento.Niente Then
                            ' dare stays True when no transit line points at this DDT line. When
                            ' one matches on both DDT key and DDT-line key, dare becomes False and
                            ' rigaTrovata holds that transit line, which is rendered in place of
                            ' the DDT line.
                            Dim dare As Boolean = True
                            Dim rigaTrovata As New PWKernel.FunzioniFattureVendita.RigaFatturaInTransito
                            For Each rigaTransitoOrigine As Object In RigheFatturaInTransito
                                Dim rigatra As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = CType(rigaTransitoOrigine, PWKernel.FunzioniFattureVendita.RigaFatturaInTransito)
                                If rigatra.ChiaveDDT = DDT Then
                                    If rigatra.ChiaveRigaDDT = riga.Chiave Then
                                        rigaTrovata = rigatra
                                        dare = False
                                        Exit For
                                    End If
                                End If
                            Next
                            ' Optional filters from the request, each ignored when empty: cercaddt
                            ' must equal the DDT key, cercaordine the order key, cercaprodotto the
                            ' product code. With only cercaddt set, every open line of that DDT
                            ' passes and lines of other DDTs are hidden.
                            Dim operazioneFiltro As Boolean
                            If (CType(Request("cercaddt"), String) & "" = "") OrElse ((CType(Request("cercaddt"), String) & "") = riga.ChiaveDDT) Then
                                If (CType(Request("cercaordine"), String) & "" = "") OrElse ((CType(Request("cercaordine"), String) & "") = riga.ChiaveOrdine) Then
                                    If CType(Request("cercaprodotto"), String) & "" <> "" Then
                                        operazioneFiltro = ((CType(Request("cercaprodotto"), String) & "") = riga.Prodotto)
                                    Else
                                        operazioneFiltro = True
                                    End If
                                Else
                                    operazioneFiltro = False
                                End If
                            Else
                                operazioneFiltro = False
                            End If

                            If operazioneFiltro Then
                                'processo testata ddt
                                If stampaTestata Then
                                    Dim testataDdt As PWKernel.FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBdata, riga.ChiaveDDT)
                                    If testataDdt.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataDDTVendita")
                                    End If

                                    ' dare of this first matching line is passed as Disabilitata
                                    ' and decides the header's button: True gives the
                                    ' add-all-lines button, False the delete button for this DDT's
                                    ' transit lines.
                                    StampaTabella_Dati_DDT(DBdata, Tabella, testataDdt, dare, righeDdt, RigheFatturaInTransito)
                                    stampaTestata = False
                                End If

                                ' A line not yet in transit is shown as a gray DDT row and
                                ' remembered in listaOrdini; a line already in transit is shown as
                                ' a white transit row with its action menu.
                                If dare Then
                                    Dim objCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, HashDettagliPromo, HashTestataPromo, riga.Promozione)
                                    StampaTabella_Dati_RigaDDT(DBdata, Tabella, riga, objCampagna, HashProd)
                                    listaOrdini.Add(riga)
                                Else
                                    Dim objCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, HashDettagliPromo, HashTestataPromo, rigaTrovata.Promozione)

                                    ' The transit line's own promotion key, not the DDT line's,
                                    ' selects the campaign shown on this row.
                                    StampaTabella_Dati_RigaFatturaInTransito(DBdata, Tabella, rigaTrovata, objCampagna, HashProd, HashVociSpesa)
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' Keys of orders not fully invoiced for the same customer and causale. They are
            ' deduplicated and sorted below and then used as order keys, although the loop
            ' variables are named after DDTs.
            Dim arrayChiaviOrdini As ArrayList = FunzioniOrdiniVendita.RecuperaChiaviOrdiniNonFatturatiCompletamenteNiU(DBdata, CType(Request("cliefatt"), String), Causale, 0, 0, "", "")


            Dim chiaviDDT As New ArrayList
            For Each chiaveDDT As Integer In arrayChiaviOrdini
                If Not chiaviDDT.Contains(chiaveDDT) Then chiaviDDT.Add(chiaveDDT)
            Next
            chiaviDDT.Sort()

            'processo gli ordini 
            If chiaviDDT.Count > 0 Then
                Dim stampaTestata As Boolean
                Dim righeOrdine As ArrayList = Nothing
                For Each DDT As Integer In chiaviDDT
                    stampaTestata = True
                    ' Order lines are requested with cercaprodotto as the second argument; the DDT
                    ' and order filters of the DDT pass play no part here.
                    righeOrdine = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBdata, DDT, CType(Request("cercaprodotto"), String) & "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto, "", "", "", "", 0, 0)
                    For Each rigaddt As PWKernel.FunzioniOrdiniVendita.RigaOrdine In righeOrdine
                        Dim riga As PWKernel.FunzioniOrdiniVendita.RigaOrdine = rigaddt
                        ' Only order lines not completely invoiced and neither Normale nor
                        ' Commento reach this pass, so descriptive, expense and discount lines of
                        ' orders are listed here, while goods lines appear through their DDTs.
                        If Not riga.AvanzamentoFatturazione = PWKernel.FunzioniOrdiniVendita.Avanzamento.Completamente Then
                            If Not riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                                If Not riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                                    Dim dare As Boolean = True
                                    ' A transit line pointing at this order line replaces it. It
                                    ' is drawn here only when it has no DDT (ChiaveDDT 0 or less),
                                    ' since a DDT-linked one was already drawn in the DDT section;
                                    ' in both cases the order line itself is not drawn.
                                    For Each rigaTransitoOrigine As Object In RigheFatturaInTransito
                                        Dim rigatra As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = CType(rigaTransitoOrigine, PWKernel.FunzioniFattureVendita.RigaFatturaInTransito)
                                        If riga.Chiave = rigatra.ChiaveRigaOrdine Then
                                            If rigatra.ChiaveDDT <= 0 Then
                                                Dim objCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, HashDettagliPromo, HashTestataPromo, rigatra.Promozione)
                                                StampaTabella_Dati_RigaFatturaInTransito(DBdata, Tabella, rigatra, objCampagna, HashProd, HashVociSpesa)
                                            End If
                                            dare = False
                                            Exit For
                                        End If
                                    Next
                                    ' An order line already listed as a pending DDT line is
                                    ' skipped too, matching on the DDT line's ChiaveRigaOrdine.
                                    If dare Then
                                        For Each elem As PWKernel.FunzioniDDTVendita.RigaDDT In listaOrdini
                                            If riga.Chiave = elem.ChiaveRigaOrdine Then
                                                dare = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If dare Then
                                        'processo testata ordine
                                        If stampaTestata Then
                                            stampaTestata = False
                                            MyRow = New TableRow
                                            MyRow.CssClass = "BlueTitle"
                                            MyCell = New TableCell
                                            Dim colSpan As Integer = 12
                                            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then colSpan += 1
                                            MyCell.ColumnSpan = colSpan
                                            If Language.ContainsKey("ordininonfatturati") Then MyCell.Text = Language.Item("ordininonfatturati") Else MyCell.Text = "ordininonfatturati"
                                            MyRow.Cells.Add(MyCell)
                                            Tabella.Rows.Add(MyRow)
                                        End If
                                        Dim objCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, HashDettagliPromo, HashTestataPromo, riga.Promozione)
                                        StampaTabella_Dati_RigaOrdine(DBdata, Tabella, riga, objCampagna, HashProd, HashVociSpesa)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns the campaign header for a promotion detail key, caching both levels in the
    ''' hashtables passed in. With lines on promotions 12, 12 and 15 of campaign 3, details 12 and
    ''' 15 are each read once and campaign 3 once. A key of 0 or less returns a new empty campaign;
    ''' a missing detail or campaign throws with the key in the message, is logged, and Nothing is
    ''' returned.
    ''' </summary>
    Private Function RecuperaCampagnaPromozionale(ByRef DBData As OdbcConnection, ByRef HashDettagliPromo As Hashtable, ByRef HashCampagnePromozionali As Hashtable, ByVal Promozione As Integer) As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale
        Try
            ' A local helper instance is created on each call; only the hashtables carry data from
            ' one call to the next.
            Dim objFunzioniCampagnePromozionali As New PWKernel.FunzioniCampagnePromozionali(Login)
            Dim objTestataCampagnaNuovo As New PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale
            Dim objDettaglioCampagna As New PWKernel.FunzioniCampagnePromozionali.DettaglioCampagna
            If Promozione > 0 Then
                'Recupera dettaglio campagna
                If HashDettagliPromo.Contains(Promozione) Then
                    objDettaglioCampagna = CType(HashDettagliPromo(Promozione), PWKernel.FunzioniCampagnePromozionali.DettaglioCampagna)
                Else
                    objDettaglioCampagna = objFunzioniCampagnePromozionali.RecuperaDettaglioCampagna(DBData, Promozione)
                    If objDettaglioCampagna.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaDettaglioCampagna_" & CStr(Promozione))
                    End If
                    ' Only successful lookups are cached, so a key that failed is looked up again
                    ' by the next line that uses it.
                    Call HashDettagliPromo.Add(Promozione, objDettaglioCampagna)
                End If

                'Campagna 
                If HashCampagnePromozionali.Contains(objDettaglioCampagna.ChiaveCampagna) Then
                    objTestataCampagnaNuovo = CType(HashCampagnePromozionali(objDettaglioCampagna.ChiaveCampagna), PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale)
                Else
                    objTestataCampagnaNuovo = objFunzioniCampagnePromozionali.RecuperaCampagnaPromozionale(DBData, objDettaglioCampagna.ChiaveCampagna, False)
                    If objTestataCampagnaNuovo.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaCampagnaPromozionale_" & CStr(objDettaglioCampagna.ChiaveCampagna))
                    End If
                    Call HashCampagnePromozionali.Add(objDettaglioCampagna.ChiaveCampagna, objTestataCampagnaNuovo)
                End If
            End If
            Return objTestataCampagnaNuovo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks page 3 to show who holds the lock, posting into container2. The holder's user code is
    ''' encrypted with Utility.SessionCryptData keyed on the session id and then URL-encoded so it
    ''' can travel as a query value.
    ''' </summary>
    Private Sub LanciaWindowRecordBloccato(ByVal RecordLock As RecordLock)
        Try
            'Chiamo la pagina che mi informa del record bloccato
            Dim MyScript As New HtmlGenericControl("SCRIPT")
            Dim MyUrl As String = "app=" & ParametroScript("app")
            MyUrl += "&page=3"
            MyUrl += "&azione=informazionirecordlock"
            MyUrl += "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RecordLock.UserCode & ""))
            MyUrl += "&provenienza=areatransito"
            GeneraUrl(MyUrl, True, True)
            MyScript.InnerHtml = "AjaxExecute('" & MyUrl & "','" & ParametroScript("container2") & "','POST');"

            Me.Controls.Add(MyScript)
        Catch ex As Exception
            ' Logged with the fixed name PWNET, like Page_Load.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the orange header row of one DDT section: a caption cell spanning 11 columns, 12 with
    ''' photos, plus one action cell, together matching a full data row. The caption lists original
    ''' recipient, DDT number and date, causale, warehouse and payment terms, with a button that
    ''' opens the DDT card in another tab; the action cell depends on Disabilitata.
    ''' </summary>
    Private Sub StampaTabella_Dati_DDT(ByRef DBdata As OdbcConnection, ByRef Table As Table, ByVal DDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita, ByVal Disabilitata As Boolean, ByVal RigheDDT As ArrayList, ByVal RigheFatturaInTransito As ArrayList)
        Try
            'Testata di una nuova sezione
            Dim MyRow As New TableRow
            MyRow.CssClass = "OrangeRow"
            Dim MyCell As New TableCell
            Dim ColSpan As Integer = 11
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then ColSpan += 1
            MyCell.ColumnSpan = ColSpan

            'Creo la label principale
            Dim MyLabel As New Label
            MyLabel.CssClass = "BoldBlueCell"

            If Language.ContainsKey("cliesped") Then MyLabel.Text = Language.Item("cliesped") Else MyLabel.Text = "cliesped"
            ' Values in the caption are wrapped in black font tags, while the captions around them
            ' keep the label's BoldBlueCell style.
            MyLabel.Text += " <font color=#000>"

            Dim strappoggio As String
            'sottostringa prima label
            strappoggio = DDT.IntestatarioOriginale & " - " & (Utility.GetCodeValue(DBdata, "an_enti", DDT.IntestatarioOriginale, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").Trim
            ' The recipient text is cut to 20 characters plus two dots: C0001 - Example Trading
            ' Ltd, 27 characters long, becomes C0001 - Example Trad.. and the rest is dropped.
            If strappoggio.Length > 20 Then
                strappoggio = strappoggio.Substring(0, 20) & ".."
            End If
            MyLabel.Text += strappoggio
            MyLabel.Text += " </font>"

            If Language.ContainsKey("numddt") Then MyLabel.Text += Language.Item("numddt") Else MyLabel.Text += "numddt"
            MyLabel.Text += " <font color=#000>"
            MyLabel.Text += DDT.NumeroDDT
            MyLabel.Text += " </font>"
            If Language.ContainsKey("dataddt") Then MyLabel.Text += Language.Item("dataddt") Else MyLabel.Text += "dataddt"
            MyLabel.Text += " <font color=#000>"
            ' DataDDT is read as an eight-digit yyyyMMdd value and shown as dd/MM/yyyy; a value
            ' not in that form throws and the header row is not added.
            MyLabel.Text += Date.ParseExact(DDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            MyLabel.Text += " </font>"
            If Language.ContainsKey("causale") Then MyLabel.Text += Language.Item("causale") Else MyLabel.Text += "causale"
            MyLabel.Text += " <font color=#000>"
            MyLabel.Text &= Utility.GetCodeValue(DBdata, "an_causaliven", DDT.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            MyLabel.Text += " </font>"
            If Language.ContainsKey("magazzino") Then MyLabel.Text += Language.Item("magazzino") Else MyLabel.Text += "magazzino"
            MyLabel.Text += " <font color=#000>"
            MyLabel.Text &= DDT.Magazzino & " - " & Utility.GetCodeValue(DBdata, "an_magazzini", DDT.Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            MyLabel.Text += " </font>"
            If Language.ContainsKey("modpagamento") Then MyLabel.Text += Language.Item("modpagamento") Else MyLabel.Text += "modpagamento"
            MyLabel.Text += " <font color=#000>"
            MyLabel.Text &= Utility.GetCodeValue(DBdata, "an_modpag", DDT.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            MyLabel.Text += " </font>"
            MyCell.Controls.Add(MyLabel)

            Dim MyButton As New HtmlInputButton
            MyButton.Attributes.Add("class", "ButtonInfo")
            If Language.ContainsKey("apriddt") Then MyButton.Attributes.Add("title", Language.Item("apriddt")) Else MyButton.Attributes.Add("title", "apriddt")
            ' Opens page 6 of the DDT application in view mode through
            ' Utility.CreaScriptCambioTab.
            MyButton.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneDDTVendita&page=6&chiaveddt=" & DDT.Chiave & "&modalitascheda=visualizza", ""))
            MyCell.Controls.Add(MyButton)
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.HorizontalAlign = HorizontalAlign.Right

            'inserisco tutte le righe al suo interno solo se la testata è abbinata
            If Disabilitata Then
                Dim strChiaviRighe As String = ""
                Dim trovatoErrore As Boolean = True
                For Each rigaOri As Object In RigheDDT
                    Dim riga As PWKernel.FunzioniDDTVendita.RigaDDT = CType(rigaOri, PWKernel.FunzioniDDTVendita.RigaDDT)
                    If riga.AvanzamentoFatturazione = PWKernel.FunzioniDDTVendita.Avanzamento.Niente Then
                        strChiaviRighe += riga.Chiave & ","
                    End If
                Next
                ' The add button is offered only when the trimmed request currency equals the DDT
                ' currency exactly; otherwise an error icon is shown and the cell's title explains
                ' the mismatch.
                If (CType(Request("valuta"), String) & "").Trim = DDT.Valuta Then
                    Dim MyInput As New HtmlInputButton
                    MyInput.ID = "Button_" & DDT.Chiave
                    Dim MyUrl As String = "app=" & ParametroScript("app")
                    MyUrl += "&page=3"
                    MyUrl += "&azione=inseriscirigheintransito"
                    ' Drops the trailing comma: 101,102, becomes 101,102. With no open lines the
                    ' list stays empty and chiavirigheddt is sent blank.
                    If strChiaviRighe.EndsWith(",") Then
                        strChiaviRighe = strChiaviRighe.Remove(strChiaviRighe.Length - 1, 1)
                    End If
                    MyUrl += "&chiavirigheddt=" & strChiaviRighe
                    ' confermato=true is sent with the key list to the page 3 insertion action.
                    MyUrl += "&confermato=true"
                    GeneraUrl(MyUrl, True, True)
                    MyInput.Attributes.Add("onclick", "AjaxExecute('" & MyUrl & "','" & ParametroScript("container2") & "','POST');")
                    MyInput.Attributes.Add("class", "ButtonAdd")
                    MyCell.Controls.Add(MyInput)
                Else
                    Dim MyInput As New HtmlInputButton
                    MyInput.Attributes.Add("class", "ButtonError")
                    MyCell.Controls.Add(MyInput)

                    If Language.ContainsKey("at_valutaddt") Then
                        MyCell.Attributes.Add("title", Language.Item("at_valutaddt"))
                    Else
                        MyCell.Attributes.Add("title", "Attenzione!!! Valuta DDT differente")
                    End If
                End If
            Else


                ' Otherwise the first visible line is already in transit: offer a button that
                ' removes from transit every transit line carrying this DDT key.
                Dim MyInput As New HtmlInputButton
                MyInput.ID = "Button_" & DDT.Chiave
                Dim MyUrl As String = "app=" & ParametroScript("app")
                MyUrl += "&page=3"
                MyUrl += "&azione=eliminarighefatturaintransito"
                Dim strChiaviRighe As String = ""
                ' Keys of the transit lines, not of the DDT lines, are sent, joined with commas in
                ' the same way as above.
                For Each rigaOri As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito In RigheFatturaInTransito
                    Dim riga As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = rigaOri
                    If riga.ChiaveDDT = DDT.Chiave Then strChiaviRighe += riga.Chiave & ","
                Next
                If strChiaviRighe.EndsWith(",") Then strChiaviRighe = strChiaviRighe.Remove(strChiaviRighe.Length - 1, 1)
                MyUrl += "&chiavirighefatturavendita=" & strChiaviRighe
                GeneraUrl(MyUrl, True, True)
                MyInput.Attributes.Add("onclick", "AjaxExecute('" & MyUrl & "','" & ParametroScript("container2") & "','POST');")
                MyInput.Attributes.Add("class", "ButtonDelete")
                MyCell.Controls.Add(MyInput)
            End If
            MyRow.Cells.Add(MyCell)

            Table.Rows.Add(MyRow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a gray row for a DDT line not yet in transit, with no action menu. Descriptive lines
    ''' get a compact layout; every other type shows delivery date, weight, UM, quantity, promotion
    ''' icon, price, discounts, computed amount and VAT code. In dettagliata mode the line's notes
    ''' follow as extra rows.
    ''' </summary>
    Private Sub StampaTabella_Dati_RigaDDT(ByRef DBdata As OdbcConnection, ByRef Table As Table, ByVal RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT, ByVal ObjCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale, ByVal HashProd As Hashtable)
        Try
            Dim MyRow As New TableRow
            MyRow.CssClass = "GrayRow"

            'Imposto visualizzazione immagine
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                ' The photo cell goes first, before the description, matching the optional first
                ' header column.
                InserisciImmagine(DBdata, MyRow, RigaDDT.Prodotto)
            End If

            'Creo la cella
            Dim MyCell As New TableCell
            If truncateDesc Then
                MyCell.CssClass = "textTruncate"
            End If
            'Prodotto
            Dim textWidth As Integer = 41
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                textWidth -= 6
            End If
            MyCell.Width = Unit.Percentage(textWidth)

            ' Kit lines start with the kit code and the product text is appended after it, giving
            ' for example (Kit K1)P100 - Bolt.
            If RigaDDT.DistintaBase <> "" Then
                MyCell.Text = "(Kit " & RigaDDT.DistintaBase & ")"
            End If


            If RigaDDT.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                ' Descriptions of normal lines come from the shared HashProd cache, filled on
                ' first use from an_prod.
                If Not HashProd.ContainsKey(RigaDDT.Prodotto) Then HashProd.Add(RigaDDT.Prodotto, Utility.GetCodeValue(DBdata, "an_prod", RigaDDT.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                MyCell.Text &= RigaDDT.Prodotto & " - " & HashProd(RigaDDT.Prodotto)
            Else
                MyCell.Text += RigaDDT.DescrizioneProdotto
            End If
            ' The full text is repeated as a tooltip so it stays readable when textTruncate cuts
            ' the cell.
            MyCell.ToolTip = MyCell.Text
            MyRow.Cells.Add(MyCell)

            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(14)
            MyCell.CssClass = "textTruncate LinkCell"

            Dim rigaOrdine As New PWKernel.FunzioniOrdiniVendita.RigaOrdine

            ' Order lines are fetched one by one here, without a cache, for each DDT line linked
            ' to an order; double-clicking the cell opens the order card in another tab.
            If RigaDDT.ChiaveRigaOrdine > 0 Then
                rigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, RigaDDT.ChiaveRigaOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto)
                MyCell.Text = "<font class='BlueCell'>" & "N." & "</font>" & rigaOrdine.NumeroOrdine & " <font class='BlueCell'>" & "dt." & "</font> " & Date.ParseExact(rigaOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                MyCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & rigaOrdine.ChiaveOrdine & "&modalitascheda=visualizza", ""))
            End If
            MyRow.Cells.Add(MyCell)

            ' Descriptive layout: one cell spanning date and weight, UM, quantity, icon, and one
            ' cell spanning price, discounts, amount and VAT, so with the trailing empty cell the
            ' row still totals 12 cells.
            If RigaDDT.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                'Note
                MyCell = New TableCell
                MyCell.ColumnSpan = 2
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)
                'Um 
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaDDT.UnitaMisura
                MyRow.Cells.Add(MyCell)
                'Quantita
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                ' Descriptive DDT lines show a quantity only when it is above 0.
                If RigaDDT.Quantita > 0 Then MyCell.Text = RigaDDT.Quantita.ToString("N" & NumeroDecimaliQuantita)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)
                'Imposto Icona
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                'Imposto l'icona promo sulla riga dell'ordine
                If RigaDDT.Promozione > 0 AndAlso RigaDDT.Omaggio Then
                    Dim MyString As String = ""
                    If Language.ContainsKey("omaggiopromozione") Then MyString = Language.Item("omaggiopromozione") Else MyString = "omaggiopromozione"
                    ' ObjCampagna is read only for lines with a promotion. If
                    ' RecuperaCampagnaPromozionale failed it is Nothing, reading Descrizione
                    ' throws, and this method's catch drops the row.
                    MyString += ": " & ObjCampagna.Descrizione

                    Dim mydiv As New HtmlGenericControl("div")
                    mydiv.Attributes.Add("class", "ButtonRegaloPromo")
                    mydiv.Attributes.Add("title", MyString)
                    MyCell.Controls.Add(mydiv)
                Else
                    If RigaDDT.Promozione > 0 Then
                        Dim MyString As String = ""
                        If Language.ContainsKey("promozione") Then MyString = Language.Item("promozione") Else MyString = "promozione"
                        MyString += ": " & ObjCampagna.Descrizione

                        Dim mydiv As New HtmlGenericControl("div")
                        mydiv.Attributes.Add("class", "ButtonPromo")
                        mydiv.Attributes.Add("title", MyString)
                        MyCell.Controls.Add(mydiv)
                    Else
                        If RigaDDT.Omaggio Then
                            Dim MyString As String = ""
                            If Language.ContainsKey("omaggio") Then MyString = Language.Item("omaggio") Else MyString = "omaggio"

                            Dim mydiv As New HtmlGenericControl("div")
                            mydiv.Attributes.Add("class", "ButtonRegalo")
                            mydiv.Attributes.Add("title", MyString)
                            MyCell.Controls.Add(mydiv)
                        End If
                    End If
                End If

                MyRow.Cells.Add(MyCell)
                'Prezzo
                MyCell = New TableCell
                MyCell.ColumnSpan = 4
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)
            Else
                'Data consegna
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                ' Utility.IsDate guards ParseExact, so a missing or invalid requested delivery
                ' date gives an empty cell instead of an error.
                If Utility.IsDate(RigaDDT.DataConsegnaRichiesta) Then
                    MyCell.Text = Date.ParseExact(RigaDDT.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    MyCell.Text = ""
                End If
                MyRow.Cells.Add(MyCell)

                'Peso
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = "KG" & " " & RigaDDT.Peso.ToString("N" & NumeroDecimaliQuantita)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Um
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaDDT.UnitaMisura
                MyRow.Cells.Add(MyCell)

                'Quantita
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = RigaDDT.Quantita.ToString("N" & NumeroDecimaliQuantita)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Imposto Icona
                MyCell = New TableCell
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyCell.Width = Unit.Percentage(2)

                'Imposto l'icona promo sulla riga dell'ordine
                If RigaDDT.Promozione > 0 AndAlso RigaDDT.Omaggio Then
                    Dim MyString As String = ""
                    If Language.ContainsKey("omaggiopromozione") Then MyString = Language.Item("omaggiopromozione") Else MyString = "omaggiopromozione"
                    MyString += ": " & ObjCampagna.Descrizione

                    Dim mydiv As New HtmlGenericControl("div")
                    mydiv.Attributes.Add("class", "ButtonRegaloPromo")
                    mydiv.Attributes.Add("title", MyString)
                    MyCell.Controls.Add(mydiv)
                Else
                    If RigaDDT.Promozione > 0 Then
                        Dim MyString As String = ""
                        If Language.ContainsKey("promozione") Then MyString = Language.Item("promozione") Else MyString = "promozione"
                        MyString += ": " & ObjCampagna.Descrizione

                        Dim mydiv As New HtmlGenericControl("div")
                        mydiv.Attributes.Add("class", "ButtonPromo")
                        mydiv.Attributes.Add("title", MyString)
                        MyCell.Controls.Add(mydiv)
                    Else
                        If RigaDDT.Omaggio Then
                            Dim MyString As String = ""
                            If Language.ContainsKey("omaggio") Then MyString = Language.Item("omaggio") Else MyString = "omaggio"

                            Dim mydiv As New HtmlGenericControl("div")
                            mydiv.Attributes.Add("class", "ButtonRegalo")
                            mydiv.Attributes.Add("title", MyString)
                            MyCell.Controls.Add(mydiv)
                        End If
                    End If
                End If

                MyRow.Cells.Add(MyCell)

                'Prezzo
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                ' Price uses the values count and the amount below uses the totals count, so the
                ' two can show different decimals.
                MyCell.Text = RigaDDT.Prezzo.ToString("N" & NumeroDecimaliValori)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Sconti

                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                Dim myLabel As New Label
                myLabel.Text = ""
                ' Only the first three discounts are printed, and only positive ones, joined with
                ' plus signs: 10 and 5 give 10.00+5.00 with two discount decimals. If the first is
                ' 0 and the second 5, the text starts with +5.00.
                If RigaDDT.Sconto1 > 0 Then
                    myLabel.Text += RigaDDT.Sconto1.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaDDT.Sconto2 > 0 Then
                    myLabel.Text += "+" & RigaDDT.Sconto2.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaDDT.Sconto3 > 0 Then
                    myLabel.Text += "+" & RigaDDT.Sconto3.ToString("N" & NumeroDecimaliSconti)
                End If
                MyCell.Controls.Add(myLabel)
                ' A non-zero value in discounts 4 to 9 or in ScontoNC is signalled only by a
                ' percentage icon, without its value.
                If RigaDDT.Sconto4 <> 0 OrElse _
                        RigaDDT.Sconto5 <> 0 OrElse _
                        RigaDDT.Sconto6 <> 0 OrElse _
                        RigaDDT.Sconto7 <> 0 OrElse _
                        RigaDDT.Sconto8 <> 0 OrElse _
                        RigaDDT.Sconto9 <> 0 OrElse _
                        RigaDDT.ScontoNC <> 0 Then
                    Dim MyInput As New HtmlInputButton
                    MyInput.Attributes.Add("class", "ButtonPercentage")
                    MyCell.Controls.Add(MyInput)
                End If
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Importo
                Dim Totale As Decimal = 0
                ' Amount is quantity times price, then each non-zero discount 1 to 9 is taken off
                ' the running total in order. Quantity 10 at price 20 gives 200; a 10 percent
                ' first discount gives 180; a 5 percent second discount gives 171. ScontoNC does
                ' not enter the amount.
                Totale = Decimal.Parse(RigaDDT.Quantita * RigaDDT.Prezzo)
                If RigaDDT.Sconto1 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto1)
                End If
                If RigaDDT.Sconto2 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto2)
                End If
                If RigaDDT.Sconto3 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto3)
                End If
                If RigaDDT.Sconto4 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto4)
                End If
                If RigaDDT.Sconto5 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto5)
                End If
                If RigaDDT.Sconto6 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto6)
                End If
                If RigaDDT.Sconto7 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto7)
                End If
                If RigaDDT.Sconto8 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto8)
                End If
                If RigaDDT.Sconto9 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaDDT.Sconto9)
                End If

                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                ' A gift amount is gray whatever its value; otherwise negative amounts are red and
                ' zero amounts gray.
                If RigaDDT.Omaggio Then
                    MyCell.CssClass = "GrayCell"
                Else
                    If Totale < 0 Then
                        MyCell.CssClass = "RedCell"
                    ElseIf Totale = 0 Then
                        MyCell.CssClass = "GrayCell"
                    End If
                End If
                MyCell.Text = Totale.ToString("N" & NumeroDecimaliTotali)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Iva
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(3)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaDDT.CodiceIva
                MyRow.Cells.Add(MyCell)

            End If

            'colonna vuota'
            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(2)
            MyRow.Cells.Add(MyCell)

            Table.Rows.Add(MyRow)

            ' The notes rows are added right after the line's own row, so they sit directly under
            ' it in the grid.
            If CType(Request("modalitavisualizza"), String) = "dettagliata" Then
                StampaTabella_Dati_RigaDDT_RigaDettagliata(Table, RigaDDT)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a white row for a line already in transit, with a cascade menu whose items depend on
    ''' the line: modify, modify description, unlink promotion, delete, and lot picking view. When
    ''' selling units are on and differ from the base UM, a second row with selling UM, quantity and
    ''' price follows, and the description and action cells span both rows.
    ''' </summary>
    Private Sub StampaTabella_Dati_RigaFatturaInTransito(ByRef DBdata As OdbcConnection, ByRef Table As Table, ByVal RigaFatturaInTransito As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito, ByVal ObjCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale, ByVal HashProd As Hashtable, ByVal HashVociSpesa As Hashtable)
        Try
            Dim MyInput As HtmlInputButton
            Dim MyRow As New TableRow
            MyRow.CssClass = "WhiteRow"

            ''imposto visualizzazione immagine
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                InserisciImmagine(DBdata, MyRow, RigaFatturaInTransito.Prodotto)
            End If

            'Creo la cella
            Dim MyCell As New TableCell
            If truncateDesc Then
                MyCell.CssClass = "textTruncate"
            End If
            ' UTILIZZAUMVENDITA must be present, non-blank and True, and only normal lines whose
            ' UnitaMisura differs from UMVendita, say PZ against CF, get the two-row layout. The
            ' same test is repeated for the action cell and for the extra row and must stay
            ' identical so the spans and the extra row match.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA"))) Then
                If RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                    If RigaFatturaInTransito.UnitaMisura <> RigaFatturaInTransito.UMVendita Then
                        MyCell.RowSpan = 2
                    End If
                End If
            End If

            'Prodotto
            Dim colWidth As Integer = 41
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                colWidth -= 6
            End If
            MyCell.Width = Unit.Percentage(colWidth)


            ' Description by line type: normal lines and expense items show code plus a cached
            ' description, descriptive, comment and discount lines their own text; any other type
            ' shows only the kit label, if it has one.
            If RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                If Not HashProd.ContainsKey(RigaFatturaInTransito.Prodotto) Then HashProd.Add(RigaFatturaInTransito.Prodotto, Utility.GetCodeValue(DBdata, "an_prod", RigaFatturaInTransito.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                MyCell.Text = RigaFatturaInTransito.Prodotto & " - " & HashProd(RigaFatturaInTransito.Prodotto)
            ElseIf RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                MyCell.Text = RigaFatturaInTransito.DescrizioneProdotto
            ElseIf RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VocediSpesa Then
                If Not HashVociSpesa.ContainsKey(RigaFatturaInTransito.Prodotto) Then HashVociSpesa.Add(RigaFatturaInTransito.Prodotto, Utility.GetCodeValue(DBdata, "an_vocidispesa", RigaFatturaInTransito.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                MyCell.Text = RigaFatturaInTransito.Prodotto & " - " & HashVociSpesa(RigaFatturaInTransito.Prodotto)
            ElseIf RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                MyCell.Text = RigaFatturaInTransito.DescrizioneProdotto
            ElseIf RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto Then
                MyCell.Text = RigaFatturaInTransito.DescrizioneProdotto
            Else
                If RigaFatturaInTransito.DistintaBase <> "" Then
                    MyCell.Text = "(Kit " & RigaFatturaInTransito.DistintaBase & ")"
                End If
            End If
            MyCell.ToolTip = MyCell.Text
            MyRow.Cells.Add(MyCell)


            'Ordine
            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(14)
            Dim rigaOrdine As New PWKernel.FunzioniOrdiniVendita.RigaOrdine
            ' Only lines tied to an order show the order number and date and get the link class
            ' and the double-click action.
            If RigaFatturaInTransito.ChiaveRigaOrdine > 0 Then
                MyCell.CssClass = "textTruncate LinkCell"
                rigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, RigaFatturaInTransito.ChiaveRigaOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.TestoCompleto)
                MyCell.Text = "<font class='BlueCell'>" & "N." & "</font>" & rigaOrdine.NumeroOrdine & " <font class='BlueCell'>" & "dt." & "</font> " & Date.ParseExact(rigaOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                MyCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & rigaOrdine.ChiaveOrdine & "&modalitascheda=visualizza", ""))
            End If
            MyRow.Cells.Add(MyCell)

            Dim myString As String = ""
            ' Descriptive layout, as in the DDT row, except that the UM also appears only when the
            ' quantity is above 0.
            If RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                'Note 
                MyCell = New TableCell
                MyCell.ColumnSpan = 2
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)
                'Um 
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                If RigaFatturaInTransito.Quantita > 0 Then MyCell.Text = RigaFatturaInTransito.UnitaMisura
                MyRow.Cells.Add(MyCell)
                'Quantita
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                If RigaFatturaInTransito.Quantita > 0 Then MyCell.Text = RigaFatturaInTransito.Quantita.ToString("N" & NumeroDecimaliQuantita)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)
                'Imposto Icona
                MyCell = New TableCell
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyCell.Width = Unit.Percentage(2)
                'Imposto l'icona promo sulla riga dell'ordine
                If RigaFatturaInTransito.Promozione > 0 AndAlso RigaFatturaInTransito.Omaggio Then
                    myString = ""
                    If Language.ContainsKey("omaggiopromozione") Then myString = Language.Item("omaggiopromozione") Else myString = "omaggiopromozione"
                    myString += ": " & ObjCampagna.Descrizione

                    Dim mydiv As New HtmlGenericControl("div")
                    mydiv.Attributes.Add("class", "ButtonRegaloPromo")
                    mydiv.Attributes.Add("title", myString)
                    MyCell.Controls.Add(mydiv)
                Else
                    If RigaFatturaInTransito.Promozione > 0 Then
                        myString = ""
                        If Language.ContainsKey("promozione") Then myString = Language.Item("promozione") Else myString = "promozione"
                        myString += ": " & ObjCampagna.Descrizione

                        Dim mydiv As New HtmlGenericControl("div")
                        mydiv.Attributes.Add("class", "ButtonPromo")
                        mydiv.Attributes.Add("title", myString)
                        MyCell.Controls.Add(mydiv)
                    Else
                        If RigaFatturaInTransito.Omaggio Then
                            myString = ""
                            If Language.ContainsKey("omaggio") Then myString = Language.Item("omaggio") Else myString = "omaggio"

                            Dim mydiv As New HtmlGenericControl("div")
                            mydiv.Attributes.Add("class", "ButtonRegalo")
                            mydiv.Attributes.Add("title", myString)
                            MyCell.Controls.Add(mydiv)
                        End If
                    End If
                End If
                MyRow.Cells.Add(MyCell)

                'Prezzo
                MyCell = New TableCell
                MyCell.ColumnSpan = 4
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)

            ElseIf RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VocediSpesa OrElse RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto Then

                'Data consegna
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)

                'Peso
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = ""
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Um
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)

                'Quantita
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = ""
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Imposto Icona
                MyCell = New TableCell
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyCell.Width = Unit.Percentage(2)
                'Imposto l'icona promo sulla riga dell'ordine
                If RigaFatturaInTransito.Promozione > 0 AndAlso RigaFatturaInTransito.Omaggio Then
                    myString = ""
                    If Language.ContainsKey("omaggiopromozione") Then myString = Language.Item("omaggiopromozione") Else myString = "omaggiopromozione"
                    myString += ": " & ObjCampagna.Descrizione

                    Dim mydiv As New HtmlGenericControl("div")
                    mydiv.Attributes.Add("class", "ButtonRegaloPromo")
                    mydiv.Attributes.Add("title", myString)
                    MyCell.Controls.Add(mydiv)
                Else
                    If RigaFatturaInTransito.Promozione > 0 Then
                        myString = ""
                        If Language.ContainsKey("promozione") Then myString = Language.Item("promozione") Else myString = "promozione"
                        myString += ": " & ObjCampagna.Descrizione

                        Dim mydiv As New HtmlGenericControl("div")
                        mydiv.Attributes.Add("class", "ButtonPromo")
                        mydiv.Attributes.Add("title", myString)
                        MyCell.Controls.Add(mydiv)
                    Else
                        If RigaFatturaInTransito.Omaggio Then
                            myString = ""
                            If Language.ContainsKey("omaggio") Then myString = Language.Item("omaggio") Else myString = "omaggio"

                            Dim mydiv As New HtmlGenericControl("div")
                            mydiv.Attributes.Add("class", "ButtonRegalo")
                            mydiv.Attributes.Add("title", myString)
                            MyCell.Controls.Add(mydiv)
                        End If
                    End If
                End If
                MyRow.Cells.Add(MyCell)

                'Prezzo
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = RigaFatturaInTransito.Prezzo.ToString("N" & NumeroDecimaliValori)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Sconti
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                Dim myLabel As New Label
                myLabel.Text = ""
                If RigaFatturaInTransito.Sconto1 > 0 Then
                    myLabel.Text += RigaFatturaInTransito.Sconto1.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaFatturaInTransito.Sconto2 > 0 Then
                    myLabel.Text += "+" & RigaFatturaInTransito.Sconto2.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaFatturaInTransito.Sconto3 > 0 Then
                    myLabel.Text += "+" & RigaFatturaInTransito.Sconto3.ToString("N" & NumeroDecimaliSconti)
                End If
                MyCell.Controls.Add(myLabel)
                If RigaFatturaInTransito.Sconto4 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto5 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto6 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto7 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto8 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto9 <> 0 OrElse _
                        RigaFatturaInTransito.ScontoNC <> 0 Then
                    MyInput = New HtmlInputButton
                    MyInput.Attributes.Add("class", "ButtonPercentage")
                    MyCell.Controls.Add(MyInput)
                End If
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Importo
                Dim Totale As Decimal = Decimal.Parse(RigaFatturaInTransito.Prezzo)
                ' Starting from the price, discounts apply in cascade: a price of 50 with a 10
                ' percent first discount gives 45, and a further 10 percent second discount gives
                ' 40.50.
                If RigaFatturaInTransito.Sconto1 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto1)
                End If
                If RigaFatturaInTransito.Sconto2 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto2)
                End If
                If RigaFatturaInTransito.Sconto3 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto3)
                End If
                If RigaFatturaInTransito.Sconto4 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto4)
                End If
                If RigaFatturaInTransito.Sconto5 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto5)
                End If
                If RigaFatturaInTransito.Sconto6 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto6)
                End If
                If RigaFatturaInTransito.Sconto7 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto7)
                End If
                If RigaFatturaInTransito.Sconto8 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto8)
                End If
                If RigaFatturaInTransito.Sconto9 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto9)
                End If

                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                If RigaFatturaInTransito.Omaggio Then
                    MyCell.CssClass = "GrayCell"
                Else
                    If Totale < 0 Then
                        MyCell.CssClass = "RedCell"
                    ElseIf Totale = 0 Then
                        MyCell.CssClass = "GrayCell"
                    End If
                End If
                MyCell.Text = Totale.ToString("N" & NumeroDecimaliTotali)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Iva
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(3)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaFatturaInTransito.CodiceIva
                MyRow.Cells.Add(MyCell)

            Else
                'Data consegna
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                If Utility.IsDate(RigaFatturaInTransito.DataConsegnaRichiesta) Then
                    MyCell.Text = Date.ParseExact(RigaFatturaInTransito.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    MyCell.Text = ""
                End If
                MyRow.Cells.Add(MyCell)

                'Peso
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                ' Weight comes from the transit line as stored, with the unit after the number,
                ' whereas the DDT row puts KG first.
                MyCell.Text = RigaFatturaInTransito.Peso.ToString("N" & NumeroDecimaliQuantita) & " " & "KG"
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Um
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaFatturaInTransito.UnitaMisura
                MyRow.Cells.Add(MyCell)

                'Quantita
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = RigaFatturaInTransito.Quantita.ToString("N" & NumeroDecimaliQuantita)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Imposto Icona
                MyCell = New TableCell
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyCell.Width = Unit.Percentage(2)
                'Imposto l'icona promo sulla riga dell'ordine
                If RigaFatturaInTransito.Promozione > 0 AndAlso RigaFatturaInTransito.Omaggio Then
                    myString = ""
                    If Language.ContainsKey("omaggiopromozione") Then myString = Language.Item("omaggiopromozione") Else myString = "omaggiopromozione"
                    myString += ": " & ObjCampagna.Descrizione

                    Dim mydiv As New HtmlGenericControl("div")
                    mydiv.Attributes.Add("class", "ButtonRegaloPromo")
                    mydiv.Attributes.Add("title", myString)
                    MyCell.Controls.Add(mydiv)
                Else
                    If RigaFatturaInTransito.Promozione > 0 Then
                        myString = ""
                        If Language.ContainsKey("promozione") Then myString = Language.Item("promozione") Else myString = "promozione"
                        myString += ": " & ObjCampagna.Descrizione

                        Dim mydiv As New HtmlGenericControl("div")
                        mydiv.Attributes.Add("class", "ButtonPromo")
                        mydiv.Attributes.Add("title", myString)
                        MyCell.Controls.Add(mydiv)
                    Else
                        If RigaFatturaInTransito.Omaggio Then
                            myString = ""
                            If Language.ContainsKey("omaggio") Then myString = Language.Item("omaggio") Else myString = "omaggio"

                            Dim mydiv As New HtmlGenericControl("div")
                            mydiv.Attributes.Add("class", "ButtonRegalo")
                            mydiv.Attributes.Add("title", myString)
                            MyCell.Controls.Add(mydiv)
                        End If
                    End If
                End If
                MyRow.Cells.Add(MyCell)

                'Prezzo
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = RigaFatturaInTransito.Prezzo.ToString("N" & NumeroDecimaliValori)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Sconti
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                Dim myLabel As New Label
                myLabel.Text = ""
                If RigaFatturaInTransito.Sconto1 > 0 Then
                    myLabel.Text += RigaFatturaInTransito.Sconto1.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaFatturaInTransito.Sconto2 > 0 Then
                    myLabel.Text += "+" & RigaFatturaInTransito.Sconto2.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaFatturaInTransito.Sconto3 > 0 Then
                    myLabel.Text += "+" & RigaFatturaInTransito.Sconto3.ToString("N" & NumeroDecimaliSconti)
                End If
                MyCell.Controls.Add(myLabel)
                If RigaFatturaInTransito.Sconto4 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto5 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto6 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto7 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto8 <> 0 OrElse _
                        RigaFatturaInTransito.Sconto9 <> 0 OrElse _
                        RigaFatturaInTransito.ScontoNC <> 0 Then
                    MyInput = New HtmlInputButton
                    MyInput.Attributes.Add("class", "ButtonPercentage")
                    MyCell.Controls.Add(MyInput)
                End If
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Importo
                Dim Totale As Decimal = 0
                ' Normal lines: quantity times price, then the same cascade of discounts 1 to 9 as
                ' for DDT lines.
                Totale = Decimal.Parse(RigaFatturaInTransito.Quantita * RigaFatturaInTransito.Prezzo)
                If RigaFatturaInTransito.Sconto1 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto1)
                End If
                If RigaFatturaInTransito.Sconto2 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto2)
                End If
                If RigaFatturaInTransito.Sconto3 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto3)
                End If
                If RigaFatturaInTransito.Sconto4 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto4)
                End If
                If RigaFatturaInTransito.Sconto5 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto5)
                End If
                If RigaFatturaInTransito.Sconto6 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto6)
                End If
                If RigaFatturaInTransito.Sconto7 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto7)
                End If
                If RigaFatturaInTransito.Sconto8 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto8)
                End If
                If RigaFatturaInTransito.Sconto9 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaFatturaInTransito.Sconto9)
                End If

                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                If RigaFatturaInTransito.Omaggio Then
                    MyCell.CssClass = "GrayCell"
                Else
                    If Totale < 0 Then
                        MyCell.CssClass = "RedCell"
                    ElseIf Totale = 0 Then
                        MyCell.CssClass = "GrayCell"
                    End If
                End If
                MyCell.Text = Totale.ToString("N" & NumeroDecimaliTotali)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Iva
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(3)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaFatturaInTransito.CodiceIva
                MyRow.Cells.Add(MyCell)

            End If

            'Cella azioni
            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(2)
            ' The action cell spans the selling-UM row too, under the same condition as the
            ' description cell.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA"))) Then
                If RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                    If RigaFatturaInTransito.UnitaMisura <> RigaFatturaInTransito.UMVendita Then
                        MyCell.RowSpan = 2
                    End If
                End If
            End If
            MyCell.HorizontalAlign = HorizontalAlign.Center
            MyInput = New HtmlInputButton
            MyInput.Attributes.Add("class", "ButtonDownload")
            ' Button and menu ids carry the transit line key, so each row's menu is distinct on
            ' the page.
            MyInput.ID = "ButtonMenu_" & RigaFatturaInTransito.Chiave
            myString = ""
            If Language.ContainsKey("azioni") Then myString = Language.Item("azioni") Else myString = "azioni"
            Dim MyMenu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & RigaFatturaInTransito.Chiave, Me.ClientID, True, False, myString)
            ' Line editing is offered only when ProporzionaValoreSuFatt is 0.
            If RigaFatturaInTransito.ProporzionaValoreSuFatt = 0 Then
                Dim Url As String = "app=" & ParametroScript("app")
                Url += "&page=3"
                Url += "&azione=modificarigaintransito"
                Url += "&tiporiga=" & RigaFatturaInTransito.TipoRiga
                Url += "&chiaveriga=" & RigaFatturaInTransito.Chiave
                GeneraUrl(Url, True, True)
                If Language.ContainsKey("modificariga") Then myString = Language.Item("modificariga") Else myString = "modificariga"
                ' AjaxExecute posts to page 3 and the edit form is loaded into container2.
                MyMenu.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonModify", myString, ControlliGrafici.CascadeMenu.Direzione.Destra)
            End If
            ' Description editing is hidden only when NOMODDESCPROD is present, non-empty and
            ' parses as True. Missing or empty makes the left side True and stops evaluation;
            ' False shows the item; a present value that is not a boolean makes Boolean.Parse
            ' throw and the row is lost.
            If Not (ListaParametri.ContainsKey("NOMODDESCPROD") AndAlso ListaParametri.Item("NOMODDESCPROD") <> "") OrElse Not Boolean.Parse(ListaParametri.Item("NOMODDESCPROD")) Then
                Dim Url As String = "app=" & ParametroScript("app")
                Url += "&page=3"
                Url += "&azione=modificadescrizionerigaintransito"
                Url += "&tiporiga=" & RigaFatturaInTransito.TipoRiga
                Url += "&chiaveriga=" & RigaFatturaInTransito.Chiave
                GeneraUrl(Url, True, True)
                If Language.ContainsKey("modificadescrizione") Then myString = Language.Item("modificadescrizione") Else myString = "modificadescrizione"
                MyMenu.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonModify", myString, ControlliGrafici.CascadeMenu.Direzione.Destra)
            End If

            ' Unlinking a promotion is offered only for lines with a promotion that did not come
            ' from a DDT line. Line and promotion keys are spliced in with encodeURIComponent like
            ' the document keys.
            If RigaFatturaInTransito.Promozione <> 0 AndAlso RigaFatturaInTransito.ChiaveRigaDDT = 0 Then
                Dim Url As String = "app=" & ParametroScript("app")
                Url += "&page=3"
                Url += "&azione=slegapromozionerigaintransito"
                Url += "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(CType(RigaFatturaInTransito.Chiave, String) & "", MatchType.Generico) & "')+'"
                Url += "&chiavedettagliopromozione='+ encodeURIComponent('" & Utility.ValidateString(CType(RigaFatturaInTransito.Promozione, String) & "", MatchType.Generico) & "')+'"
                GeneraUrl(Url, True, True)
                If Language.ContainsKey("slegapromozione") Then myString = Language.Item("slegapromozione") Else myString = "slegapromozione"
                MyMenu.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonUncheck", myString, ControlliGrafici.CascadeMenu.Direzione.Destra)
            End If

            ' Single-line delete only for lines without a DDT; DDT lines leave transit together
            ' through the delete button on their DDT header.
            If RigaFatturaInTransito.ChiaveDDT = 0 Then
                Dim Url As String = "app=" & ParametroScript("app")
                Url += "&page=3"
                Url += "&azione=eliminarighefatturaintransito"
                Url += "&chiavirighefatturavendita=" & RigaFatturaInTransito.Chiave
                GeneraUrl(Url, True, True)
                If Language.ContainsKey("eliminariga") Then myString = Language.Item("eliminariga") Else myString = "eliminariga"
                MyMenu.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonDelete", myString, ControlliGrafici.CascadeMenu.Direzione.Destra)
            End If

            If RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                ' For products with traceability, a read-only lot picking view of the
                ' quality-control application is offered, with destination type D and the line's
                ' ChiaveRigaDDT as destination key. This check runs one product query per normal
                ' transit line.
                If FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, RigaFatturaInTransito.Prodotto).Tracciabilita Then
                    Dim Url As String = "app=GestioneControlloQualita"
                    Url += "&page=3"
                    Url += "&azione=gestioneprelievo"
                    Url += "&tipodestinazione=D"
                    Url += "&chiavedestinazione=" & RigaFatturaInTransito.ChiaveRigaDDT
                    Url += "&aggiornachiusura=false"
                    Url += "&opzione=sololettura"
                    GeneraUrl(Url, True, True)
                    If Language.ContainsKey("gestioneprelievolotti") Then myString = Language.Item("gestioneprelievolotti") Else myString = "gestioneprelievolotti"
                    MyMenu.AddButton("AjaxExecute('" & Url & "','" & ParametroScript("container2") & "','POST');", "ButtonPackageDown", myString, ControlliGrafici.CascadeMenu.Direzione.Destra)
                End If
            End If

            MyCell.Controls.Add(MyInput)
            ' The menu is added to the user control itself, not to the cell, and attached to the
            ' button so a left click opens it to the right.
            Me.Controls.Add(MyMenu)
            MyMenu.LinkToControl(MyInput, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
            MyRow.Cells.Add(MyCell)

            Table.Rows.Add(MyRow)

            ' The selling-UM row must be added immediately after the main row, since the main
            ' row's spanned cells reach down into it.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA"))) Then
                If RigaFatturaInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                    If RigaFatturaInTransito.UnitaMisura <> RigaFatturaInTransito.UMVendita Then
                        StampaTabellaRighe_RigheDati_UMVendita(DBdata, Table, RigaFatturaInTransito)
                    End If
                End If
            End If

            If CType(Request("modalitavisualizza"), String) = "dettagliata" Then
                StampaTabella_Dati_RigaFatturaInTransito_RigaDettagliata(Table, RigaFatturaInTransito)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Second row for a line sold in a different unit: selling UM, selling quantity and selling
    ''' price, with every other cell a non-breaking space. The row is marked NoHover alongside
    ''' WhiteRow.
    ''' </summary>
    Private Sub StampaTabellaRighe_RigheDati_UMVendita(ByRef DBData As OdbcConnection, ByRef Table As Table, ByVal Riga As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito)
        Try
            Dim myRow As New TableRow
            myRow.CssClass = "WhiteRow NoHover"

            'Cella Vuota
            Dim MyCell As New TableCell
            MyCell.Text = "&nbsp;"
            myRow.Cells.Add(MyCell)


            'Cella Vuota
            MyCell = New TableCell
            MyCell.Text = "&nbsp;"
            myRow.Cells.Add(MyCell)

            'Cella Vuota
            MyCell = New TableCell
            MyCell.Text = "&nbsp;"
            myRow.Cells.Add(MyCell)

            'Cella Vuota
            MyCell = New TableCell
            MyCell.Text = "&nbsp;"
            myRow.Cells.Add(MyCell)

            'UM 
            MyCell = New TableCell
            MyCell.HorizontalAlign = HorizontalAlign.Center
            MyCell.Text = Riga.UMVendita
            myRow.Cells.Add(MyCell)

            'Qta 
            MyCell = New TableCell
            MyCell.HorizontalAlign = HorizontalAlign.Right
            ' QuantitaVendita and PrezzoVendita go through Decimal.Parse, so VB converts each
            ' value to text first and then parses that text back.
            MyCell.Text = Decimal.Parse(Riga.QuantitaVendita).ToString("N" & NumeroDecimaliQuantita)
            myRow.Cells.Add(MyCell)

            'Cella Vuota
            MyCell = New TableCell
            MyCell.Text = "&nbsp;"
            myRow.Cells.Add(MyCell)

            'Prezzo
            MyCell = New TableCell
            MyCell.HorizontalAlign = HorizontalAlign.Right

            'Imposto il css di aiuto
            If Riga.PrezzoVendita < 0 Then
                ' Selling price coloured like amounts: red when negative, gray when zero.
                MyCell.CssClass = "RedCell"
            ElseIf Riga.PrezzoVendita = 0 Then
                MyCell.CssClass = "GrayCell"
            End If
            MyCell.Text = Decimal.Parse(Riga.PrezzoVendita).ToString("N" & NumeroDecimaliValori)
            myRow.Cells.Add(MyCell)

            'Sconti
            MyCell = New TableCell
            MyCell.Text = "&nbsp;"
            myRow.Cells.Add(MyCell)

            'Importo           
            MyCell = New TableCell
            MyCell.Text = "&nbsp;"

            myRow.Cells.Add(MyCell)

            'Iva
            MyCell = New TableCell
            MyCell.Text = "&nbsp;"
            myRow.Cells.Add(MyCell)

            'Colonna Vuota
            MyCell = New TableCell
            MyCell.Text = "&nbsp;"
            myRow.Cells.Add(MyCell)

            Table.Rows.Add(myRow)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the photo cell for a product. It starts from the placeholder image; if the product has
    ''' a FRONTE document with a file, the image is served through Fileviewer with the path
    ''' encrypted by Utility.CryptData. The file is opened from disk only to read its size, which
    ''' sets the displayed size, and double-clicking the cell opens the product card in another tab.
    ''' </summary>
    Private Sub InserisciImmagine(ByRef DBData As OdbcConnection, ByRef Row As TableRow, ByVal CodiceProdotto As String)
        Try
            Dim WidthImmagine As Integer = 50, HeightImmagine As Integer = 50
            Dim MyCell As New TableCell
            MyCell.Width = Unit.Percentage(6)
            MyCell.HorizontalAlign = HorizontalAlign.Center
            MyCell.VerticalAlign = VerticalAlign.Middle
            Dim MyPath As String = Server.MapPath("Images\Templates\ProdottiNonDisponibili.png")
            Dim MyUrl As String = Login.AliasWeb & "/Images/Templates/ProdottiNonDisponibili.png"

            Dim chiaveDocumento As Integer = FunzioniProdotti.RecuperaCodiceDocumentoImmaginePerScheda(DBData, CodiceProdotto, "FRONTE")

            ' A document key of 0 keeps the placeholder, and so does a document whose File is
            ' empty.
            If chiaveDocumento <> 0 Then
                Dim proprieta As New PWKernel.FunzioniDocumentale.DocumentProperty
                proprieta = FunzioniDocumentale.ProprietaDocumento(DBData, chiaveDocumento)
                If proprieta.File <> "" Then
                    MyUrl = "~\Fileviewer.aspx?file=" & Utility.CryptData(Login.RootPath & "\" & proprieta.File) & "&mime=" & proprieta.Mime & "&contenttype=image"
                    MyPath = Login.RootPath & "\" & proprieta.File
                End If
            End If

            ' Image.FromFile reads the file from disk; if it is missing or not an image, the
            ' exception is logged and no photo cell is added, leaving that row one cell short.
            Dim MyImage As System.Drawing.Image = System.Drawing.Image.FromFile(MyPath)
            Dim Comprimi As Boolean = False
            Dim RapportoCompressione As Double = 1

            ' Ridimensiono l'immagine tenendo conto del rapporto di compressione tra la larghezza e l'altezza
            If MyImage.Width <= WidthImmagine AndAlso MyImage.Height <= HeightImmagine Then
                ' Images that fit within 50 by 50 keep their own size; larger ones are scaled by
                ' their longer side. 200 by 100 gives ratio 4 and shows at 50 by 25; 80 by 120
                ' gives ratio 2.4 and 33 by 50; 40 by 30 stays 40 by 30.
                RapportoCompressione = 1
            Else
                If MyImage.Width >= MyImage.Height Then
                    RapportoCompressione = MyImage.Width / WidthImmagine
                Else
                    RapportoCompressione = MyImage.Height / HeightImmagine
                End If
            End If

            ' Rapporto compressione
            WidthImmagine = CInt(MyImage.Width / RapportoCompressione)
            HeightImmagine = CInt(MyImage.Height / RapportoCompressione)
            ' Disposing releases the file, which Image.FromFile keeps open while the image object
            ' is alive.
            MyImage.Dispose()

            'immagine in cella
            Dim myImm As New Web.UI.WebControls.Image
            myImm.ImageUrl = MyUrl
            myImm.Height = Unit.Pixel(HeightImmagine)
            myImm.Width = Unit.Pixel(WidthImmagine)

            MyCell.Controls.Add(myImm)

            'inserisco attributi di visualizzazione prodotto
            Dim queryString As String = "app=GestioneProdotti"
            queryString += "&page=3"
            ' The product code passes through Utility.ValidateString before going into the card's
            ' query string.
            queryString += "&codice=" + Utility.ValidateString(CodiceProdotto & "", MatchType.Generico)
            queryString += "&modalitascheda=visualizza"
            MyCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & queryString, ""))

            Row.Cells.Add(MyCell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one light-gray row per note of a DDT line: the note text spans 7 columns (8 with
    ''' photos) and a 5-column cell shows the carry-over caption, 12 or 13 cells in all, like a DDT
    ''' data row. A note whose RIPORTASUFATTURA code field is True gets R.F. after the caption and
    ''' an explanatory tooltip.
    ''' </summary>
    Private Sub StampaTabella_Dati_RigaDDT_RigaDettagliata(ByRef Table As Table, ByVal Riga As PWKernel.FunzioniDDTVendita.RigaDDT)
        Try
            Dim MyRow As TableRow = Nothing
            Dim MyCell As TableCell = Nothing
            Dim ColSpan As Integer = 12
            For Each myNota As PWKernel.FunzioniCommenti.Nota In Riga.ListaNote
                MyRow = New TableRow
                MyRow.CssClass = "LightGrayRow"

                'Imposto visualizzazione immagine
                ColSpan = 12
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then ColSpan += 1
                MyCell = New TableCell
                MyCell.ColumnSpan = ColSpan - 5
                MyCell.Text = myNota.Nota
                MyRow.Cells.Add(MyCell)

                Dim testoNota As String = ""
                Dim testoTooltip As String = ""
                ' The caption begins with the translated riportanota text and a colon even when
                ' the flag is off, so unflagged notes show just that prefix.
                testoNota += (If(Language.ContainsKey("riportanota"), Language.Item("riportanota"), "riportanota")) & ": "

                If CType(myNota.CampiCodice("RIPORTASUFATTURA"), Boolean) Then

                    testoNota += "R.F."
                    testoTooltip += If(Language.ContainsKey("riportasufattura"), Language.Item("riportasufattura"), "riportasufattura")

                End If

                MyCell = New TableCell
                MyCell.ColumnSpan = 5
                MyCell.Text = testoNota
                MyCell.ToolTip = testoTooltip
                MyRow.Cells.Add(MyCell)

                Table.Rows.Add(MyRow)
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the DDT note rows but sized to 13 columns, 14 with photos: the note cell spans 8 or
    ''' 9 and the caption cell 5. The starting value of 11 is overwritten on each pass.
    ''' </summary>
    Private Sub StampaTabella_Dati_RigaFatturaInTransito_RigaDettagliata(ByRef Table As Table, ByVal Riga As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito)
        Try
            Dim MyRow As TableRow = Nothing
            Dim MyCell As TableCell = Nothing
            Dim ColSpan As Integer = 11
            For Each myNota As PWKernel.FunzioniCommenti.Nota In Riga.ListaNote
                MyRow = New TableRow
                MyRow.CssClass = "LightGrayRow"

                'imposto visualizzazione immagine
                ColSpan = 13
                If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then ColSpan += 1
                MyCell = New TableCell
                MyCell.ColumnSpan = ColSpan - 5
                MyCell.Text = myNota.Nota
                MyRow.Cells.Add(MyCell)


                Dim testoNota As String = ""
                Dim testoTooltip As String = ""
                testoNota += (If(Language.ContainsKey("riportanota"), Language.Item("riportanota"), "riportanota")) & ": "

                If CType(myNota.CampiCodice("RIPORTASUFATTURA"), Boolean) Then

                    testoNota += "R.F."
                    testoTooltip += If(Language.ContainsKey("riportasufattura"), Language.Item("riportasufattura"), "riportasufattura")

                End If

                MyCell = New TableCell
                MyCell.ColumnSpan = 5
                MyCell.Text = testoNota
                MyCell.ToolTip = testoTooltip
                MyRow.Cells.Add(MyCell)

                Table.Rows.Add(MyRow)
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a gray row for an order line neither in transit nor listed through a DDT. The layout
    ''' follows the transit row, but weight and quantity show only what remains, and the action cell
    ''' holds a single add button unless the line is flagged for proportioning.
    ''' </summary>
    Private Sub StampaTabella_Dati_RigaOrdine(ByRef DBdata As OdbcConnection, ByRef Table As Table, ByVal RigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine, ByVal ObjCampagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale, ByVal HashProd As Hashtable, ByVal HashVociSpesa As Hashtable)
        Try
            Dim MyRow As New TableRow
            MyRow.CssClass = "GrayRow"

            Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto

            'imposto visualizzazione immagine
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                InserisciImmagine(DBdata, MyRow, RigaOrdine.Prodotto)
            End If

            'Creo la cella
            Dim MyCell As New TableCell
            If truncateDesc Then
                MyCell.CssClass = "textTruncate"
            End If
            'Prodotto
            Dim textWidth As Integer = 41
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then
                textWidth -= 6
            End If
            MyCell.Width = Unit.Percentage(textWidth)

            If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                If Not HashProd.ContainsKey(RigaOrdine.Prodotto) Then HashProd.Add(RigaOrdine.Prodotto, Utility.GetCodeValue(DBdata, "an_prod", RigaOrdine.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                MyCell.Text = RigaOrdine.Prodotto & " - " & HashProd(RigaOrdine.Prodotto)
            ElseIf RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                MyCell.Text = RigaOrdine.DescrizioneProdotto
            ElseIf RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VocediSpesa Then
                If Not HashVociSpesa.ContainsKey(RigaOrdine.Prodotto) Then HashVociSpesa.Add(RigaOrdine.Prodotto, Utility.GetCodeValue(DBdata, "an_vocidispesa", RigaOrdine.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                MyCell.Text = RigaOrdine.Prodotto & " - " & HashVociSpesa(RigaOrdine.Prodotto)
            ElseIf RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                MyCell.Text = RigaOrdine.DescrizioneProdotto
            ElseIf RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto Then
                MyCell.Text = RigaOrdine.DescrizioneProdotto
            Else
                If RigaOrdine.DistintaBase <> "" Then
                    MyCell.Text = "(Kit " & RigaOrdine.DistintaBase & ")"
                End If
            End If
            MyCell.ToolTip = MyCell.Text
            MyRow.Cells.Add(MyCell)


            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(14)
            MyCell.CssClass = "textTruncate LinkCell"
            ' Order lines always carry their order, so number, date and link are written without
            ' the key check used by the other rows.
            MyCell.Text = "<font class='BlueCell'>" & "N." & "</font>" & RigaOrdine.NumeroOrdine & " <font class='BlueCell'>" & "dt." & "</font> " & Date.ParseExact(RigaOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            MyCell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & RigaOrdine.ChiaveOrdine & "&modalitascheda=visualizza", ""))
            MyRow.Cells.Add(MyCell)


            ' The descriptive layout here uses separate empty date and weight cells rather than
            ' one spanning cell, giving the same 12 cells in all.
            If RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva Then
                'Data consegna
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)

                'Peso
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)

                'Um 
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                If RigaOrdine.Quantita > 0 Then MyCell.Text = RigaOrdine.UnitaMisura
                MyRow.Cells.Add(MyCell)
                'Quantita
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                If RigaOrdine.Quantita > 0 Then MyCell.Text = RigaOrdine.Quantita.ToString("N" & NumeroDecimaliQuantita)
                MyRow.Cells.Add(MyCell)
                'Imposto Icona
                MyCell = New TableCell
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyCell.Width = Unit.Percentage(2)

                'Imposto l'icona promo sulla riga dell'ordine
                If RigaOrdine.Promozione > 0 AndAlso RigaOrdine.Omaggio Then
                    Dim myString As String = ""
                    If Language.ContainsKey("omaggiopromozione") Then myString = Language.Item("omaggiopromozione") Else myString = "omaggiopromozione"
                    myString += ": " & ObjCampagna.Descrizione

                    Dim mydiv As New HtmlGenericControl("div")
                    mydiv.Attributes.Add("class", "ButtonRegaloPromo")
                    mydiv.Attributes.Add("title", myString)
                    MyCell.Controls.Add(mydiv)
                Else
                    If RigaOrdine.Promozione > 0 Then
                        Dim myString As String = ""
                        If Language.ContainsKey("promozione") Then myString = Language.Item("promozione") Else myString = "promozione"
                        myString += ": " & ObjCampagna.Descrizione

                        Dim mydiv As New HtmlGenericControl("div")
                        mydiv.Attributes.Add("class", "ButtonPromo")
                        mydiv.Attributes.Add("title", myString)
                        MyCell.Controls.Add(mydiv)
                    Else
                        If RigaOrdine.Omaggio Then
                            Dim myString As String = ""
                            If Language.ContainsKey("omaggio") Then myString = Language.Item("omaggio") Else myString = "omaggio"

                            Dim mydiv As New HtmlGenericControl("div")
                            mydiv.Attributes.Add("class", "ButtonRegalo")
                            mydiv.Attributes.Add("title", myString)
                            MyCell.Controls.Add(mydiv)
                        End If
                    End If
                End If
                MyRow.Cells.Add(MyCell)

                'Prezzo
                MyCell = New TableCell
                MyCell.ColumnSpan = 4
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)
            ElseIf RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VocediSpesa OrElse RigaOrdine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto Then


                'Data consegna
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)

                'Peso
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)

                'Um
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = ""
                MyRow.Cells.Add(MyCell)

                'Quantita
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = ""
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Imposto Icona
                MyCell = New TableCell
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyCell.Width = Unit.Percentage(2)
                'Imposto l'icona promo sulla riga dell'ordine
                If RigaOrdine.Promozione > 0 AndAlso RigaOrdine.Omaggio Then
                    Dim myString As String = ""
                    If Language.ContainsKey("omaggiopromozione") Then myString = Language.Item("omaggiopromozione") Else myString = "omaggiopromozione"
                    myString += ": " & ObjCampagna.Descrizione

                    Dim mydiv As New HtmlGenericControl("div")
                    mydiv.Attributes.Add("class", "ButtonRegaloPromo")
                    mydiv.Attributes.Add("title", myString)
                    MyCell.Controls.Add(mydiv)
                Else
                    If RigaOrdine.Promozione > 0 Then
                        Dim myString As String = ""
                        If Language.ContainsKey("promozione") Then myString = Language.Item("promozione") Else myString = "promozione"
                        myString += ": " & ObjCampagna.Descrizione

                        Dim mydiv As New HtmlGenericControl("div")
                        mydiv.Attributes.Add("class", "ButtonPromo")
                        mydiv.Attributes.Add("title", myString)
                        MyCell.Controls.Add(mydiv)
                    Else
                        If RigaOrdine.Omaggio Then
                            Dim myString As String = ""
                            If Language.ContainsKey("omaggio") Then myString = Language.Item("omaggio") Else myString = "omaggio"

                            Dim mydiv As New HtmlGenericControl("div")
                            mydiv.Attributes.Add("class", "ButtonRegalo")
                            mydiv.Attributes.Add("title", myString)
                            MyCell.Controls.Add(mydiv)
                        End If
                    End If
                End If
                MyRow.Cells.Add(MyCell)

                'Prezzo
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = RigaOrdine.Prezzo.ToString("N" & NumeroDecimaliValori)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Sconti
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                Dim myLabel As New Label
                myLabel.Text = ""
                If RigaOrdine.Sconto1 > 0 Then
                    myLabel.Text += RigaOrdine.Sconto1.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaOrdine.Sconto2 > 0 Then
                    myLabel.Text += "+" & RigaOrdine.Sconto2.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaOrdine.Sconto3 > 0 Then
                    myLabel.Text += "+" & RigaOrdine.Sconto3.ToString("N" & NumeroDecimaliSconti)
                End If
                MyCell.Controls.Add(myLabel)
                If RigaOrdine.Sconto4 <> 0 OrElse _
                           RigaOrdine.Sconto5 <> 0 OrElse _
                           RigaOrdine.Sconto6 <> 0 OrElse _
                           RigaOrdine.Sconto7 <> 0 OrElse _
                           RigaOrdine.Sconto8 <> 0 OrElse _
                           RigaOrdine.Sconto9 <> 0 OrElse _
                           RigaOrdine.ScontoNC <> 0 Then
                    Dim MyInput As New HtmlInputButton
                    MyInput.Attributes.Add("class", "ButtonPercentage")
                    MyCell.Controls.Add(MyInput)
                End If
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Importo
                Dim Totale As Decimal = Decimal.Parse(RigaOrdine.Prezzo)
                ' Expense and discount lines: the amount starts from the price alone and the
                ' discounts cascade on it, as for transit lines.
                If RigaOrdine.Sconto1 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto1)
                End If
                If RigaOrdine.Sconto2 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto2)
                End If
                If RigaOrdine.Sconto3 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto3)
                End If
                If RigaOrdine.Sconto4 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto4)
                End If
                If RigaOrdine.Sconto5 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto5)
                End If
                If RigaOrdine.Sconto6 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto6)
                End If
                If RigaOrdine.Sconto7 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto7)
                End If
                If RigaOrdine.Sconto8 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto8)
                End If
                If RigaOrdine.Sconto9 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto9)
                End If
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                If RigaOrdine.Omaggio Then
                    MyCell.CssClass = "GrayCell"
                Else
                    If Totale < 0 Then
                        MyCell.CssClass = "RedCell"
                    ElseIf Totale = 0 Then
                        MyCell.CssClass = "GrayCell"
                    End If
                End If
                MyCell.Text = Totale.ToString("N" & NumeroDecimaliTotali)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Iva
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(3)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaOrdine.CodiceIva
                MyRow.Cells.Add(MyCell)
            Else
                'Data consegna
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                If Utility.IsDate(RigaOrdine.DataConsegnaRichiesta) Then
                    MyCell.Text = Date.ParseExact(RigaOrdine.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    MyCell.Text = ""
                End If
                MyRow.Cells.Add(MyCell)

                'Peso
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                ' Remaining quantity is Quantita minus QuantitaAllestimento minus
                ' QuantitaBollettazione, multiplied by the product weight passed through
                ' Utility.ConversionePesoProdotti with its weight unit: 10 ordered with 3 and 2 in
                ' those fields leave 5, and a converted weight of 0.4 shows 2.00 KG. One product
                ' query is made per normal order line.
                Prodotto = FunzioniProdotti.PrelevaProdotto(DBdata, RigaOrdine.Prodotto)
                Dim valore As Decimal = Utility.ConversionePesoProdotti(DBdata, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                MyCell.Text = Decimal.Multiply((RigaOrdine.Quantita - RigaOrdine.QuantitaAllestimento - RigaOrdine.QuantitaBollettazione), valore).ToString("N" & NumeroDecimaliQuantita) + " " + "KG"
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Um
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaOrdine.UnitaMisura
                MyRow.Cells.Add(MyCell)

                'Quantita
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                ' Same remainder, 5 in the example above; the amount computed below still uses the
                ' full Quantita.
                MyCell.Text = Decimal.Subtract(
                Decimal.Subtract(RigaOrdine.Quantita, RigaOrdine.QuantitaAllestimento), RigaOrdine.QuantitaBollettazione).ToString("N" & NumeroDecimaliQuantita)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Imposto Icona
                MyCell = New TableCell
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyCell.Width = Unit.Percentage(2)

                'Imposto l'icona promo sulla riga dell'ordine
                If RigaOrdine.Promozione > 0 AndAlso RigaOrdine.Omaggio Then
                    Dim myString As String = ""
                    If Language.ContainsKey("omaggiopromozione") Then myString = Language.Item("omaggiopromozione") Else myString = "omaggiopromozione"
                    myString += ": " & ObjCampagna.Descrizione

                    Dim mydiv As New HtmlGenericControl("div")
                    mydiv.Attributes.Add("class", "ButtonRegaloPromo")
                    mydiv.Attributes.Add("title", myString)
                    MyCell.Controls.Add(mydiv)
                Else
                    If RigaOrdine.Promozione > 0 Then
                        Dim myString As String = ""
                        If Language.ContainsKey("promozione") Then myString = Language.Item("promozione") Else myString = "promozione"
                        myString += ": " & ObjCampagna.Descrizione

                        Dim mydiv As New HtmlGenericControl("div")
                        mydiv.Attributes.Add("class", "ButtonPromo")
                        mydiv.Attributes.Add("title", myString)
                        MyCell.Controls.Add(mydiv)
                    Else
                        If RigaOrdine.Omaggio Then
                            Dim myString As String = ""
                            If Language.ContainsKey("omaggio") Then myString = Language.Item("omaggio") Else myString = "omaggio"

                            Dim mydiv As New HtmlGenericControl("div")
                            mydiv.Attributes.Add("class", "ButtonRegalo")
                            mydiv.Attributes.Add("title", myString)
                            MyCell.Controls.Add(mydiv)
                        End If
                    End If
                End If
                MyRow.Cells.Add(MyCell)

                'Prezzo
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                MyCell.Text = RigaOrdine.Prezzo.ToString("N" & NumeroDecimaliValori)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Sconti
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                Dim myLabel As New Label
                myLabel.Text = ""
                If RigaOrdine.Sconto1 > 0 Then
                    myLabel.Text += RigaOrdine.Sconto1.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaOrdine.Sconto2 > 0 Then
                    myLabel.Text += "+" & RigaOrdine.Sconto2.ToString("N" & NumeroDecimaliSconti)
                End If
                If RigaOrdine.Sconto3 > 0 Then
                    myLabel.Text += "+" & RigaOrdine.Sconto3.ToString("N" & NumeroDecimaliSconti)
                End If
                MyCell.Controls.Add(myLabel)
                If RigaOrdine.Sconto4 <> 0 OrElse _
                           RigaOrdine.Sconto5 <> 0 OrElse _
                           RigaOrdine.Sconto6 <> 0 OrElse _
                           RigaOrdine.Sconto7 <> 0 OrElse _
                           RigaOrdine.Sconto8 <> 0 OrElse _
                           RigaOrdine.Sconto9 <> 0 OrElse _
                           RigaOrdine.ScontoNC <> 0 Then
                    Dim MyInput As New HtmlInputButton
                    MyInput.Attributes.Add("class", "ButtonPercentage")
                    MyCell.Controls.Add(MyInput)
                End If
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Importo
                Dim Totale As Decimal = 0
                ' Normal lines: full quantity times price, then discounts 1 to 9 in cascade.
                Totale = Decimal.Parse(RigaOrdine.Quantita * RigaOrdine.Prezzo)
                If RigaOrdine.Sconto1 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto1)
                End If
                If RigaOrdine.Sconto2 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto2)
                End If
                If RigaOrdine.Sconto3 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto3)
                End If
                If RigaOrdine.Sconto4 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto4)
                End If
                If RigaOrdine.Sconto5 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto5)
                End If
                If RigaOrdine.Sconto6 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto6)
                End If
                If RigaOrdine.Sconto7 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto7)
                End If
                If RigaOrdine.Sconto8 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto8)
                End If
                If RigaOrdine.Sconto9 <> 0 Then
                    Totale = Totale - (Totale / 100 * RigaOrdine.Sconto9)
                End If

                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(6)
                If RigaOrdine.Omaggio Then
                    MyCell.CssClass = "GrayCell"
                Else
                    If Totale < 0 Then
                        MyCell.CssClass = "RedCell"
                    ElseIf Totale = 0 Then
                        MyCell.CssClass = "GrayCell"
                    End If
                End If
                MyCell.Text = Totale.ToString("N" & NumeroDecimaliTotali)
                MyCell.HorizontalAlign = HorizontalAlign.Right
                MyRow.Cells.Add(MyCell)

                'Iva
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(3)
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = RigaOrdine.CodiceIva
                MyRow.Cells.Add(MyCell)
            End If

            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(2)
            MyCell.HorizontalAlign = HorizontalAlign.Center

            ' Lines flagged for proportioning get a blank action cell; all others get the add
            ' button.
            If Convert.ToBoolean(RigaOrdine.ProporzionaValoreSuFatt) Then
                MyCell.Text = " "
            Else
                StampaTabella_Dati_RigaOrdine_CascadeMenu(MyCell, RigaOrdine)
            End If

            MyRow.Cells.Add(MyCell)
            Table.Rows.Add(MyRow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an add button that asks page 3 to move this single order line into transit, passing its
    ''' key as chiavirigheordine and posting into container2.
    ''' </summary>
    Private Sub StampaTabella_Dati_RigaOrdine_CascadeMenu(ByRef Cell As TableCell, ByVal RigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine)
        Try

            Dim MyButton As New HtmlInputButton
            MyButton.Attributes.Add("class", "ButtonAdd")
            Dim MyUrl As String = "app=" & ParametroScript("app")
            MyUrl += "&page=3"
            MyUrl += "&azione=inseriscirigheintransito"
            MyUrl += "&chiavirigheordine=" & RigaOrdine.Chiave
            GeneraUrl(MyUrl, True, True)

            If Language.ContainsKey("inserisciriga") Then MyButton.Attributes.Add("title", Language.Item("inserisciriga")) Else MyButton.Attributes.Add("title", "inserisciriga")
            MyButton.Attributes.Add("onclick", "AjaxExecute('" & MyUrl & "','" & ParametroScript("container2") & "','POST');")
            Cell.Controls.Add(MyButton)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Builds a bold header row for one order: number, date, warehouse code and description, and
    ''' payment terms, in one cell spanning 11 columns, 12 with photos. Disabilitata True paints the
    ''' row gray.
    ''' </summary>
    Private Sub StampaTabella_Dati_Ordine(ByRef DBData As OdbcConnection, ByRef Table As Table, ByVal ChiaveOrdine As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Disabilitata As Boolean, ByVal Magazzino As String, ByVal ModPagamento As String, ByVal RigheOrdine As ArrayList)
        Try
            Dim MyRow As New TableRow
            If Disabilitata Then
                MyRow.CssClass = "GrayRow"
            End If
            Dim MyCell As New TableCell

            MyCell.CssClass = "BoldBlueCell"
            Dim ColSpan As Integer = 11
            If ListaParametri.ContainsKey("VISUALIZZAFOTOPRODOTTO") AndAlso Boolean.Parse(ListaParametri("VISUALIZZAFOTOPRODOTTO")) Then ColSpan += 1
            MyCell.ColumnSpan = ColSpan
            If Language.ContainsKey("numordine") Then MyCell.Text = Language.Item("numordine") Else MyCell.Text = "numordine"
            MyCell.Text += " "
            MyCell.Text += NumeroOrdine
            MyCell.Text += " "
            If Language.ContainsKey("dataordine") Then MyCell.Text += Language.Item("dataordine") Else MyCell.Text += "dataordine"
            MyCell.Text += " "
            ' DataOrdine is an Integer; VB turns it into text before ParseExact reads it as
            ' yyyyMMdd and it is shown as dd/MM/yyyy.
            MyCell.Text += Date.ParseExact(DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            MyCell.Text += " "
            If Language.ContainsKey("magazzino") Then MyCell.Text += Language.Item("magazzino") Else MyCell.Text += "magazzino"
            MyCell.Text += " "
            ' Warehouse shown as code, dash and description; payment terms only as description.
            MyCell.Text &= Magazzino & " - " & Utility.GetCodeValue(DBData, "an_magazzini", Magazzino, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            MyCell.Text += " "
            If Language.ContainsKey("modpagamento") Then MyCell.Text += Language.Item("modpagamento") Else MyCell.Text += "modpagamento"
            MyCell.Text += " "
            MyCell.Text &= Utility.GetCodeValue(DBData, "an_modpag", ModPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            MyRow.Cells.Add(MyCell)
            Table.Rows.Add(MyRow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
