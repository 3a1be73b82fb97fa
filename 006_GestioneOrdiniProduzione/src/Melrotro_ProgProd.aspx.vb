' Renders a weekly production-scheduling view for one department and dispatches the request's
' "azione" to handlers for splitting orders, deleting splits, confirming simulations, syncing data
' and showing progress. On each request, Page_Load loads the login, utility, dictionaries and
' kernel helpers through InizializzaValori before the action switch, so every handler can use
' them. With no recognised action, GeneraContainer emits three empty DIVs and a script that posts
' back through AjaxExecute with azione caricatabella or passamodalitamodifica, and that second
' request reaches StampaTabella. StampaTabella opens an ODBC connection, sets the department's
' view or edit mode, and builds a two-column layout: the orders on the left and one week grid per
' plant on the right. Exceptions inside the Try blocks are logged with the user name rather than
' raised.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

#Region "Private Properties"
    ''' <summary>
    ''' Application parameters loaded by InizializzaValori for Request("app"). They are read for
    ''' NUMERODECIMALI, RIGHEXAUTOCOMPLETAMENTO and PROGRAMMAZIONEMODITAL.
    ''' </summary>
    Private ListaParametri As Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' User modules for the current app, loaded in InizializzaValori.
    ''' </summary>
    Private ListaModuli As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Autocomplete row count, taken from the RIGHEXAUTOCOMPLETAMENTO parameter, or 5 when that key
    ''' is missing.
    ''' </summary>
    Private NumeroRigheAutocompletamento As Integer

    'Gestione ordini produzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    ''' <summary>
    ''' Kernel helpers are rebuilt on each request in InizializzaValori with the current login.
    ''' </summary>
    Private FunzioniLogistica As PWKernel.FunzioniLogistica

    'Gestione modifica tabella

#End Region

