' Renders and drives the production scheduling page as a user control that answers AJAX requests.
' The first request, with no recognised azione, emits three empty containers and a script that
' calls back with azione=caricatabella. That callback runs StampaTabella, which builds the
' toolbar, a header with plant, month and simulation panels, and a scrolling calendar grid. Every
' other azione is its own request dispatched by Page_Load, after InizializzaValori has loaded the
' function, parameter and module lists, the kernel helpers and the decimal settings the handlers
' read. Handlers report problems as message keys shown by GeneraWindowInformazioni, and exceptions
' are logged with the current user rather than rethrown.
Imports System.Data.Odbc
Imports TelnoVan
Imports PWKernel
Imports PWReport

Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Application parameters keyed by name, reloaded on every request by InizializzaValori;
    ''' NUMERODECIMALI and RIGHEXAUTOCOMPLETAMENTO are read from it here.
    ''' </summary>
    Dim ListaParametri As Dictionary(Of String, String)

    ''' <summary>
    ''' Row count for autocomplete lists: the RIGHEXAUTOCOMPLETAMENTO parameter when present,
    ''' otherwise 5.
    ''' </summary>
    Dim NumeroRigheAutocompletamento As Integer
    ''' <summary>
    ''' Decimal places, 0 unless a parameter or function entry sets it (see InizializzaValori for
    ''' which one wins).
    ''' </summary>
    Dim NumeroDecimali As Integer
    ''' <summary>
    ''' Number format whose only customisation is a comma as the currency decimal separator.
    ''' </summary>
    Dim FormatoDecimali As Globalization.NumberFormatInfo

    ''' <summary>
    ''' Kernel helpers created with the current Login in InizializzaValori, so they are Nothing
    ''' until that method has run in the same request.
    ''' </summary>
    Dim FunzioniProdotti As FunzioniProdotti
    Dim FunzioniLogistica As FunzioniLogistica
    Dim FunzioniCalendario As FunzioniCalendario

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fixing the ID keeps Me.ClientID predictable, and the container and DataYYYYMMDD element ids
    ''' built from ClientID in one request must match those expected by later AJAX callbacks.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.ID = "ProgrammazioneProduzione"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Login comes from the session and Utility is built from it before the Try, so both are in
        ' place for the dictionary load and for logging in the Catch.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)

        Try

            ' Loads the application's translation dictionary for the user's language; labels fall
            ' back to their key when an entry is missing.
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")

            ' Must run before the dispatch, because every handler reads the lists, helpers and
            ' settings it fills.
            Call InizializzaValori()

            ' The action name is trimmed and lowercased, and a missing azione becomes "", which
            ' falls to Case Else and renders the initial containers.
            Select Case If(Request("azione"), "").Trim.ToLower
                Case "caricatabella"
                    'carica tabella principale 
                    Call StampaTabella()
                    ' When informazioni carries a message key, an information window is generated
                    ' after the table, so it appears over the freshly built page.
                    If If(Request("informazioni"), "").Trim <> "" Then
                        GeneraWindowInformazioni(Request("informazioni"))
                    End If
                Case "spostacaricoprodsim" 'sposta carichi di produzione simulati
                    Call SpostaCaricoProduzioneSimulato()
                ' Two-step action: without confermato=true only the confirmation window is
                ' produced, and the simulation is generated only when the request carries
                ' confermato=true.
                Case "generasimulazioneprogprod"
                    'Genera la simulazione
                    If If(Request("confermato"), "") = "true" Then
                        Call GeneraSimulazioneProgProd()
                    Else
                        'chiedo conferma della generazione della simulazione 
                        Call GeneraWindowGeneraSimulazioneProgProd()
                    End If

                ' Same confirm-then-run pattern as generation; the _agg and _ok actions below are
                ' separate requests handled by their own methods.
                Case "confermasimulazioneprogprod"
                    'Lancia conferma simulaizone 
                    If If(Request("confermato"), "") = "true" Then
                        Call ConfermaSimulazProgProd_lancia()
                    Else
                        'chiedo conferma conferma simulazione 
                        Call GeneraWindowConfermaSimulazioneProgProd()
                    End If

                Case "confermasimulazioneprogprod_agg"
                    'conferma simulazione: stima risorse 
                    Call ConfermaSimulazProgProd_agg()

                Case "confermasimulazioneprogprod_ok"
                    'Conferma simulazione completa
                    Call ConfermaSimulazProgProd_complete()

                Case "aggiornasimulazioneavanzprod"
                    'aggiorna simulazione sui dati avanzati
                    Call AggiornaSimulazioneAvanzProd()

                Case "riproporcaricoprodsim"
                    'Finestra di scelta 
                    Call RiproporCaricoProdSim()

                Case "modifcacaricoprodsim" 'mdifica carichi di produzione simulati
                    'viene aperta la finestra di modifica dei dati base
                    Call GeneraWindowCaricoProduzioneSimulato()

                Case "programmacaricoprodsim" 'programma carichi di produzione simulati

                    'Verifico che i dati del carico simulato siano completi e ci siano le risorse disponibili
                    Dim RisVerificaProgCaricoProdSim As String = ControllaProgrammaCaricoProdSimulato()

                    ' The check returns an empty string when the simulated load can be scheduled;
                    ' any other text is a message key shown to the user, and nothing is scheduled.
                    If If(RisVerificaProgCaricoProdSim, "").Trim = "" Then
                        'Programmo il carico simulato 
                        Call ProgrammaCaricoProdSimulato()
                    Else
                        'Evidenzio l'errore 
                        Call GeneraWindowInformazioni(RisVerificaProgCaricoProdSim)
                    End If

                Case "cambiaimpiantoprodsim"
                    Call CambiaImpiantoCaricoProdSimulato()

                Case "dividicaricoprodsim"
                    Call DividiCaricoProdSimulato()

                ' Shared pattern with modificaprogprod: validate the posted dates, apply the
                ' change, and on any error rebuild the edit window before showing the message over
                ' it; on success only the calendar is reloaded.
                Case "modificafaseprod"
                    ' modificata data inizio e fine fase (form incastonata)
                    Dim RisVerifica As String = ControllaSpostaCaricoProd()
                    If RisVerifica = "" Then
                        Dim RisSpostaPropCombo As String = ""
                        RisSpostaPropCombo = ModificaFaseProd()
                        ' A non-empty result from ModificaFaseProd is treated as a message key,
                        ' exactly like a validation failure.
                        If RisSpostaPropCombo <> "" Then
                            'esplicito l'errore
                            Call GeneraWindowCaricoProduzioneSimulato()
                            Call GeneraWindowInformazioni(RisSpostaPropCombo)
                        Else
                            RicaricaCalendario("")
                        End If
                    Else
                        'esplicito l'errore
                        Call GeneraWindowCaricoProduzioneSimulato()
                        Call GeneraWindowInformazioni(RisVerifica)
                    End If

                ' Same flow as modificafaseprod but applies the change through ModificaProgProd,
                ' used by the form inside the calendar.
                Case "modificaprogprod"
                    ' modificata data inizio e fine fase (form interna a calendario)
                    Dim RisVerifica As String = ControllaSpostaCaricoProd()
                    If RisVerifica = "" Then
                        Dim RisSpostaPropCombo As String = ""
                        RisSpostaPropCombo = ModificaProgProd()
                        If RisSpostaPropCombo <> "" Then
                            'esplicito l'errore
                            Call GeneraWindowCaricoProduzioneSimulato()
                            Call GeneraWindowInformazioni(RisSpostaPropCombo)
                        Else
                            RicaricaCalendario("")
                        End If
                    Else
                        'esplicito l'errore
                        Call GeneraWindowCaricoProduzioneSimulato()
                        Call GeneraWindowInformazioni(RisVerifica)
                    End If

                Case "dettagliprogrammiscaduti"
                    ' Confirming the expired-programs window just reloads the calendar; otherwise
                    ' the details window is built.
                    If If(Request("confermato"), "") = "true" Then
                        RicaricaCalendario("")
                    Else
                        Call GeneraWindowDettagliProgrScaduti()
                    End If

                Case "reportprogrammazioneproduzione"

                    ' The PDF report is built only when impiantoprod has a value; a missing plant
                    ' yields the at_impiantoprod message instead.
                    If Request("impiantoprod") & "".Trim <> "" Then
                        Call GeneraReportProgrammazioneProduzione()
                    Else
                        GeneraWindowInformazioni("at_impiantoprod")
                    End If

                Case "impostagiornataproduzione"

                    ' On confirmation the posted data are checked first; a failure reopens the
                    ' window and overlays the message, so nothing is written until the check
                    ' returns an empty string.
                    If If(Request("confermato"), "") = "true" Then
                        'Controllo i dati immessi e poi segnalo 
                        Dim RisCtrImpostaGiornata As String = ControllaDatiImpostaGiornataProduzione()
                        If If(RisCtrImpostaGiornata, "").Trim = "" Then
                            'scrive informazioni
                            Call ImpostaGiornataProduzione()

                        Else
                            'riapre la finestra e mostra l'errore
                            Call GeneraWindowImpostaGiornataProduzione()
                            Call GeneraWindowInformazioni(RisCtrImpostaGiornata)
                        End If

                    Else
                        'apre la finsetra per impostare la giornata 
                        Call GeneraWindowImpostaGiornataProduzione()
                    End If

                Case "tornaadesktop"
                    Call TornaADesktop()

                Case Else
                    ' Initial render: builds the containers and the script that requests the
                    ' table.
                    Call GeneraContainer()
            End Select

        Catch ex As Exception
            ' Exceptions from any handler end here and are only logged; the response keeps
            ' whatever controls were added before the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    Private Sub InizializzaValori()
        'inizializzo piani di lavoro

        Try
            ' The function, parameter and module lists all depend on the app request value, so
            ' every request must carry it.
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            ListaModuli = Utility.GetUserModules(Request("app"), True, False)

            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniLogistica = New PWKernel.FunzioniLogistica(Login)
            FunzioniCalendario = New PWKernel.FunzioniCalendario(Login)

            FormatoDecimali = New System.Globalization.NumberFormatInfo
            FormatoDecimali.CurrencyDecimalSeparator = ","

            ' Start at 0, then the parameter and finally the function entry override it when
            ' non-blank, so function entry 3 beats parameter 2, while a blank function entry
            ' leaves 2. A non-numeric value makes Integer.Parse throw, and the Catch skips every
            ' later step.
            NumeroDecimali = 0
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso If(ListaParametri("NUMERODECIMALI"), "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso If(ListaFunzioni("NUMERODECIMALI"), "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If

            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") Then
                ' The string from the dictionary is converted implicitly to Integer, so a
                ' non-numeric value throws and is logged, leaving NumeroRigheAutocompletamento at
                ' 0.
                NumeroRigheAutocompletamento = ListaParametri("RIGHEXAUTOCOMPLETAMENTO")
            Else
                NumeroRigheAutocompletamento = 5
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds three empty divs and a script that fills Container1 through an AJAX call with
    ''' azione=caricatabella, passing the container client ids and the current search filters along.
    ''' </summary>
    Private Sub GeneraContainer()
        'sono obbligatori i controlli "percorso" e "Indietro" 
        Try

            'creazione del div questo controllo deve stare nella pagina del framwork

            Dim NuovoDiv As System.Web.UI.HtmlControls.HtmlGenericControl
            NuovoDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            NuovoDiv.ID = "Container1" 'Contiene le informazioni principali del modlo
            Me.Controls.Add(NuovoDiv)

            NuovoDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            NuovoDiv.ID = "Container2" 'strumenti comuni ad altri moduli utilizzati sempre nella stessa maniera
            Me.Controls.Add(NuovoDiv)

            NuovoDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            NuovoDiv.ID = "Container3" 'strumenti specifici del modulo, potrebbero cambiare da applicazione ad applicazione
            Me.Controls.Add(NuovoDiv)

            '----------------------------------------------------------------------------------------
            'Richiamo l'evento che genera la tabella 
            '----------------------------------------------------------------------------------------

            Dim Url As String = "app=" & TestoScript(Request("app"))
            Url &= "&page=" & TestoScript(Request("page"))
            Url &= "&azione=caricatabella"

            ' Client ids are ClientID plus "_" plus the child ID, and toolbar buttons later target
            ' these containers by the ids passed here.
            Url &= "&container1=" & Me.ClientID & "_Container1"
            Url &= "&container2=" & Me.ClientID & "_Container2"
            Url &= "&container3=" & Me.ClientID & "_Container3"

            ' Url ends up inside a single-quoted JavaScript literal, so each filter closes the
            ' literal, calls encodeURIComponent on the value restricted to alphanumerics, and
            ' reopens it.
            Url &= "&cercanumeroordine='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercanumeroordine"), ""), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "')+'"
            Url &= "&cercalineaproduzione='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercalineaproduzione"), ""), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "')+'"
            Url &= "&cercaprodotto='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercaprodotto"), ""), TelnoVan.TelnoVan.MatchType.AlphaNumeric) & "')+'"
            ' An absent cercastatoordine marks the first display, when the FILTRASTATODEFAULT
            ' function entry, if non-blank, supplies the default status filter.
            If Request("cercastatoordine") Is Nothing Then
                'prima visualizzazzione
                'controllo se esiste filtro  stato predefinito
                If ListaFunzioni.ContainsKey("FILTRASTATODEFAULT") AndAlso If(ListaFunzioni("FILTRASTATODEFAULT"), "").Trim <> "" Then
                    Url &= "&cercastatoordine=" & ListaFunzioni("FILTRASTATODEFAULT")
                End If
            Else
                Url &= "&cercastatoordine=" & TestoScript(Request("cercastatoordine"))
            End If

            Dim NuovoScript As System.Web.UI.HtmlControls.HtmlGenericControl
            NuovoScript = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The script runs on the client as soon as it is rendered, posting the request and
            ' placing the response in Container1.
            NuovoScript.InnerHtml = "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container1','POST');"
            Me.Controls.Add(NuovoScript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Escapes a value for use inside a JavaScript string literal; Nothing becomes an empty string
    ''' so the result is never Nothing.
    ''' </summary>
    Private Function TestoScript(ByVal Valore As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(If(Valore, ""))
    End Function

    ''' <summary>
    ''' Checks the posted start and end dates in order and returns the key of the first problem, ""
    ''' when all pass, or er_ControllaSpostaCaricoProd if an exception occurs.
    ''' </summary>
    Private Function ControllaSpostaCaricoProd() As String
        Try

            If Utility.IsDate(If(Request("datainizio"), "").Trim) = False Then
                Return "at_datainizioprod"
            End If

            If Utility.IsDate(If(Request("datafine"), "").Trim) = False Then
                Return "at_datafineprod"
            End If

            If Request("datainizio") > Request("datafine") Then
                Return "at_date"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaSpostaCaricoProd"
        End Try

    End Function

    ''' <summary>
    ''' Builds the calendar page on one ODBC connection shared with the header and body builders,
    ''' and closes it on every path through the Finally.
    ''' </summary>
    Private Sub StampaTabella()
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim TitoloTab As String = ""
            If Language.ContainsKey("programprod") Then
                TitoloTab = Language("programprod")
            Else
                TitoloTab = "programprod"
            End If

            Dim DescrizioneTab As String = ""
            If Language.ContainsKey("programmazioneproduzione") Then
                DescrizioneTab = Language("programmazioneproduzione")
            Else
                DescrizioneTab = "programmazioneproduzione"
            End If

            Dim NuovoScript As System.Web.UI.HtmlControls.HtmlGenericControl
            NuovoScript = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            NuovoScript.InnerHtml = Utility.CreaScriptAggirnaTab(TitoloTab, DescrizioneTab, "")
            Me.Controls.Add(NuovoScript)

            ' The in-progress order keys and simulation 1 are loaded once and passed on to the
            ' header and body builders.
            Dim ChiaviOrdiniInCorso As ArrayList = FunzioniOrdiniProduzione.RecuperaChiaviOrdProduzioneInCorso(DBData)
            Dim Simulazione As PWKernel.FunzioniOrdiniProduzione.SimulazioneProgProd = FunzioniOrdiniProduzione.RecuperaSimulazioneProgProd(DBData, 1)

            Dim Anno As Integer = DateTime.Now.Year
            If If(Request("anno"), "").Trim <> "" Then
                Anno = Integer.Parse(If(Request("anno"), ""))
            End If

            Dim Mese As Integer = DateTime.Now.Month
            If If(Request("mese"), "").Trim <> "" Then
                Mese = Integer.Parse(If(Request("mese"), ""))
            End If

            ' Day defaults to 1, except for the current month, where it is today's day; with mese
            ' equal to the current month and no giorno, the selected date is today's day in that
            ' month.
            Dim Giorno As Integer = 1
            If If(Request("giorno"), "").Trim <> "" Then
                Giorno = Integer.Parse(If(Request("giorno"), ""))
            ElseIf Mese = DateTime.Now.Month Then
                Giorno = DateTime.Now.Day
            End If

            ' Builds the date from a yyyyMMdd string, so an impossible combination such as mese 4
            ' with giorno 31 throws and the whole table is skipped, with the error logged.
            Dim DataSelezionata As DateTime = DateTime.ParseExact(Anno & Mese.ToString.PadLeft(2, "0"c) & Giorno.ToString.PadLeft(2, "0"c), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            Dim Festivita As ArrayList = FunzioniCalendario.RecuperaFestivitaCalendario(DBData, Anno)
            ' A Nothing holiday list is turned into an exception carrying a message key, which the
            ' Catch logs, and no table is rendered.
            If Festivita Is Nothing Then
                Throw New Exception("er_RecuperaFestivitaCalendario")
            End If

            Dim GiorniMese As Integer = DateTime.DaysInMonth(DataSelezionata.Year, DataSelezionata.Month)
            Dim PrimoGiornoMese As DateTime = DateTime.ParseExact(DataSelezionata.Year & DataSelezionata.Month.ToString.PadLeft(2, "0"c) & "01", "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            'primo lunedi da visualizzare
            Dim PrimoGiorno As DateTime
            ' Finds the Monday on or before the 1st: Sunday is 0, so it steps back 6 days;
            ' otherwise it subtracts the numeric weekday minus 1, e.g. a Wednesday (3) steps back
            ' 2.
            If PrimoGiornoMese.DayOfWeek = DayOfWeek.Sunday Then
                PrimoGiorno = PrimoGiornoMese.AddDays(-6)
            Else
                PrimoGiorno = PrimoGiornoMese.AddDays(-Integer.Parse(PrimoGiornoMese.DayOfWeek) + 1)
            End If

            Call StampaTabella_ToolBar(PrimoGiorno)
            Call StampaTabella_Intestazione(DBData, Simulazione, DataSelezionata)

            ' The header row and body are assigned after the table is added to Controls; the body
            ' receives the selected date, holidays and in-progress orders.
            Dim TabellaScroll As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containerprogramprod", 95, False, 0, True, True)
            Me.Controls.Add(TabellaScroll)
            TabellaScroll.Header = StampaTabella_HerderRow()
            TabellaScroll.Body = StampaTabella_Body(DBData, DataSelezionata, Festivita, ChiaviOrdiniInCorso)

            ' Enter triggers the search button, whose id is built from ClientID like the other
            ' element ids.
            Dim AzioniTastiera As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            AzioniTastiera.EnterKey = Me.ClientID & "_ButtonCerca"
            Dim GestoreTastiera As New ControlliGrafici.KeyboardManager(Login, AzioniTastiera, "programprod")
            Me.Controls.Add(GestoreTastiera)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection if an exception left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Toolbar actions post to the page with their azione and send the response to container2,
    ''' except the desktop action, which replaces container1.
    ''' </summary>
    Private Sub StampaTabella_ToolBar(ByVal PrimoGiorno As DateTime)
        Try
            Dim BarraStrumenti As New ControlliGrafici.ToolBar(Login, "toolprogramprod", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            BarraStrumenti.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard

            Dim Etichetta As String = ""
            Dim Url As String = ""

            'genera simulazione
            If Language.ContainsKey("generasimulazioneprogprod") Then
                Etichetta = Language("generasimulazioneprogprod")
            Else
                Etichetta = "generasimulazioneprogprod"
            End If
            Url = "app=" & TestoScript(Request("app"))
            Url &= "&page=" & TestoScript(Request("page"))
            Url &= "&azione=generasimulazioneprogprod"
            Call GeneraUrl(Url, True, True, True)
            ' container2 is the client id received from the initial container script,
            ' JavaScript-encoded for the literal.
            BarraStrumenti.AddButton("AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');", "ButtonAccept", Etichetta, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key, Nothing)

            'aggiorna simulazione
            If Language.ContainsKey("aggiornasimulazioneavanzprod") Then
                Etichetta = Language("aggiornasimulazioneavanzprod")
            Else
                Etichetta = "aggiornasimulazioneavanzprod"
            End If
            Url = "app=" & TestoScript(Request("app"))
            Url &= "&page=" & TestoScript(Request("page"))
            Url &= "&azione=aggiornasimulazioneavanzprod"
            Call GeneraUrl(Url, True, True, True)
            BarraStrumenti.AddButton("AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');", "ButtonRefresh", Etichetta, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key, Nothing)

            'conferma simulazione
            If Language.ContainsKey("confermasimulazioneprogprod") Then
                Etichetta = Language("confermasimulazioneprogprod")
            Else
                Etichetta = "confermasimulazioneprogprod"
            End If
            Url = "app=" & TestoScript(Request("app"))
            Url &= "&page=" & TestoScript(Request("page"))
            Url &= "&azione=confermasimulazioneprogprod"
            Url &= "&primogiorno=" & PrimoGiorno.ToString("yyyyMMdd")
            ' Sends 43 days starting at PrimoGiorno; since PrimoGiorno is at most 6 days before
            ' the 1st and a month has at most 31 days, every day of the month is included (6 + 31
            ' = 37 < 43).
            For Indice As Integer = 0 To 42
                Dim NomeData As String = "Data" & PrimoGiorno.AddDays(Indice).ToString("yyyyMMdd")
                ' Each day's sortable list is read on the client at click time, and its item ids
                ' are inserted into the URL by breaking out of the JavaScript literal around the
                ' j() call.
                Url &= "&" & NomeData & "='+j('#" & Me.ClientID & "_" & NomeData & "').sortable('toArray')+'"
            Next
            Call GeneraUrl(Url, True, True, True)
            BarraStrumenti.AddButton("AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');", "ButtonTick", Etichetta, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)

            'apre nuova scheda
            If Language.ContainsKey("aprinuovaschedaxprogr") Then
                Etichetta = Language("aprinuovaschedaxprogr")
            Else
                Etichetta = "aprinuovaschedaxprogr"
            End If
            ' This button opens page 8 in a new tab instead of posting; the app value goes into a
            ' URL, so it is URL-escaped rather than JavaScript-encoded.
            BarraStrumenti.AddButton(Utility.CreaScriptCambioTab("default.aspx?app=" & Uri.EscapeDataString(If(Request("app"), "")) & "&page=8", ""), "ButtonNext", Etichetta, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key, Nothing)

            'report pdf
            If Language.ContainsKey("reportpdf") Then
                Etichetta = Language("reportpdf")
            Else
                Etichetta = "reportpdf"
            End If
            Url = "app=" & TestoScript(Request("app"))
            Url &= "&page=" & TestoScript(Request("page"))
            Url &= "&azione=reportprogrammazioneproduzione"
            Call GeneraUrl(Url, True, True, True)
            BarraStrumenti.AddButton("AjaxExecute('" & Url & "','" & TestoScript(Request("container2")) & "','POST');", "ButtonFilePdf", Etichetta, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F7Key, Nothing)

            'torna a desktop
            Url = "app=" & TestoScript(Request("app"))
            Url &= "&page=" & TestoScript(Request("page"))
            Url &= "&azione=tornaadesktop"
            Call GeneraUrl(Url, True, True, True)
            If Language.ContainsKey("tornaadesktop") Then
                Etichetta = Language("tornaadesktop")
            Else
                Etichetta = "tornaadesktop"
            End If
            ' Unlike the other buttons, the response replaces container1, the main content area.
            BarraStrumenti.AddButton("AjaxExecute('" & Url & "','" & TestoScript(Request("container1")) & "','POST');", "ButtonDesktop", Etichetta, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F11Key, Nothing)

            Me.Controls.Add(BarraStrumenti)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out one row of three cells at 30/40/30 percent holding the plant selector, the month
    ''' selector and the simulation data, each built from the same connection, simulation and
    ''' selected date.
    ''' </summary>
    Private Sub StampaTabella_Intestazione(ByRef DBData As OdbcConnection, ByVal Simulazione As PWKernel.FunzioniOrdiniProduzione.SimulazioneProgProd, ByVal DataSelezionata As DateTime)
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As New System.Web.UI.WebControls.TableRow

            Dim Cella As New System.Web.UI.WebControls.TableCell
            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
            Cella.Controls.Add(StampaTabella_Intestazione_SelImpianto(DBData, Simulazione, DataSelezionata))
            Riga.Cells.Add(Cella)

            Cella = New System.Web.UI.WebControls.TableCell
            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(40)
            Cella.Controls.Add(StampaTabella_Intestazione_SelMese(DBData, Simulazione, DataSelezionata))
            Riga.Cells.Add(Cella)

            Cella = New System.Web.UI.WebControls.TableCell
            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(30)
            Cella.Controls.Add(StampaTabella_Intestazione_DatiSimulazione(DBData, Simulazione, DataSelezionata))
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Me.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
