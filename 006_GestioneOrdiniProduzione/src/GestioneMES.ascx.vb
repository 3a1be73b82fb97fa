' Renders a dashboard of production plants with their work queues and machine controls, in two
' passes chosen by the azione request value. The first request gets three empty DIV containers
' plus a script that posts back with azione=caricatabella. That second request opens one ODBC
' connection and builds the toolbar, a header and a grid of plant cards, and the response fills
' the first container. Each card chains helper methods that share the open connection and the
' settings loaded by InizializzaValori, which must run before any rendering method. Card and
' toolbar buttons post Ajax requests that carry the container IDs and the current mode added by
' GeneraUrl, and an optional timer repeats the table load.
Imports System.Web.UI

Public Class GestioneMES
    Inherits System.Web.UI.UserControl


#Region "Private Properties"

    ''' <summary>
    ''' Session login structure cast in Page_Load; its Lingua, Utente, Azienda, DBAziendaString and
    ''' Icona feed the dictionary lookup, error logging, the company filter in every queue query,
    ''' the database connection and the header icon.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from Login in Page_Load before the Try, so every catch block in this control
    ''' can call its LogRecord.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Text resources keyed by lowercase words; each lookup in this control checks ContainsKey
    ''' first and falls back to the key itself, so a missing entry shows a word such as "aggiorna"
    ''' instead of throwing.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Settings tied to the user profile for the app named in the request; for the decimals and
    ''' cards-per-row settings it is read after ListaParametri, so a value here overrides the
    ''' application one.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Application parameters for the app in the request, looked up with uppercase keys; the
    ''' display flags, the refresh period and the refresh switch come only from this list.
    ''' </summary>
    Private ListaParametri As Generic.Dictionary(Of String, String)

    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche

    Private FormatoDecimali As System.Globalization.NumberFormatInfo
    ''' <summary>
    ''' Decimal places used in the "N" format strings for quantities, hours and weight; 2 unless a
    ''' setting overrides it.
    ''' </summary>
    Private NumeroDecimali As Integer

    ''' <summary>
    ''' Number of plant cards per grid row; it is also the divisor for each card's width percentage,
    ''' so 4 gives 25% cells and 3 gives 33.33% cells.
    ''' </summary>
    Private NumeroElePerRiga As Integer
    ''' <summary>
    ''' Auto-refresh period in minutes, turned into milliseconds for setInterval in
    ''' AutoReloadGestioneMES; only positive values are accepted from the parameters.
    ''' </summary>
    Private MinutiIntervalloRefresh As Decimal

#End Region

#Region "Inherits Methods"

    ''' <summary>
    ''' Fixing the control ID before child controls are created makes ClientID build on a known
    ''' name, so the element IDs written into scripts, such as the _Container1 and _DropModalita
    ''' suffixes, match the elements the browser receives.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ID = "GestioneMES"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' istanzio TelnoVan
        Login = CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)
        ' Created outside the Try because the catch below calls it to log any failure of the
        ' branches that follow.
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            ' recupero gestore dizionari, e dizionario caricamento pagina
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")

            ' inizializzo le variabili globali 
            InizializzaValori()

            ' eseguo l'azione richiesta
            Select Case (Request("azione") & "").Trim.ToLower
                ' Sent by the script emitted in GeneraContainer, by the toolbar refresh button and
                ' by the auto-refresh timer; the response is the content that replaces Container1.
                ' The value is trimmed and lowercased before the compare, so "CaricaTabella"
                ' matches too.
                Case "caricatabella"
                    StampaTabella()

                ' Sent by the toolbar desktop button; the response holds only a redirect script.
                Case "tornaadesktop"
                    TornaADesktop()

                ' A missing or unknown azione, which includes the first request for the page,
                ' builds the empty containers and the script that triggers the "caricatabella"
                ' request.
                Case Else
                    GeneraContainer()
            End Select
        Catch ex As Exception
            ' Errors from any branch are logged with the user; controls already added before the
            ' failure stay in the response.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Inizializzazioni"

    ''' <summary>
    ''' Loads the per-request settings that every rendering method reads, so it must run before any
    ''' of them. Each setting starts from a hard-coded default, then the application parameters and,
    ''' for some keys, the profile functions may replace it, both lists being fetched for the app
    ''' value in the request.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            ' recupero la lista dei permessi legato all'applicazione e al profilo utente
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)

            ' alloco la classe per gestione funzioni comuni
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            ' FunzioniOrdiniProduzione is used only by the toolbar check for orders without a
            ' plant; FunzioniAnagrafiche supplies the plant list, plant states, automation
            ' configurations, plant records and next queue entries for the cards.
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

            ' recupero il formato per visualizzazione dei valori decimali
            FormatoDecimali = New System.Globalization.NumberFormatInfo
            FormatoDecimali.CurrencyDecimalSeparator = ","

            ' recupero il numeri di decimali
            NumeroDecimali = 2
            ' The value from the profile functions is read second, so it overrides the application
            ' parameter. A non-numeric value is ignored and the value set before it is kept.
            Dim TmpDecimali As Integer = 0
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso Integer.TryParse((ListaParametri.Item("NUMERODECIMALI") & "").Trim, TmpDecimali) Then NumeroDecimali = TmpDecimali
            ' Example: parameter "3" and profile "1" give 1 decimal; parameter "3" and profile "x"
            ' give 3; neither key present keeps 2.
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso Integer.TryParse((ListaFunzioni.Item("NUMERODECIMALI") & "").Trim, TmpDecimali) Then NumeroDecimali = TmpDecimali

            ' recupero il numero di elementi che vogliono visualizzare per riga
            NumeroElePerRiga = 4
            ' Unlike the decimal setting this uses Integer.Parse, so a non-numeric value throws;
            ' the catch logs it and the assignments after it in this method are skipped. Example:
            ' parameter "3" and profile "5" give 5 cards per row; neither key present keeps 4.
            If ListaParametri.ContainsKey("NUMEROELEPERRIGA") AndAlso (ListaParametri.Item("NUMEROELEPERRIGA") & "").Trim <> "" Then NumeroElePerRiga = Integer.Parse(ListaParametri.Item("NUMEROELEPERRIGA"))
            If ListaFunzioni.ContainsKey("NUMEROELEPERRIGA") AndAlso (ListaFunzioni.Item("NUMEROELEPERRIGA") & "").Trim <> "" Then NumeroElePerRiga = Integer.Parse(ListaFunzioni.Item("NUMEROELEPERRIGA"))

            ' recupero dopo quanti minuti fa il refresh della pagina in automatico
            MinutiIntervalloRefresh = 4
            ' Read only from the application parameters, with Decimal.TryParse in the current
            ' culture. Example: "1.5" in a culture using the dot gives 1.5 minutes; "0", "-2" or
            ' text leave the default of 4.
            If ListaParametri.ContainsKey("MINUTIINTERVALLOREFRESH") AndAlso (ListaParametri.Item("MINUTIINTERVALLOREFRESH") & "").Trim <> "" Then
                Dim TmpVal As Decimal = 0
                If Decimal.TryParse((ListaParametri.Item("MINUTIINTERVALLOREFRESH") & "").Trim, TmpVal) Then
                    ' Zero and negative values are rejected because the value becomes the
                    ' setInterval delay.
                    If TmpVal > 0 Then MinutiIntervalloRefresh = TmpVal
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Generazione pagina"

    ''' <summary>
    ''' Builds the shell sent on the first request: three empty DIVs whose client IDs are ClientID
    ''' plus _Container1, _Container2 and _Container3, a script that loads the table into
    ''' Container1, and, unless a parameter turns it off, the refresh timer.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            ' creo i vari container necessari
            Dim Container As System.Web.UI.HtmlControls.HtmlGenericControl
            ' container principale deve sempre esserci    (così la pagina la posso aggiornare sempre, se manca crea problemi)
            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container1"
            Controls.Add(Container)
            ' container per eventuali messaggi, visualizzata sopra il container principale
            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container2"
            Controls.Add(Container)
            ' container per eventuali messaggi, visualizzata sotto il container principale
            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container3"
            Controls.Add(Container)

            ' aggiungo richiamo ajax per caricare la pagina interna
            Dim Url As String = "app=" & ValoreRichiestaUrl("app")
            Url += "&page=" & ValoreRichiestaUrl("page")
            Url += "&azione=caricatabella"
            Url += "&container1=" & ClientID & "_Container1"
            Url += "&container2=" & ClientID & "_Container2"
            Url += "&container3=" & ClientID & "_Container3"

            Dim Scripts As System.Web.UI.HtmlControls.HtmlGenericControl = New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The script runs as the page loads and posts the query string, writing the response
            ' into Container1; the arguments are the query string, the target element ID and the
            ' HTTP method, in that order.
            Scripts.InnerHtml = "AjaxExecute('" & Url & "','" & ClientID & "_Container1','POST');"
            Controls.Add(Scripts)

            ' aggiungo reload automatico della pagina ogni intervallo di tempo specificcato
            Dim AbilitaAutoReload As Boolean = True
            ' The key must match the parameter name exactly as written. Boolean.Parse accepts only
            ' "true" or "false" in any letter case; another value throws, the catch logs it, and
            ' no timer is added although the load script is already in place. A missing or blank
            ' value keeps auto-refresh on.
            Dim DisabilitaAutoReload As Boolean = If(ListaParametri.ContainsKey("DISABIILITAAUTOREFRESH") AndAlso (ListaParametri.Item("DISABIILITAAUTOREFRESH") & "").Trim <> "", Boolean.Parse((ListaParametri.Item("DISABIILITAAUTOREFRESH") & "").Trim), False)
            If DisabilitaAutoReload Then AbilitaAutoReload = False
            If AbilitaAutoReload Then
                ' Only this first-pass render adds the timer; the "caricatabella" responses it
                ' triggers do not call it, so one interval runs per page view.
                AutoReloadGestioneMES()
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the content for an azione=caricatabella request on one ODBC connection that is opened
    ''' here, passed to each step and closed at the end. The call order toolbar, header, body sets
    ''' the order in which the parts appear in the response.
    ''' </summary>
    Private Sub StampaTabella()
        Dim DBData As New Odbc.OdbcConnection
        Try
            ' associo la stringa per la connessione
            DBData.ConnectionString = Login.DBAziendaString
            ' A failure to open jumps straight to the catch, so nothing is rendered and the error
            ' is logged.
            DBData.Open()

            ' preparo la toolbar da stampare
            StampaTabella_ToolBar(DBData)

            ' preparo la prima parte di tabella
            StampaTabella_Intestazione(DBData)

            ' stampo la part della tabella in cui insedio tutti gli articoli 
            StampaTabella_Corpo(DBData)

            ' inserisco il controllo per la gestione dei tasti rapidi
            Dim Buttons As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Maps the Enter key to an element ID built from ClientID; the manager is added after
            ' the body, so it is the last control in the response.
            Buttons.EnterKey = ClientID & "_ButtonCerca"
            Dim Manager As New ControlliGrafici.KeyboardManager(Login, Buttons, "gestionemes")
            Controls.Add(Manager)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Controllo lo stato del database, se è diverso da chiuso, allora provo a chiuderlo (giusto x sicurezza)
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the toolbar with refresh, delete-completed, an optional warning for orders without a
    ''' plant and back-to-desktop buttons, plus the mode drop-down as its caption. Each button posts
    ''' through AjaxExecute, aiming its answer at Container1 or Container2 by the IDs this request
    ''' received.
    ''' </summary>
    Private Sub StampaTabella_ToolBar(ByRef DBData As Odbc.OdbcConnection)
        Try
            ' preparo la toolbar 
            Dim TmpToolBar As New ControlliGrafici.ToolBar(Login, "toolgestionemes", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            TmpToolBar.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard

            Dim Testo, Url As String
            Testo = ""
            Url = ""

            ' bottone per aggiornare la pagina
            If Language.ContainsKey("aggiorna") Then Testo = Language.Item("aggiorna") Else Testo = "aggiorna"
            Url = "app=" & ValoreRichiestaUrl("app")
            Url += "&page=" & ValoreRichiestaUrl("page")
            ' Reuses the current azione, which is caricatabella when reached through
            ' StampaTabella, so pressing the button repeats the same load into Container1.
            Url += "&azione=" & ValoreRichiestaUrl("azione")

            ' Adds the container IDs and a live read of the mode drop-down, so a refresh keeps the
            ' mode currently selected.
            GeneraUrl(Url)

            ' GeneraUrl's tail closes the quote opened before the URL, concatenates the drop-down
            ' value and opens a new quote, which the quote written right after the URL closes,
            ' giving 'app=...&modalitames='+ encodeURIComponent(...) +''. The container ID goes
            ' through ValoreRichiestaScript because it sits inside a quoted script argument.
            TmpToolBar.AddButton("AjaxExecute('" & Url & "','" & ValoreRichiestaScript("container1") & "','POST');", "ButtonRefresh", Testo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            ' permetto di eliminare i programmi completati
            If Language.ContainsKey("eliminacompletati") Then Testo = Language.Item("eliminacompletati") Else Testo = "eliminacompletati"
            Url = "app=" & ValoreRichiestaUrl("app")
            ' Page 2 and the action are fixed; the answer goes to Container2, the message area
            ' above the table.
            Url += "&page=2"
            Url += "&azione=eliminacompletati"
            GeneraUrl(Url)

            TmpToolBar.AddButton("AjaxExecute('" & Url & "','" & ValoreRichiestaScript("container2") & "','POST');", "ButtonDelete", Testo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            ' se ci sono ordini senza impianto, faccio vedere il bottone che me lo dice, se clicco allora me lo fa vedere a parte
            If FunzioniOrdiniProduzione.ControllaPresenzaOrdiniMESSenzaImpianto(DBData) Then
                If Language.ContainsKey("at_presenzaordinisenzaimpianto") Then Testo = Language.Item("at_presenzaordinisenzaimpianto") Else Testo = "at_presenzaordinisenzaimpianto"
                Url = "app=" & ValoreRichiestaUrl("app")
                Url += "&page=2"
                Url += "&azione=ordinisenzaimpianto"
                GeneraUrl(Url)

                TmpToolBar.AddButton("AjaxExecute('" & Url & "','" & ValoreRichiestaScript("container2") & "','POST');", "ButtonError", "<font class='RedCell'>" & Testo & "</font>", Nothing, Nothing)
            End If

            If Language.ContainsKey("tornaadesktop") Then Testo = Language.Item("tornaadesktop") Else Testo = "tornaadesktop"
            Url = "app=" & ValoreRichiestaUrl("app")
            Url += "&page=" & ValoreRichiestaUrl("page")
            ' No GeneraUrl call here, so this request carries no container IDs and no mode; the
            ' "tornaadesktop" answer only needs the app value.
            Url += "&azione=tornaadesktop"


            TmpToolBar.AddButton("AjaxExecute('" & Url & "','" & ValoreRichiestaScript("container1") & "','POST');", "ButtonDesktop", Testo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            ' StampaTabella_ToolBar_Caption returns Nothing when it fails, and that value is
            ' assigned as it is.
            TmpToolBar.Caption = StampaTabella_ToolBar_Caption()

            Controls.Add(TmpToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row table with a label and the mode drop-down. The empty value means open
    ''' entries only and "completa" means finished ones are included, as filtered in
    ''' StampaTabella_Corpo_SchedaImpianto_Coda_Dati.
    ''' </summary>
    Private Function StampaTabella_ToolBar_Caption() As WebControls.Table
        Try
            Dim Tabella As New WebControls.Table
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 1

            Dim Riga As WebControls.TableRow
            Dim Cella As WebControls.TableCell

            Riga = New WebControls.TableRow()

            Cella = New WebControls.TableCell
            Dim TmpLab1 As New WebControls.Label
            TmpLab1.CssClass = "LabelBlue"
            If Language.ContainsKey("modalita") Then TmpLab1.Text = Language("modalita") Else TmpLab1.Text = "modalita"
            Cella.Controls.Add(TmpLab1)
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Dim CmbModalita As New WebControls.DropDownList
            ' This ID gives the client ID ClientID_DropModalita, which GeneraUrl and
            ' AutoReloadGestioneMES read in script to send the selected mode.
            CmbModalita.ID = "DropModalita"
            CmbModalita.CssClass = "InputWhite"
            ' imposto i valori della combo
            Dim Scelta As New WebControls.ListItem
            If Language.ContainsKey("aperti") Then Scelta.Text = Language.Item("aperti") Else Scelta.Text = "aperti"
            Scelta.Value = ""
            CmbModalita.Items.Add(Scelta)
            Scelta = New WebControls.ListItem
            If Language.ContainsKey("completa") Then Scelta.Text = Language.Item("completa") Else Scelta.Text = "completa"
            Scelta.Value = "completa"
            CmbModalita.Items.Add(Scelta)

            ' Restores the mode sent by the previous request. A value matching neither item value
            ' makes SelectedValue throw ArgumentOutOfRangeException, so the catch logs it and the
            ' function returns Nothing.
            If (Request("modalitames") & "").Trim <> "" Then CmbModalita.SelectedValue = (Request("modalitames") & "").Trim

            Dim Url As String = "app=" & ValoreRichiestaUrl("app")
            Url += "&page=" & ValoreRichiestaUrl("page")
            Url += "&azione=" & ValoreRichiestaUrl("azione")
            GeneraUrl(Url)

            ' Changing the mode reloads the whole window instead of making an Ajax call,
            ' requesting default.aspx with the same app, page and azione. The GeneraUrl tail
            ' breaks out of the quoted 'default.aspx?...' literal to append the newly selected
            ' value, e.g. ...&modalitames=completa.
            CmbModalita.Attributes.Add("onchange", "window.location.href = 'default.aspx?" & Url & "'")
            Cella.Controls.Add(CmbModalita)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers receive Nothing on failure.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the page header row: the user's icon CSS class in a 60-pixel cell and the localized
    ''' explanation text beside it.
    ''' </summary>
    Private Sub StampaTabella_Intestazione(ByRef DBData As Odbc.OdbcConnection)
        Try
            Dim Tabella As New WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            ' creo la riga/cella e informazioni ricerca 
            Dim Cella As WebControls.TableCell
            Dim Riga As New WebControls.TableRow

            Cella = New WebControls.TableCell
            Cella.Width = WebControls.Unit.Pixel(60)
            Dim ImageFunzione As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' Login.Icona is appended after IconDiv as extra CSS classes on the same element.
            ImageFunzione.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(ImageFunzione)
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegestionemes") Then Cella.Text = Language.Item("spiegazionegestionemes") Else Cella.Text = "spiegazionegestionemes"
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out one card per plant in a grid of NumeroElePerRiga columns, filling rows left to
    ''' right and starting a new row after each full one. Example: 6 plants with 4 per row give a
    ''' full row of 4 cards and a second row of 2 cards plus 2 empty padding cells.
    ''' </summary>
    Private Sub StampaTabella_Corpo(ByRef DBData As Odbc.OdbcConnection)
        Try
            Dim Tabella As New WebControls.Table
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Tabella.Width = WebControls.Unit.Percentage(100)

            Dim Riga As WebControls.TableRow = Nothing
            Dim NumColonne As Integer = 0
            Dim PrimoElemento As Boolean = True
            Dim MostraCommessa As Boolean = False
            Dim MostraTotOre As Boolean = False
            Dim MostraTotPeso As Boolean = False
            Dim MostraQtaOri As Boolean = True
            ' recupero i parametri
            If ListaParametri.ContainsKey("MOSTRACOMMESSA") AndAlso (ListaParametri.Item("MOSTRACOMMESSA") & "").Trim <> "" Then MostraCommessa = Boolean.Parse((ListaParametri.Item("MOSTRACOMMESSA") & "").Trim)
            If ListaParametri.ContainsKey("MOSTRATOTOREMES") AndAlso (ListaParametri.Item("MOSTRATOTOREMES") & "").Trim <> "" Then MostraTotOre = Boolean.Parse((ListaParametri.Item("MOSTRATOTOREMES") & "").Trim)
            If ListaParametri.ContainsKey("MOSTRATOTPESOMES") AndAlso (ListaParametri.Item("MOSTRATOTPESOMES") & "").Trim <> "" Then MostraTotPeso = Boolean.Parse((ListaParametri.Item("MOSTRATOTPESOMES") & "").Trim)
            If ListaParametri.ContainsKey("NASCONDIQTAORIMES") AndAlso (ListaParametri.Item("NASCONDIQTAORIMES") & "").Trim <> "" Then MostraQtaOri = Not Boolean.Parse((ListaParametri.Item("NASCONDIQTAORIMES") & "").Trim)

            ' recupero la lista degli impianti MES
            Dim Lista As ArrayList = FunzioniAnagrafiche.RecuperaListaImpiantiMES(DBData)
            ' A Nothing list is turned into an exception so the catch logs it and no grid is
            ' added; an empty list adds an empty table.
            If Lista Is Nothing Then Throw New Exception("er_RecuperaListaImpiantiMES")

            ' PrimoElemento marks that a new row must be created before the next card; the list
            ' count is passed on so the change-plant buttons know how many plants exist.
            For Each rec As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione In Lista
                If PrimoElemento Then
                    Riga = New WebControls.TableRow
                    PrimoElemento = False
                End If

                ' richiamo la funzione per stampare la scheda impianto 
                StampaTabella_Corpo_SchedaImpianto(DBData, Riga, If(rec.Codice, ""), If(rec.Descrizione, ""), MostraCommessa, MostraTotOre, MostraTotPeso, MostraQtaOri, Lista.Count)

                ' incremento il contatore delle colonne
                NumColonne += 1

                ' controllo che abbia riempito la riga, quindi la aggiuno alla tabella per il ciclo successivo
                If NumColonne = NumeroElePerRiga Then
                    ' Only full rows are added inside the loop; the partial last row is added
                    ' after it.
                    Tabella.Rows.Add(Riga)
                    NumColonne = 0
                    PrimoElemento = True
                End If
            Next

            ' se ci sono elementi, aggiungo la riga alla tabella, perchè è incompleta
            If NumColonne > 0 AndAlso Riga IsNot Nothing Then
                Dim Cella As WebControls.TableCell = Nothing
                ' Pads the last row with empty cells of the same width so the partial row keeps
                ' the column widths; with 2 of 4 cards placed, i runs from 2 to 3 and adds two
                ' cells.
                For i As Integer = NumColonne To NumeroElePerRiga - 1
                    Cella = New WebControls.TableCell
                    ' The / operator divides as floating point here, so 3 per row gives 33.33%
                    ' rather than 33%.
                    Cella.Width = WebControls.Unit.Percentage(100 / NumeroElePerRiga)
                    Riga.Cells.Add(Cella)
                Next
                Tabella.Rows.Add(Riga)
            End If

            ' aggiungo la tabella alla pagina
            Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one plant card: a four-row table of name, status, queue and command buttons inside a
    ''' containerMES div, appended as a single cell to the row passed in. State and automation
    ''' config are looked up only when the plant code is non-blank; otherwise the newly created
    ''' default objects are used.
    ''' </summary>
    Private Sub StampaTabella_Corpo_SchedaImpianto(ByRef DBData As Odbc.OdbcConnection, ByRef Row As WebControls.TableRow, CodImpianto As String, DescImpianto As String, MostraCommessa As Boolean, MostraTotOre As Boolean, MostraTotPeso As Boolean, MostraQtaOri As Boolean, NumTotImpianti As Integer)
        Try
            Dim Cell As New WebControls.TableCell
            Cell.HorizontalAlign = WebControls.HorizontalAlign.Center
            Cell.VerticalAlign = WebControls.VerticalAlign.Top
            ' Same width as the padding cells added by StampaTabella_Corpo, so cards and padding
            ' line up.
            Cell.Width = WebControls.Unit.Percentage(100 / NumeroElePerRiga)

            Dim DivContainer As New HtmlControls.HtmlGenericControl("div")
            DivContainer.Attributes.Add("class", "containerMES")

            ' imposto la struttura della pagina, con divisione delle aree e compilazione dati
            Dim TmpTable As New WebControls.Table
            TmpTable.CellSpacing = 0
            TmpTable.CellPadding = 0
            TmpTable.Width = WebControls.Unit.Percentage(100)
            TmpTable.CssClass = "TableGenericaGrigia"

            ' stampo la prima area che contiene il nome dell'impianto
            Dim TmpRow As New WebControls.TableRow
            Dim TmpCell As New WebControls.TableCell

            StampaTabella_Corpo_SchedaImpianto_Intestazione(DBData, TmpCell, CodImpianto, DescImpianto)

            ' aggiungo la cella
            TmpRow.Cells.Add(TmpCell)
            TmpTable.Rows.Add(TmpRow)

            ' recupero lo stato operativo e produttivo dell'impianto in esame
            Dim ObjStato As New PWKernel.FunzioniAnagrafiche.StatoImpianto
            If (CodImpianto & "").Trim <> "" Then ObjStato = FunzioniAnagrafiche.RecuperaStatoImpianto(DBData, (CodImpianto & "").Trim)

            ' recupero l'impianto automatico a cui è legato il codice impianto specificato
            Dim ConfigImpianto As New PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto
            If (CodImpianto & "").Trim <> "" Then ConfigImpianto = FunzioniAnagrafiche.RecuperaConfigImpiantoAutoDaImpianto(DBData, CodImpianto)

            ' StatoOpe drives only the command buttons; InfoStato and the queue still get the raw
            ' ObjStato. When LanciaXComando is False and the state is neither alarm nor undefined,
            ' the state is recomputed from the operating mode: Off gives Fermo, Stop gives
            ' Stoppato, Pausa gives Pausa, Play gives Elaborazione, and any other mode keeps
            ' StatoOper. Example: StatoOper Elaborazione with mode Pausa shows the Pausa buttons.
            Dim StatoOpe As PWKernel.FunzioniAnagrafiche.StatoOperativo = ObjStato.StatoOper
            If Not ConfigImpianto.LanciaXComando AndAlso ObjStato.StatoOper <> PWKernel.FunzioniAnagrafiche.StatoOperativo.InAllarme AndAlso ObjStato.StatoOper <> PWKernel.FunzioniAnagrafiche.StatoOperativo.NonDefinito Then
                Select Case ObjStato.ModOper
                    Case PWKernel.FunzioniAnagrafiche.ModalitaOperativa.Off
                        StatoOpe = PWKernel.FunzioniAnagrafiche.StatoOperativo.Fermo
                    Case PWKernel.FunzioniAnagrafiche.ModalitaOperativa.Stop
                        StatoOpe = PWKernel.FunzioniAnagrafiche.StatoOperativo.Stoppato
                    Case PWKernel.FunzioniAnagrafiche.ModalitaOperativa.Pausa
                        StatoOpe = PWKernel.FunzioniAnagrafiche.StatoOperativo.Pausa
                    Case PWKernel.FunzioniAnagrafiche.ModalitaOperativa.Play
                        StatoOpe = PWKernel.FunzioniAnagrafiche.StatoOperativo.Elaborazione
                End Select
            End If

            TmpRow = New WebControls.TableRow
            TmpCell = New WebControls.TableCell
            StampaTabella_Corpo_SchedaImpianto_InfoStato(DBData, TmpCell, ConfigImpianto, ObjStato)

            ' aggiungo la cella
            TmpRow.Cells.Add(TmpCell)
            TmpTable.Rows.Add(TmpRow)

            TmpRow = New WebControls.TableRow
            TmpCell = New WebControls.TableCell
            StampaTabella_Corpo_SchedaImpianto_Coda(DBData, TmpCell, CodImpianto, ConfigImpianto, ObjStato, MostraCommessa, MostraTotOre, MostraTotPeso, MostraQtaOri, NumTotImpianti)

            ' aggiungo la cella
            TmpRow.Cells.Add(TmpCell)
            TmpTable.Rows.Add(TmpRow)

            TmpRow = New WebControls.TableRow
            TmpCell = New WebControls.TableCell
            ' The fourth row is added even when empty, so each card that renders has four rows;
            ' buttons need a configured plant code, DisabilitaComandi False and a raw state other
            ' than NonDefinito.
            If (ConfigImpianto.CodiceImpianto & "").Trim <> "" Then
                If Not ConfigImpianto.DisabilitaComandi AndAlso ObjStato.StatoOper <> PWKernel.FunzioniAnagrafiche.StatoOperativo.NonDefinito Then StampaTabella_Corpo_SchedaImpianto_Coda_Controlli(DBData, TmpCell, ConfigImpianto, ObjStato, StatoOpe)
            End If

            ' aggiungo la cella
            TmpRow.Cells.Add(TmpCell)
            TmpTable.Rows.Add(TmpRow)

            ' aggiungo il div e la tabella
            DivContainer.Controls.Add(TmpTable)
            Cell.Controls.Add(DivContainer)

            ' aggiungo la cella alla riga
            Row.Cells.Add(Cell)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the card title: a localized label cell at 30% and a value cell at 70%. Example: code
    ''' "P1" and description "Press" give "P1 - Press"; only a description gives "Press"; both blank
    ''' leave the value cell empty.
    ''' </summary>
    Private Sub StampaTabella_Corpo_SchedaImpianto_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef CellPrinc As WebControls.TableCell, CodImpianto As String, DescImpianto As String)
        Try
            Dim TmpTable As New WebControls.Table
            TmpTable.CellSpacing = 0
            TmpTable.CellPadding = 0
            TmpTable.CssClass = "WhiteTable"

            ' imposto l'intestazione impianto
            Dim TmpRow As New WebControls.TableRow
            Dim TmpCell As New WebControls.TableCell
            TmpCell.Width = WebControls.Unit.Percentage(30)
            TmpCell.CssClass = "BlueCell"
            If Language.ContainsKey("impianto") Then TmpCell.Text = Language.Item("impianto") Else TmpCell.Text = "impianto"
            TmpRow.Cells.Add(TmpCell)

            ' aggiungo il codice e la descrizione dell'impianto
            TmpCell = New WebControls.TableCell
            TmpCell.Width = WebControls.Unit.Percentage(70)
            If (CodImpianto & "").Trim <> "" Then TmpCell.Text = (CodImpianto & "").Trim
            If (DescImpianto & "").Trim <> "" Then
                If (CodImpianto & "").Trim <> "" Then
                    TmpCell.Text &= " - " & (DescImpianto & "").Trim
                Else
                    TmpCell.Text = (DescImpianto & "").Trim
                End If
            End If
            TmpRow.Cells.Add(TmpCell)

            ' aggiungo la riga
            TmpTable.Rows.Add(TmpRow)

            ' aggiungo la tabella creata alla cella passata come campo
            CellPrinc.Controls.Add(TmpTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the status row: a label cell, the device status text, and a right-aligned cell
    ''' holding the state icon and the queue button.
    ''' </summary>
    Private Sub StampaTabella_Corpo_SchedaImpianto_InfoStato(ByRef DBData As Odbc.OdbcConnection, ByRef CellPrinc As WebControls.TableCell, ObjConf As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto, ObjStato As PWKernel.FunzioniAnagrafiche.StatoImpianto)
        Try
            Dim TmpTable As New WebControls.Table
            TmpTable.CellSpacing = 0
            TmpTable.CellPadding = 0
            TmpTable.CssClass = "WhiteTable"

            ' creo la prima riga che contiene lo sato dispositivo
            Dim TmpRow As New WebControls.TableRow
            Dim TmpCell As New WebControls.TableCell
            TmpCell.CssClass = "BlueCell"
            TmpCell.VerticalAlign = WebControls.VerticalAlign.Top
            TmpCell.Width = WebControls.Unit.Percentage(30)
            If Language.ContainsKey("statodisp") Then TmpCell.Text = Language.Item("statodisp") Else TmpCell.Text = "statodisp"
            If Language.ContainsKey("statodispositivo") Then TmpCell.ToolTip = Language.Item("statodispositivo") Else TmpCell.ToolTip = "statodispositivo"
            TmpRow.Cells.Add(TmpCell)

            TmpCell = New WebControls.TableCell
            TmpCell.Width = WebControls.Unit.Percentage(60)
            TmpCell.VerticalAlign = WebControls.VerticalAlign.Top
            TmpCell.CssClass = "textTruncate"

            ' Status text and styling appear only when StatoDisp is non-blank; only the alarm
            ' state adds RedCell, while the other cases leave the style unchanged.
            If (ObjStato.StatoDisp & "").Trim <> "" Then
                Select Case ObjStato.StatoOper
                    Case PWKernel.FunzioniAnagrafiche.StatoOperativo.InAllarme
                        TmpCell.CssClass &= " RedCell"
                    Case PWKernel.FunzioniAnagrafiche.StatoOperativo.NonDefinito
                    Case Else
                End Select

                ' The whole validated text becomes the tooltip; a status with a line break shows
                ' only the part before it followed by " ...".
                Dim TmpString As String = Utility.ValidateString((ObjStato.StatoDisp & "").Trim, 11)
                TmpCell.ToolTip = TmpString
                If TmpString.IndexOf(Environment.NewLine) <> -1 Then
                    TmpCell.Text = TmpString.Split(Environment.NewLine)(0) & " ..."
                Else
                    TmpCell.Text = TmpString
                End If
            End If

            TmpRow.Cells.Add(TmpCell)

            ' Aggiungo i tasti jog per lo spostamento, e mostro solo se sono connesso e c'è uno stato operativo specificato
            TmpCell = New WebControls.TableCell
            TmpCell.Width = WebControls.Unit.Percentage(10)
            TmpCell.VerticalAlign = WebControls.VerticalAlign.Top
            TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Right
            TmpCell.Style.Add("white-space", "nowrap")

            ' Aggiungo stato
            Dim Button As HtmlControls.HtmlInputButton = Nothing
            ' Both buttons need a non-blank plant code in the state record.
            If (ObjStato.Codice & "") <> "" Then
                Button = New HtmlControls.HtmlInputButton

                Dim Classe As String = ""
                Dim Titolo As String = ""
                ' Maps each operating state to an icon class and a localized tooltip; a state
                ' outside these cases leaves Classe blank, and then no icon is added.
                Select Case ObjStato.StatoOper
                    Case PWKernel.FunzioniAnagrafiche.StatoOperativo.Fermo
                        Classe = "ButtonLogOut"
                        If Language.ContainsKey("fermo") Then Titolo = Language.Item("fermo") Else Titolo = "fermo"
                    Case PWKernel.FunzioniAnagrafiche.StatoOperativo.Elaborazione
                        Classe = "ButtonLoadingGreen"
                        If Language.ContainsKey("elaborazione") Then Titolo = Language.Item("elaborazione") Else Titolo = "elaborazione"
                    Case PWKernel.FunzioniAnagrafiche.StatoOperativo.InAllarme
                        Classe = "ButtonError"
                        If Language.ContainsKey("inallarme") Then Titolo = Language.Item("inallarme") Else Titolo = "inallarme"
                    Case PWKernel.FunzioniAnagrafiche.StatoOperativo.Stoppato
                        Classe = "ButtonStop"
                        If Language.ContainsKey("stoppato") Then Titolo = Language.Item("stoppato") Else Titolo = "stoppato"
                    Case PWKernel.FunzioniAnagrafiche.StatoOperativo.Pausa
                        Classe = "ButtonPause"
                        If Language.ContainsKey("pausa") Then Titolo = Language.Item("pausa") Else Titolo = "pausa"
                    Case PWKernel.FunzioniAnagrafiche.StatoOperativo.NonDefinito
                        ' devo vedere se sto comunque lavorando, oppure se mi sono solo perso l'ordine 
                        Classe = "ButtonConnectionError"
                        If Language.ContainsKey("at_impossibilecollegarsi") Then Titolo = Language.Item("at_impossibilecollegarsi") Else Titolo = "at_impossibilecollegarsi"
                End Select

                If (Classe & "").Trim <> "" Then
                    Button.Attributes.Add("class", (Classe & "").Trim)
                    If (Titolo & "").Trim <> "" Then Button.Attributes.Add("title", (Titolo & "").Trim)
                    TmpCell.Controls.Add(Button)
                End If

                ' Aggiungo bottone per la gestione della coda
                If Not ObjConf.DisabilitaCoda Then
                    Button = New HtmlControls.HtmlInputButton
                    Button.Attributes.Add("class", "ButtonQueue")
                    If Language.ContainsKey("modificacoda") Then Button.Attributes.Add("title", Language.Item("modificacoda")) Else Button.Attributes.Add("title", "modificacoda")

                    Dim Url As String = "app=" & ValoreRichiestaUrl("app")
                    Url += "&page=2"
                    Url += "&azione=gestiscicoda"
                    Url += "&codimp=" & System.Web.HttpUtility.UrlEncode(ObjStato.Codice & "")
                    GeneraUrl(Url)

                    Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "', '" & ValoreRichiestaScript("container2") & "', 'POST');")
                    TmpCell.Controls.Add(Button)
                End If
            End If

            TmpRow.Cells.Add(TmpCell)

            ' aggiungo la riga
            TmpTable.Rows.Add(TmpRow)

            ' aggiungo la tabella creata alla cella passata come campo
            CellPrinc.Controls.Add(TmpTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the queue in a scrolling table whose header and body come from two methods given the
    ''' same column flags, so their column widths line up; the plant code in the ID gives each plant
    ''' its own scroll table ID.
    ''' </summary>
    Private Sub StampaTabella_Corpo_SchedaImpianto_Coda(ByRef DBData As Odbc.OdbcConnection, ByRef CellPrinc As WebControls.TableCell, CodImpianto As String, ObjConfig As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto, ObjStato As PWKernel.FunzioniAnagrafiche.StatoImpianto, MostraCommessa As Boolean, MostraTotOre As Boolean, MostraTotPeso As Boolean, MostraQtaOri As Boolean, NumTotImpianti As Integer)
        Try
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, ClientID, "ScrollTable_" & CodImpianto, 169, True, 0, True, True)

            ' aggiungo intestazione e dati della coda
            ScrollTable.Header = StampaTabella_Corpo_SchedaImpianto_Coda_Header(MostraCommessa, MostraTotOre, MostraTotPeso, MostraQtaOri)
            ScrollTable.Body = StampaTabella_Corpo_SchedaImpianto_Coda_Dati(DBData, ObjConfig, ObjStato, MostraCommessa, MostraTotOre, MostraTotPeso, MostraQtaOri, NumTotImpianti)

            CellPrinc.Controls.Add(ScrollTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the queue header row, whose widths must match
    ''' StampaTabella_Corpo_SchedaImpianto_Coda_Dati. A 63% share is split between the quantity
    ''' columns (40% when the original quantity is shown, else 30%) and the order and job columns,
    ''' while the last three cells take fixed widths of 7%, 7% and 15%.
    ''' </summary>
    Private Function StampaTabella_Corpo_SchedaImpianto_Coda_Header(MostraCommessa As Boolean, MostraTotOre As Boolean, MostraTotPeso As Boolean, MostraQtaOri As Boolean) As WebControls.Table
        Try
            Dim Tabella As New WebControls.Table
            Tabella.Width = WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Tabella.CssClass = "TableGenerica"

            Dim Riga As New WebControls.TableRow()
            Riga.CssClass = "HeaderRow"

            Dim SizeQta As Decimal = 30
            If MostraQtaOri Then SizeQta = 40
            Dim SizeResto As Decimal = 63 - SizeQta
            Dim NumColonne As Integer = 1
            Dim NumQta As Integer = 1

            If MostraCommessa Then NumColonne += 1
            If MostraTotOre Then NumQta += 1
            If MostraTotPeso Then NumQta += 1

            ' Example: original quantity shown, job column on, hours on, weight off gives SizeQta
            ' 40 and SizeResto 23; NumColonne 2 makes each order or job column 11.5%, and NumQta 2
            ' makes each quantity column 20%.
            SizeResto = SizeResto / NumColonne
            SizeQta = SizeQta / NumQta

            Dim Cella As New WebControls.TableHeaderCell
            Cella.Width = WebControls.Unit.Percentage(SizeResto)
            Cella.VerticalAlign = WebControls.VerticalAlign.Middle
            If Language.ContainsKey("ordprz") Then Cella.Text = Language("ordprz") Else Cella.Text = "ordprz"
            If Language.ContainsKey("ordineproduzione") Then Cella.ToolTip = Language("ordineproduzione") Else Cella.ToolTip = "ordineproduzione"
            Riga.Cells.Add(Cella)

            If MostraCommessa Then
                Cella = New WebControls.TableHeaderCell
                Cella.Width = WebControls.Unit.Percentage(SizeResto)
                Cella.VerticalAlign = WebControls.VerticalAlign.Middle
                If Language.ContainsKey("comm") Then Cella.Text = Language("comm") Else Cella.Text = "comm"
                If Language.ContainsKey("commessa") Then Cella.ToolTip = Language("commessa") Else Cella.ToolTip = "commessa"
                Riga.Cells.Add(Cella)
            End If

            Cella = New WebControls.TableHeaderCell
            Cella.Width = WebControls.Unit.Percentage(SizeQta)
            Cella.VerticalAlign = WebControls.VerticalAlign.Middle
            If Language.ContainsKey("qta") Then Cella.Text = Language("qta") Else Cella.Text = "qta"
            If Language.ContainsKey("quantita") Then Cella.ToolTip = Language("quantita") Else Cella.ToolTip = "quantita"
            Riga.Cells.Add(Cella)

            If MostraTotOre Then
                Cella = New WebControls.TableHeaderCell
                Cella.Width = WebControls.Unit.Percentage(SizeQta)
                Cella.VerticalAlign = WebControls.VerticalAlign.Middle
                If Language.ContainsKey("totore") Then Cella.Text = Language("totore") Else Cella.Text = "totore"
                If Language.ContainsKey("totaleore") Then Cella.ToolTip = Language("totaleore") Else Cella.ToolTip = "totaleore"
                Riga.Cells.Add(Cella)
            End If

            If MostraTotPeso Then
                Cella = New WebControls.TableHeaderCell
                Cella.Width = WebControls.Unit.Percentage(SizeQta)
                Cella.VerticalAlign = WebControls.VerticalAlign.Middle
                If Language.ContainsKey("peso") Then Cella.Text = Language("peso") Else Cella.Text = "peso"
                Riga.Cells.Add(Cella)
            End If

            Cella = New WebControls.TableHeaderCell
            Cella.Width = WebControls.Unit.Percentage(7)
            Cella.VerticalAlign = WebControls.VerticalAlign.Middle
            If Language.ContainsKey("ord") Then Cella.Text = Language("ord") Else Cella.Text = "ord"
            If Language.ContainsKey("ordine") Then Cella.ToolTip = Language("ordine") Else Cella.ToolTip = "ordine"
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableHeaderCell
            Cella.Width = WebControls.Unit.Percentage(7)
            Cella.VerticalAlign = WebControls.VerticalAlign.Middle
            If Language.ContainsKey("urg") Then Cella.Text = Language("urg") Else Cella.Text = "urg"
            If Language.ContainsKey("urgenza") Then Cella.ToolTip = Language("urgenza") Else Cella.ToolTip = "urgenza"
            Riga.Cells.Add(Cella)

            Cella = New WebControls.TableHeaderCell
            Cella.Width = WebControls.Unit.Percentage(15)
            Cella.VerticalAlign = WebControls.VerticalAlign.Middle
            If Language.ContainsKey("stato") Then Cella.Text = Language("stato") Else Cella.Text = "stato"
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers receive Nothing on failure.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the queue body for a plant: one row per queue entry, filtered by company and status.
    ''' Extra queries per row fetch the order number, job, hours and weight. An exception in any row
    ''' discards the whole table, because the catch logs it and returns Nothing.
    ''' </summary>
    Private Function StampaTabella_Corpo_SchedaImpianto_Coda_Dati(ByRef DBData As Odbc.OdbcConnection, ObjConfig As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto, ObjStato As PWKernel.FunzioniAnagrafiche.StatoImpianto, MostraCommessa As Boolean, MostraTotOre As Boolean, MostraTotPeso As Boolean, MostraQtaOri As Boolean, NumTotImpianti As Integer) As WebControls.Table
        Try
            Dim Tabella As New WebControls.Table
            Tabella.Width = WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Tabella.CssClass = "CoolGridSmall"
            Dim Riga As WebControls.TableRow = Nothing
            Dim Cella As WebControls.TableCell = Nothing

            ' Same width computation as the header method, so both must change together for the
            ' columns to stay aligned.
            Dim SizeQta As Decimal = 30
            If MostraQtaOri Then SizeQta = 40
            Dim SizeResto As Decimal = 63 - SizeQta
            Dim NumColonne As Integer = 1
            Dim NumQta As Integer = 1

            If MostraCommessa Then NumColonne += 1
            If MostraTotOre Then NumQta += 1
            If MostraTotPeso Then NumQta += 1

            SizeResto = SizeResto / NumColonne
            SizeQta = SizeQta / NumQta

            Dim Button As HtmlControls.HtmlInputButton = Nothing

            Dim ImpPredef As Boolean = False
            ' Recupero l'impianto predefinito
            Dim ObjImpianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, (ObjConfig.CodiceImpianto & "").Trim)

            If (ObjImpianto.Codice & "").Trim <> "" Then
                Dim Query As String = ""
                Dim Cmd As Odbc.OdbcCommand = Nothing

                ' ImpPredef decides whether waiting rows get a "launch next" button. It is
                ' computed only for plants without AutoQueue and with commands enabled, and
                ' becomes True when no waiting entry is already flagged PLAYMANUALE = 1; otherwise
                ' it stays False.
                If Not ObjImpianto.AutoQueue AndAlso Not ObjConfig.DisabilitaComandi Then
                    ' recupero se ci sono ordini eseguibili per questo impianto
                    Query = "SELECT COUNT(*) FROM dt_prz_imp_queue " & _
                        "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                    Query += " AND CODIMP = ?"
                    ' The enum value is written into the SQL text, while company and plant are
                    ' bound as ODBC ? placeholders, which are positional, so the AddWithValue
                    ' calls must follow the order of the ? marks.
                    Query += " AND PRODSTATE = " & PWKernel.FunzioniAnagrafiche.StatoProduzione.DaProcessare
                    Query += " AND PLAYMANUALE = 1"

                    Cmd = New Odbc.OdbcCommand(Query, DBData)
                    Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    Cmd.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((ObjConfig.CodiceImpianto & "").Trim, 4))

                    ' The COUNT(*) scalar is compared with 0 through late binding. Example: two
                    ' entries already flagged for manual play return 2, so ImpPredef is False and
                    ' no launch button is drawn.
                    ImpPredef = (Cmd.ExecuteScalar = 0)
                End If

                ' leggo qual'è il programma da eseguire 
                Dim ProgPrz As PWKernel.FunzioniAnagrafiche.OrdInCoda = FunzioniAnagrafiche.RecuperaProssimoOrdInCoda(DBData, ObjConfig.CodiceImpianto)

                ' recupero il prossimo programma in esecuzione sull'impianto in esame
                Query = "SELECT * FROM dt_prz_imp_queue " & _
                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                Query += " AND CODIMP = ?"
                ' Finished entries are hidden unless the mode is exactly "completa" after
                ' trimming, the value the drop-down sends.
                If (Request("modalitames") & "").Trim <> "completa" Then Query += " AND PRODSTATE <> " & PWKernel.FunzioniAnagrafiche.StatoProduzione.Terminato
                ' Sort: higher PRODSTATE first, then queue position, higher urgency, manual-play
                ' entries, and earliest insert time.
                Query += " ORDER BY PRODSTATE DESC, ORDINE ASC, URG DESC, PLAYMANUALE DESC, INSTIME ASC"

                Cmd = New Odbc.OdbcCommand(Query, DBData)
                Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                Cmd.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((ObjConfig.CodiceImpianto & "").Trim, 4))

                ' The adapter runs the command on the connection that is already open and loads
                ' every row into memory before rendering starts.
                Dim Adpt As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Cmd)
                Dim Tab As New DataTable()
                ' tramite l'adapter vado a popolare la tabella con i risultati
                Adpt.Fill(Tab)

                For Each Rec As Data.DataRow In Tab.Rows
                    ' creo la nuova riga 
                    Riga = New WebControls.TableRow

                    ' Highlights the queue entry FunzioniAnagrafiche reports as next; the > 0 test
                    ' stops a zero key from matching any row.
                    If ProgPrz.KPrgPrz > 0 AndAlso ProgPrz.KPrgPrz = Rec("KPRGPRZ") Then Riga.CssClass = "OrangeRow"

                    Cella = New WebControls.TableCell
                    Cella.CssClass = "textTruncate"
                    Cella.Width = WebControls.Unit.Percentage(SizeResto)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Center
                    ' Rows with an order key show its number, looked up in dt_ordprz by CHIAVE;
                    ' double-clicking opens page 6 for that order in view mode through a
                    ' tab-change script.
                    If Rec("KORD") > 0 Then
                        Cella.CssClass &= " LinkCell"
                        Cella.Text = (Utility.GetCodeValue(DBData, "dt_ordprz", Rec("KORD"), "CHIAVE", "NUMEROORDINE", True, Nothing, "", -1) & "").Trim
                        Cella.ToolTip = Cella.Text
                        Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=" & ValoreRichiestaUrl("app") & "&page=6&chiaveordine=" & Rec("KORD") & "&modalitascheda=visualizza", ""))
                    End If

                    Riga.Cells.Add(Cella)
                    If MostraCommessa Then
                        Cella = New WebControls.TableCell
                        Cella.CssClass = "textTruncate"
                        Cella.Width = WebControls.Unit.Percentage(SizeResto)
                        Cella.HorizontalAlign = WebControls.HorizontalAlign.Center
                        ' Same lookup on the same order key, reading the job code instead of the
                        ' order number; the cell stays empty without an order key.
                        If Rec("KORD") > 0 Then
                            Cella.Text = (Utility.GetCodeValue(DBData, "dt_ordprz", Rec("KORD"), "CHIAVE", "CODICECOMMESSA", True, Nothing, "", -1) & "").Trim
                            Cella.ToolTip = Cella.Text
                        End If

                        Riga.Cells.Add(Cella)
                    End If

                    Cella = New WebControls.TableCell
                    Cella.CssClass = "textTruncate"
                    Cella.Width = WebControls.Unit.Percentage(SizeQta)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
                    ' Example with NumeroDecimali 2: QTA 12.5 and QTAORI 20 give "12.50 / 20.00",
                    ' with separators from the current culture; with the original quantity hidden
                    ' only "12.50" appears. A value Decimal.Parse rejects throws and discards the
                    ' whole table.
                    Cella.Text = Decimal.Parse(Rec("QTA")).ToString("N" & NumeroDecimali) & If(MostraQtaOri, " / " & Decimal.Parse(Rec("QTAORI")).ToString("N" & NumeroDecimali), "")
                    Riga.Cells.Add(Cella)

                    If MostraTotOre Then
                        ' stampo totale ore
                        Query = "SELECT COALESCE(SUM(TOTALEORE), 0) FROM dt_ordprz_ril " & _
                            "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" & _
                            " AND CHIAVEPROGRAMMA = ?"
                        ' One query per row on the shared connection; COALESCE turns an empty sum
                        ' into 0, so a program with no records shows 0.00.
                        Cmd = New Odbc.OdbcCommand(Query, DBData)
                        Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        Cmd.Parameters.AddWithValue("@CHIAVEPROGRAMMA", Rec("KPRGPRZ"))
                        Dim TotTickON As Decimal = Cmd.ExecuteScalar

                        Cella = New WebControls.TableCell
                        Cella.CssClass = "textTruncate"
                        Cella.Width = WebControls.Unit.Percentage(SizeQta)
                        Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
                        Cella.Text = TotTickON.ToString("N" & NumeroDecimali)
                        Riga.Cells.Add(Cella)
                    End If

                    If MostraTotPeso Then
                        ' stampo totale peso
                        Query = "SELECT COALESCE(SUM(PESO), 0) FROM dt_ordprz_ril " & _
                            "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" & _
                            " AND CHIAVEPROGRAMMA = ?"
                        ' Same pattern as the hours total, summing PESO for the row's program key.
                        Cmd = New Odbc.OdbcCommand(Query, DBData)
                        Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                        Cmd.Parameters.AddWithValue("@CHIAVEPROGRAMMA", Rec("KPRGPRZ"))
                        Dim TotPCS As Decimal = Cmd.ExecuteScalar

                        Cella = New WebControls.TableCell
                        Cella.CssClass = "textTruncate"
                        Cella.Width = WebControls.Unit.Percentage(SizeQta)
                        Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
                        Cella.Text = TotPCS.ToString("N" & NumeroDecimali)
                        Riga.Cells.Add(Cella)
                    End If

                    ' stampo codice numero di coda
                    Cella = New WebControls.TableCell
                    Cella.CssClass = "textTruncate"
                    Cella.Width = WebControls.Unit.Percentage(7)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Center
                    ' Shows the stored queue position as it is.
                    Cella.Text = Rec("ORDINE")
                    Riga.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.CssClass = "textTruncate"
                    Cella.Width = WebControls.Unit.Percentage(7)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Center

                    ' stampo urgenza
                    Button = New HtmlControls.HtmlInputButton
                    Button.Attributes.Add("style", "cursor:default")
                    ' An URG value matching none of the cases leaves the button without a class
                    ' and the cell without a tooltip.
                    Select Case Rec("URG")
                        Case PWKernel.FunzioniAnagrafiche.Priorita.Bassa
                            If Language.ContainsKey("bassa") Then Cella.ToolTip = Language("bassa") Else Cella.ToolTip = "bassa"
                            Button.Attributes.Add("class", "ButtonPriority_LOW")

                        Case PWKernel.FunzioniAnagrafiche.Priorita.Normale
                            If Language.ContainsKey("normale") Then Cella.ToolTip = Language("normale") Else Cella.ToolTip = "normale"
                            Button.Attributes.Add("class", "ButtonPriority_NOR")

                        Case PWKernel.FunzioniAnagrafiche.Priorita.Urgente
                            If Language.ContainsKey("urgente") Then Cella.ToolTip = Language("urgente") Else Cella.ToolTip = "urgente"
                            Button.Attributes.Add("class", "ButtonPriority_URG")

                        Case PWKernel.FunzioniAnagrafiche.Priorita.Bloccante
                            If Language.ContainsKey("bloccante") Then Cella.ToolTip = Language("bloccante") Else Cella.ToolTip = "bloccante"
                            Button.Attributes.Add("class", "ButtonPriority_LCK")

                    End Select

                    Cella.Controls.Add(Button)
                    Riga.Cells.Add(Cella)

                    Cella = New WebControls.TableCell
                    Cella.CssClass = "textTruncate"
                    Cella.Width = WebControls.Unit.Percentage(15)
                    Cella.HorizontalAlign = WebControls.HorizontalAlign.Center

                    ' se l'ordine è in accantonamento, allora aggiungo il bottone per fare il play manuale
                    Select Case Rec("PRODSTATE")
                        ' Waiting entries carry the program key in the URL. The action is appended
                        ' after GeneraUrl, so it lands inside the string GeneraUrl leaves open,
                        ' e.g. ...+'&azione=playmanuale'.
                        Case PWKernel.FunzioniAnagrafiche.StatoProduzione.DaProcessare
                            Dim Url As String = "app=" & ValoreRichiestaUrl("app")
                            Url += "&page=2"

                            Url &= "&chiave=" & Rec("KPRGPRZ")

                            GeneraUrl(Url)

                            If ImpPredef Then
                                Button = New HtmlControls.HtmlInputButton
                                Button.Attributes.Add("class", "ButtonRight")
                                Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "&azione=playmanuale', '" & ValoreRichiestaScript("container2") & "', 'POST');")
                                Cella.Controls.Add(Button)
                                If Language.ContainsKey("lanciaprossimo") Then Button.Attributes.Add("title", Language.Item("lanciaprossimo")) Else Button.Attributes.Add("title", "lanciaprossimo")
                            End If

                            ' A change-plant button is offered for entries not flagged for manual
                            ' play, and only when more than one plant is listed in the grid.
                            If Not Rec("PLAYMANUALE") AndAlso NumTotImpianti > 1 Then
                                Button = New HtmlControls.HtmlInputButton
                                Button.Attributes.Add("class", "ButtonAssembly")
                                Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "&azione=cambiaimpianto', '" & ValoreRichiestaScript("container2") & "', 'POST');")
                                Cella.Controls.Add(Button)
                                If Language.ContainsKey("cambiaimpianto") Then Button.Attributes.Add("title", Language.Item("cambiaimpianto")) Else Button.Attributes.Add("title", "cambiaimpianto")
                            End If

                        Case PWKernel.FunzioniAnagrafiche.StatoProduzione.Eseguito
                            Button = New HtmlControls.HtmlInputButton
                            Dim Testo As String = ""
                            If Language.ContainsKey("inproduzione") Then Testo = Language("inproduzione") Else Testo = "inproduzione"
                            ' Uses the raw state: when it is Pausa, the icon switches to the
                            ' orange variant and the tooltip gets a second line with the pause
                            ' text.
                            If ObjStato.StatoOper = PWKernel.FunzioniAnagrafiche.StatoOperativo.Pausa Then
                                Button.Attributes.Add("class", "ButtonLoadingOrange")
                                Testo &= Environment.NewLine
                                If Language.ContainsKey("pausa") Then Testo &= Language("pausa") Else Testo &= "pausa"
                            Else
                                Button.Attributes.Add("class", "ButtonLoading")
                            End If
                            Button.Attributes.Add("title", Testo)
                            Cella.Controls.Add(Button)

                        ' Finished entries appear only in "completa" mode and get a tick icon with
                        ' no action.
                        Case PWKernel.FunzioniAnagrafiche.StatoProduzione.Terminato
                            Button = New HtmlControls.HtmlInputButton
                            Button.Attributes.Add("class", "ButtonTick")
                            If Language.ContainsKey("terminato") Then Button.Attributes.Add("title", Language.Item("terminato")) Else Button.Attributes.Add("title", "terminato")
                            Cella.Controls.Add(Button)

                    End Select

                    Riga.Cells.Add(Cella)

                    Tabella.Rows.Add(Riga)
                Next
            End If

            ' ritorno la tabella
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the command buttons for the derived state; each posts to page 2 with
    ''' azione=cambiamodoperqueue, the plant code and a newmodoper value, answering into Container2.
    ''' Fermo gives Power On; InAllarme or Stoppato give Play and Power Off; Elaborazione gives
    ''' Stop, pause and Power Off; Pausa gives Play, Stop and Power Off. Any other state leaves the
    ''' row empty.
    ''' </summary>
    Private Sub StampaTabella_Corpo_SchedaImpianto_Coda_Controlli(ByRef DBData As Odbc.OdbcConnection, ByRef CellPrinc As WebControls.TableCell, ObjConfig As PWKernel.FunzioniAnagrafiche.ConfigImpiantoAuto, ObjStato As PWKernel.FunzioniAnagrafiche.StatoImpianto, StatoOperativo As PWKernel.FunzioniAnagrafiche.StatoOperativo)
        Try
            Dim TmpTable As New WebControls.Table
            TmpTable.CellSpacing = 0
            TmpTable.CellPadding = 0
            TmpTable.CssClass = "WhiteTable"

            Dim Url As String = "app=" & ValoreRichiestaUrl("app")
            Url += "&page=2"
            Url += "&azione=cambiamodoperqueue"
            Url &= "&codimp=" & System.Web.HttpUtility.UrlEncode((ObjConfig.CodiceImpianto & "").Trim)
            GeneraUrl(Url)

            Dim Contenitore2 As String = ValoreRichiestaScript("container2")

            Dim TmpRow As New WebControls.TableRow
            Dim TmpCell As WebControls.TableCell = Nothing
            Dim TmpButton As HtmlControls.HtmlInputButton = Nothing

            Select Case StatoOperativo
                Case PWKernel.FunzioniAnagrafiche.StatoOperativo.Fermo
                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(100)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonBlue")
                    TmpButton.Style.Add("width", "66%")
                    ' Captions here are fixed English text, except the pause button, which uses
                    ' the dictionary.
                    TmpButton.Value = "Power On"
                    ' newmodoper is appended after GeneraUrl, so it falls inside the string
                    ' GeneraUrl leaves open, just like the action on the queue rows.
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=poweron', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

                Case PWKernel.FunzioniAnagrafiche.StatoOperativo.InAllarme, PWKernel.FunzioniAnagrafiche.StatoOperativo.Stoppato
                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(50)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonGreen")
                    TmpButton.Style.Add("width", "40%")
                    TmpButton.Value = "Play"
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=play', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(50)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonRed")
                    TmpButton.Style.Add("width", "40%")
                    TmpButton.Value = "Power Off"
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=poweroff', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

                Case PWKernel.FunzioniAnagrafiche.StatoOperativo.Elaborazione
                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(33)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonOrange")
                    TmpButton.Style.Add("width", "70%")
                    TmpButton.Value = "Stop"
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=stop', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(34)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonCyan")
                    TmpButton.Style.Add("width", "70%")
                    If Language.ContainsKey("pausa") Then TmpButton.Value = Language.Item("pausa") Else TmpButton.Value = "pausa"
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=pause', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(33)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonRed")
                    TmpButton.Style.Add("width", "70%")
                    TmpButton.Value = "Power Off"
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=poweroff', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

                Case PWKernel.FunzioniAnagrafiche.StatoOperativo.Pausa
                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(33)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonGreen")
                    TmpButton.Style.Add("width", "70%")
                    TmpButton.Value = "Play"
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=play', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(34)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonOrange")
                    TmpButton.Style.Add("width", "70%")
                    TmpButton.Value = "Stop"
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=stop', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

                    TmpCell = New WebControls.TableCell
                    TmpCell.Width = WebControls.Unit.Percentage(33)
                    TmpCell.HorizontalAlign = WebControls.HorizontalAlign.Center

                    TmpButton = New HtmlControls.HtmlInputButton
                    TmpButton.Attributes.Add("class", "ButtonRed")
                    TmpButton.Style.Add("width", "70%")
                    TmpButton.Value = "Power Off"
                    TmpButton.Attributes.Add("onclick", "AjaxExecute('" & Url & "&newmodoper=poweroff', '" & Contenitore2 & "', 'POST');")
                    TmpCell.Controls.Add(TmpButton)
                    TmpRow.Cells.Add(TmpCell)

            End Select

            ' aggiungo la riga
            TmpTable.Rows.Add(TmpRow)

            ' aggiungo la tabella creata alla cella passata come campo
            CellPrinc.Controls.Add(TmpTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Answers the "tornaadesktop" Ajax call with a script that sends the browser to page 1 of the
    ''' same app with forzato=true; the response holds only that script.
    ''' </summary>
    Private Sub TornaADesktop()
        Try
            Dim Scripts As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
            Scripts.InnerHtml = "window.location.href = 'default.aspx?app=" & ValoreRichiestaUrl("app") & "&page=1&forzato=true'"
            Controls.Add(Scripts)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the container IDs received by this request, so the result has usable targets only in
    ''' requests that carried them, such as the caricatabella loads. The mode part is JavaScript,
    ''' not literal text: it closes the string the caller opened, concatenates the encoded drop-down
    ''' value and opens a new string that the caller must close or extend.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String)
        Try
            Url &= "&container1=" & ValoreRichiestaUrl("container1")
            Url &= "&container2=" & ValoreRichiestaUrl("container2")
            Url &= "&container3=" & ValoreRichiestaUrl("container3")

            Url &= "&modalitames='+ encodeURIComponent($('" & ClientID & "_DropModalita').value) +'"
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a request value and URL-encodes it; a missing value becomes an empty string, so
    ''' callers can concatenate without null checks.
    ''' </summary>
    Private Function ValoreRichiestaUrl(Nome As String) As String
        Return System.Web.HttpUtility.UrlEncode(Request(Nome) & "") & ""
    End Function

    ''' <summary>
    ''' Encodes a request value for a single-quoted JavaScript string, escaping quotes and
    ''' backslashes; used for element IDs passed as AjaxExecute targets.
    ''' </summary>
    Private Function ValoreRichiestaScript(Nome As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function

    ''' <summary>
    ''' Defines a global refreshMES function that reloads the table into Container1, and schedules
    ''' it with setInterval. Page is fixed at 10 here, whereas the first load passes the page from
    ''' the request.
    ''' </summary>
    Private Sub AutoReloadGestioneMES()
        Try
            Dim Scripts As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")

            ' inserisco l'url
            Dim Url As String = "app=" & ValoreRichiestaUrl("app")
            Url += "&page=10"
            Url += "&azione=caricatabella"
            Url += "&container1=" & ClientID & "_Container1"
            Url += "&container2=" & ClientID & "_Container2"
            Url += "&container3=" & ClientID & "_Container3"
            ' The same JavaScript concatenation as GeneraUrl, written inline because the container
            ' IDs here are built from ClientID rather than read from the request.
            Url &= "&modalitames='+ encodeURIComponent($('" & ClientID & "_DropModalita').value) +'"
            ' funzione javascript che esegue il comando ajax
            Scripts.InnerHtml = "function refreshMES() { AjaxExecute('" & Url & "','" & ClientID & "_Container1','POST'); }"

            ' imposto il codice per  il refresh
            Dim TmpTimer As Integer = Convert.ToInt32(Math.Floor(MinutiIntervalloRefresh * 60 * 1000))
            Scripts.InnerHtml &= "setInterval(refreshMES, " & TmpTimer & ");"

            ' aggiungo alla pagina
            Controls.Add(Scripts)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region
End Class