#Region "Page Events"
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' A fixed ID gives a fixed ClientID, so generated element IDs such as ClientID_Container1
        ' and ClientID_ButtonCerca match across AJAX round trips.
        Me.ID = "Melrotro_ProgProd"
    End Sub

    ''' <summary>
    ''' Login and Utility are assigned before the Try because the Catch needs both to log the
    ''' exception.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Login
        Login = Session("PWLOGIN")
        'Utility
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            'Dizionario per le chiavi
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")


            'Inizializzazione valori
            InizializzaValori()


            ' The action is normalised: null becomes empty, then it is trimmed and lowercased, so
            ' " CaricaTabella" matches caricatabella and a missing action falls through to Case
            ' Else.
            Select Case If(Request("azione"), "").Trim().ToLower
                Case "inseriscisuddivisione"
                    ' Validation returns a string of error keys, and an empty result means the
                    ' split is valid. On failure, the split window is redrawn and the errors are
                    ' shown in a popup above it.
                    Dim ElencoErrori As String = ControllaInserisciSuddivisione()
                    If If(ElencoErrori, "").Trim() = "" Then
                        InserisciSuddivisione()
                    Else
                        GeneraWindowSuddividiOrdine()
                        Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, ElencoErrori, Request, "", "", "", "", "", ""))
                    End If
                Case "eliminasingolasuddivisione"
                    'Conferma da parte dell'utente della cancellazione della suddivisione
                    If If(Request("confermato"), "").Trim() <> "true" Then
                        Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminasuddivisione", Request, "", "", "", "", "", ""))
                    Else
                        EliminaSingolaSuddivisione()
                    End If
                Case "suddividiordine"
                    GeneraWindowSuddividiOrdine()
                Case "eliminasuddivisione"
                    'Conferma da parte dell'utente della cancellazione della suddivisione
                    If If(Request("confermato"), "").Trim() <> "true" Then
                        Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_eliminasuddivisione", Request, "", "", "", "", "", ""))
                    Else
                        EliminaSuddivisione()
                    End If
                ' These three actions share one renderer, and StampaTabella reads azione again to
                ' choose view or edit mode.
                Case "caricatabella", "passamodalitamodifica", "passamodalitavisualizza"
                    StampaTabella()
                    'PopUp di avviso su stampa tabella
                    If Request("informazioni") <> "" Then
                        Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request, "", "", "", "", "", ""))
                    End If
                Case "confermasimulazioneprogprodsuddivisione"
                    ConfermaSimulazProgProdSuddivisione()
                Case "confermasimulazioneprogprod"
                    'Conferma da parte dell'utente della simulazione
                    If If(Request("confermato"), "") = "true" Then
                        ' The confirmed simulation is checked before commit. Errors redraw the
                        ' confirmation window with the error popup instead of committing.
                        Dim resultDati As String = ControllaDatiConfermaSimulazProgProd()
                        If If(resultDati, "").Trim() = "" Then
                            ConfermaSimulazProgProd()
                        Else
                            GeneraWindowConfermaSimulazProgProd()
                            Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, resultDati, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowConfermaSimulazProgProd()
                    End If
                Case "infoordine"
                    ' Order info follows the same confirm, validate, commit pattern as the
                    ' simulation: an unconfirmed request only opens the info window.
                    If If(Request("confermato"), "").Trim() = "true" Then
                        Dim resultDati As String = ControllaDatiConfermaSingoloProgProd()
                        If If(resultDati, "").Trim() = "" Then
                            ConfermaSingoloProgProd()
                        Else
                            GeneraWindowInfoOrdine()
                            Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, resultDati, Request, "", "", "", "", "", ""))
                        End If
                    Else
                        GeneraWindowInfoOrdine()
                    End If

                Case "sincronizzadati"
                    'Conferma da parte dell'utente della gestione del sincronizzazione dati
                    If If(Request("confermato"), "").Trim() = "true" Then
                        SincronizzaDati()
                    Else
                        Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_sincronizzadati", Request, "", "", "", "", "", ""))
                    End If
                Case "aggiornaavanzamento"
                    ' The job key defaults to 0 when absent. A non-integer value makes
                    ' Integer.Parse throw, the outer Catch logs it, and no progress window is
                    ' produced.
                    Dim chiaveJob As Integer = 0
                    If If(Request("chiavejob"), "").Trim() <> "" Then
                        chiaveJob = Integer.Parse(Request("chiavejob"))
                    End If
                    GeneraWindowAvanzamento(chiaveJob)
                Case "impiantononvalido"
                    'PopUp di avviso impianto non valido
                    If Request("informazioni") <> "" Then
                        Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request, "", "", "", "", "", ""))
                    End If

                Case Else
                    ' An unknown or empty action builds the initial page shell, which then loads
                    ' the table by AJAX.
                    GeneraContainer()
            End Select

        Catch ex As Exception
            ' Controls added before a failure are still rendered, so a failing handler can leave a
            ' partial page.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Initialize value"
    ''' <summary>
    ''' Every action handler depends on these dictionaries and helpers, so this must run before the
    ''' action switch. All lookups are keyed on Request("app").
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            'Dizionario delle funzioni
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            'Dizionario dei parametri
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            'Dizionario moduli utente
            ListaModuli = Utility.GetUserModules(Request("app"), True, False)
            'Gestione ordini produzione
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            'Gestione prodotti
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            'Gestione logistica
            FunzioniLogistica = New PWKernel.FunzioniLogistica(Login)

            FunzioniCalendario = New PWKernel.FunzioniCalendario(Login)
            'Gestione anagrafiche
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

            FormatoDecimali = New Globalization.NumberFormatInfo()
            FormatoDecimali.CurrencyDecimalSeparator = ","

            'Gestione dei decimali
            NumeroDecimali = 0

            ' The function value is checked after the parameter, so it overrides it: a parameter
            ' of 2 and a function value of 3 give 3, and neither present gives 0. A non-numeric
            ' value throws, and the Catch then skips the autocomplete setup below, leaving it at
            ' 0.
            If ListaParametri.ContainsKey("NUMERODECIMALI") = True AndAlso If(ListaParametri("NUMERODECIMALI"), "").Trim() <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") = True AndAlso If(ListaFunzioni("NUMERODECIMALI"), "").Trim() <> "" Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If


            'Gestione NumeroRigheAutocompletamento
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") Then
                ' CInt throws on a non-numeric value, and the Catch logs it. Only a missing key
                ' yields the default of 5.
                NumeroRigheAutocompletamento = CInt(ListaParametri("RIGHEXAUTOCOMPLETAMENTO"))
            Else
                NumeroRigheAutocompletamento = 5
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Interface"
    ''' <summary>
    ''' The three DIVs are placeholders that AJAX responses fill. Their client IDs are sent as
    ''' container1 to container3 so the server knows where to render.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            Dim Container As HtmlControls.HtmlGenericControl
            ' DIV per ricerca ordini
            Container = New HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container1"
            Controls.Add(Container)

            Container = New HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container2"
            Controls.Add(Container)

            Container = New HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container3"
            Controls.Add(Container)


            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Par As String

            ' Par is placed inside a single-quoted JavaScript literal in AjaxExecute('...'), so
            ' request values are escaped with JavaScriptStringEncode before being concatenated.
            Par = "app=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Par += "&page=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Par += "&container1=" + ClientID + "_Container1"
            Par += "&container2=" + ClientID + "_Container2"
            Par += "&container3=" + ClientID + "_Container3"

            ' Search filters break out of the literal as '+ encodeURIComponent('value')+', so the
            ' browser URL-encodes them at run time. For example, cercaprodotto AB1 becomes
            ' ...&cercaprodotto='+ encodeURIComponent('AB1')+'.... Each value first passes
            ' ValidateString with the Alphanumeric match type.
            Par += "&cercanumeroordine='+ encodeURIComponent('" + Utility.ValidateString(If(Request("cercanumeroordine"), ""), TelnoVan.TelnoVan.MatchType.Alphanumeric) + "')+'"
            Par += "&cercalineaproduzione='+ encodeURIComponent('" + Utility.ValidateString(If(Request("cercalineaproduzione"), ""), TelnoVan.TelnoVan.MatchType.Alphanumeric) + "')+'"
            Par += "&cercaprodotto='+ encodeURIComponent('" + Utility.ValidateString(If(Request("cercaprodotto"), ""), TelnoVan.TelnoVan.MatchType.Alphanumeric) + "')+'"
            ' The FILTRASTATODEFAULT default is used only when the parameter is entirely absent.
            ' An empty cercastatoordine that is present overrides the default with an empty
            ' filter.
            If (Request("cercastatoordine") Is Nothing) Then
                If (ListaFunzioni.ContainsKey("FILTRASTATODEFAULT") = True AndAlso If(ListaFunzioni("FILTRASTATODEFAULT"), "").Trim() <> "") Then
                    Par += "&cercastatoordine=" + System.Web.HttpUtility.JavaScriptStringEncode(ListaFunzioni("FILTRASTATODEFAULT"))
                End If
            Else
                Par += "&cercastatoordine=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("cercastatoordine"))
            End If
            ' Reopening with modalitascheda=modifica restores edit mode through
            ' passamodalitamodifica. Any other value loads the table in the default flow.
            If If(Request("modalitascheda"), "") = "modifica" Then
                Par += "&azione=passamodalitamodifica"
            Else
                Par += "&azione=caricatabella"
            End If
            ' The script posts Par and targets Container1 for the response.
            Script.InnerHtml = "AjaxExecute('" + Par + "','" + ClientID + "_Container1','POST');"
            Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    Private Sub StampaTabella()

        ' The connection is created outside the Try so the Finally can check and close it.
        Dim DBAzienda As New OdbcConnection

        Try
            'Apre la connessione
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            ' The same RecordLock instance is passed to each mode change on this request.
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock
            RecordLock = New TelnoVan.TelnoVan.RecordLock()

            Dim RepartoProd As String = ""

            'Prende il reparto dalla request o silenziosamente da carica dati iniziale (quando c'è solo un impianto assegnato all'utente)
            If If(Request("repartoprod"), "").Trim() <> "" Then
                RepartoProd = If(Request("repartoprod"), "").Trim()
            ElseIf ListaFunzioni.ContainsKey("REPARTIAUTORIZZATI") AndAlso ListaFunzioni("REPARTIAUTORIZZATI").ToString().Split(","c).Count = 1 Then
                RepartoProd = ListaFunzioni("REPARTIAUTORIZZATI")
            End If

            'Se esiste il reparto
            If (RepartoProd <> "") Then
                ' The mode is changed only when a department is known. passamodalitavisualizza
                ' sets view mode. Edit mode here also requires PROGRAMMAZIONEMODITAL to parse as
                ' True, and Boolean.Parse throws on an empty or non-boolean value, which is
                ' logged.
                If (If(Request("azione"), "") = "passamodalitavisualizza") Then
                    ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaRepartoProdMelrotro(DBAzienda, Nothing, If(RepartoProd, "").Trim(), RecordLock, "visualizza")
                ElseIf If(Request("azione"), "") = "passamodalitamodifica" AndAlso ListaParametri.ContainsKey("PROGRAMMAZIONEMODITAL") AndAlso Boolean.Parse(If(ListaParametri("PROGRAMMAZIONEMODITAL"), "")) Then
                    'Se è cambiato il reparto, libera vecchio reparto
                    If If(RepartoProd, "").Trim <> If(Request("repartoold"), "").Trim Then
                        ' When the department has changed, the previous one is switched back to
                        ' visualizza first. A non-zero result aborts with er_RiportaAVisualizza
                        ' before the new department is set to modifica.
                        If FunzioniOrdiniProduzione.ImpostaModalitaRepartoProdMelrotro(DBAzienda, Nothing, If(Request("repartoold"), "").Trim(), RecordLock, "visualizza") <> 0 Then
                            Throw New Exception("er_RiportaAVisualizza")
                        End If
                    End If
                    ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaRepartoProdMelrotro(DBAzienda, Nothing, If(RepartoProd, "").Trim(), RecordLock, "modifica")
                Else
                    'Se è cambiato il reparto, libera vecchio reparto
                    If If(RepartoProd, "").Trim <> If(Request("repartoold"), "").Trim Then
                        If FunzioniOrdiniProduzione.ImpostaModalitaRepartoProdMelrotro(DBAzienda, Nothing, If(Request("repartoold"), "").Trim(), RecordLock, "visualizza") <> 0 Then
                            Throw New Exception("er_RiportaAVisualizza")
                        End If
                    End If
                    ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaRepartoProdMelrotro(DBAzienda, Nothing, If(RepartoProd, "").Trim(), RecordLock, "modifica")
                End If

            End If

            'Recupera la chiave nel dizionario "programprod"
            Dim SubApplication As String = ""
            ' A missing translation falls back to the key itself, so the tab script still gets a
            ' usable name.
            If Language.ContainsKey("programprod") Then
                SubApplication = Language("programprod")
            Else
                SubApplication = "programprod"
            End If

            'Recupera la chiave nel dizionario "programmazioneproduzione"
            Dim TabToModify As String = ""
            If Language.ContainsKey("programmazioneproduzione") Then
                TabToModify = Language("programmazioneproduzione")
            Else
                TabToModify = "programmazioneproduzione"
            End If

            'Elimina TAB esistente con lo stesso nome e lo aggiorna con un'istruzione DOM
            Dim Script As HtmlControls.HtmlGenericControl
            Script = New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The generated script replaces any existing tab with the same name instead of adding
            ' a duplicate.
            Script.InnerHtml = Utility.CreaScriptAggirnaTab(SubApplication, TabToModify, "")
            Me.Controls.Add(Script)

            'Anno
            Dim AnnoDefault As Integer = DateTime.Now.Year
            ' Year, month and day each default to today's part when not supplied. A non-numeric
            ' value makes Integer.Parse throw and ends the rendering.
            If If(Request("anno"), "").Trim() <> "" Then
                AnnoDefault = Integer.Parse(If(Request("anno"), ""))
            End If

            'Mese
            Dim MeseDefault As Integer = DateTime.Now.Month
            If If(Request("mese"), "").Trim() <> "" Then
                MeseDefault = Integer.Parse(If(Request("mese"), ""))
            End If

            'Giorno
            Dim GiornoDefault As Integer = DateTime.Now.Day
            If If(Request("giorno"), "").Trim() <> "" Then
                GiornoDefault = Integer.Parse(If(Request("giorno"), ""))
            End If


            ' Month and day are padded to two digits to fit yyyyMMdd, so month 3 and day 7 become
            ' "03" and "07". An impossible combination, such as day 31 in a 30-day month, fails
            ' ParseExact and nothing is drawn.
            Dim DataPeriodo As Date = DateTime.ParseExact(AnnoDefault & MeseDefault.ToString().PadLeft(2, "0"c) & GiornoDefault.ToString().PadLeft(2, "0"c), "yyyyMMdd", New Globalization.DateTimeFormatInfo())

            'Controlla le festività dell'anno
            Dim CalendarioFestivita As ArrayList = FunzioniCalendario.RecuperaFestivitaCalendario(DBAzienda, AnnoDefault)

            ' Holidays are required by the week grids, so a null result aborts the whole
            ' rendering.
            If CalendarioFestivita Is Nothing Then
                Throw New Exception("er_RecuperaFestivitaCalendario")
            End If

            'Prende il primo giorno della settimana
            Dim PrimoGiornoSettimana As Date = Utility.FirstDayOfWeek(DataPeriodo)

            Dim ElencoImpianti As ArrayList = Nothing

            'Recupera lista impianti associati al reparto se esiste
            If If(RepartoProd, "").Trim() <> "" Then
                'Recupera la lista degli impianti
                ElencoImpianti = FunzioniAnagrafiche.RecuperaListaImpiantiDaReparto(DBAzienda, If(RepartoProd, "").Trim())
            End If


            'Disegna barra strumenti su tabella
            StampaTabella_ToolBar(DBAzienda, ElencoImpianti, PrimoGiornoSettimana)

            'Crea l'intestazione della tabella
            StampaTabella_Intestazione(DBAzienda, DataPeriodo)

            'Variabili per il disegno della tabella
            Dim TabellaSchedulazione As Table = Nothing
            Dim RigaTabella As TableRow = Nothing
            Dim CellaTabella As TableCell = Nothing


            'Variabili per generazione tabella a finestra
            Dim MainTable As Table = Nothing
            Dim MainTableRow As TableRow = Nothing
            Dim MainTableCell As TableCell = Nothing


            'Body
            Dim ContainerTable As New ControlliGrafici.ScrollTable(Login, ClientID, "containerprogramprod", 900, False, 0, True, True)
            Controls.Add(ContainerTable)


            MainTable = New Table
            MainTable.Width = Unit.Percentage(100)

            'Creazione della riga
            MainTableRow = New TableRow()

            'Creazione della cella Ordini
            MainTableCell = New TableCell()
            ' The layout is split 20/80 between the orders column and the schedule column.
            MainTableCell.Width = Unit.Percentage(20)
            MainTableCell.VerticalAlign = VerticalAlign.Top
            If Not ElencoImpianti Is DBNull.Value AndAlso Not ElencoImpianti Is Nothing AndAlso ElencoImpianti.Count > 0 Then
                ' The orders cell spans as many rows as there are plants.
                MainTableCell.RowSpan = ElencoImpianti.Count
            End If

            ' The orders list is built for RepartoProd, which may be an empty string when no
            ' department is selected.
            MainTableCell.Controls.Add(StampaTabella_Ordini(DBAzienda, RepartoProd))

            MainTableRow.Cells.Add(MainTableCell)

            'Creazione cella schedulazione
            MainTableCell = New TableCell()
            MainTableCell.Width = Unit.Percentage(80)
            MainTableCell.VerticalAlign = VerticalAlign.Top


            'Inizializza la tabella generale
            If Not ElencoImpianti Is DBNull.Value AndAlso Not ElencoImpianti Is Nothing AndAlso ElencoImpianti.Count > 0 Then
                'Loop su tutti gli impianti associati
                For Each ImpiantoAssociato As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione In ElencoImpianti
                    'Tabella contenitore della settimana dell'impianto
                    TabellaSchedulazione = New Table
                    TabellaSchedulazione.Width = Unit.Percentage(100)

                    'Creazione della riga
                    RigaTabella = New TableRow()

                    'Creazione della cella settimana
                    CellaTabella = New TableCell()
                    CellaTabella.Controls.Add(StampaTabella_Settimana(DBAzienda, DataPeriodo, CalendarioFestivita, ImpiantoAssociato))
                    RigaTabella.Cells.Add(CellaTabella)

                    'Chiude la riga
                    TabellaSchedulazione.Rows.Add(RigaTabella)

                    MainTableCell.Controls.Add(TabellaSchedulazione)
                Next
            Else
                'Tabella contenitore del messaggio
                TabellaSchedulazione = New Table
                TabellaSchedulazione.Width = Unit.Percentage(100)

                'Creazione della riga
                RigaTabella = New TableRow()

                'Creazione della cella messaggio
                CellaTabella = New TableCell()

                'Messaggio informativo sulla schedulazione
                If Language.ContainsKey("scegliereparto") Then
                    CellaTabella.Text = Language("scegliereparto")
                Else
                    CellaTabella.Text = "Scegli un reparto per visualizzare i dati"
                End If

                RigaTabella.Cells.Add(CellaTabella)

                'Chiude la riga
                TabellaSchedulazione.Rows.Add(RigaTabella)
                MainTableCell.Controls.Add(TabellaSchedulazione)
            End If

            MainTableRow.Cells.Add(MainTableCell)
            MainTable.Rows.Add(MainTableRow)

            ContainerTable.Body = MainTable

            'Inserisce keyboard manager
            Dim Actions As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction = New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction()
            ' Pressing Enter triggers the element with ID ClientID_ButtonCerca, which relies on
            ' the fixed ID set in Page_Init.
            Actions.EnterKey = ClientID & "_ButtonCerca"

            Dim KeyboardManager As ControlliGrafici.KeyboardManager
            KeyboardManager = New ControlliGrafici.KeyboardManager(Login, Actions, "programprod")
            Controls.Add(KeyboardManager)

            ' The connection is closed on success. The Finally closes it again only if an
            ' exception left it open.
            DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then
                DBAzienda.Close()
            End If
        End Try
    End Sub
#End Region

End Class
