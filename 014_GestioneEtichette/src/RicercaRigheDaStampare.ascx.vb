Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc

Public Class RicercaRigheDaStampare
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Session login record read in Page_Load from the PWLOGIN entry; its company connection
    ''' string, company code, language and user name are used throughout.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Word lookup for the user's language; every label follows the same pattern: show the entry's
    ''' text when the key exists, otherwise show the key itself.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    Dim ListaFunzioni, ListaParametri As Dictionary(Of String, String)
    Dim NumeroRighePerPagina As Integer
    ''' <summary>
    ''' TotalPage decides in StampaTabella whether page up and page down keys are bound.
    ''' </summary>
    Dim TotalPage, ActualPage As Integer
    Dim NumeroRigheAutocompletamento As Integer
    Dim NumeroDecimaliValori As Integer
    ''' <summary>
    ''' Decimal places used for quantity cells; InizializzaValori sets it to 2 and lets an
    ''' application parameter override it.
    ''' </summary>
    Dim NumeroDecimaliQuantita As Integer

    Dim FunzioniEtichette As PWKernel.FunzioniEtichette
    ''' <summary>
    ''' Created in InizializzaValori and used by StampaTabella_DatiOrdPrzVers to load each
    ''' production order.
    ''' </summary>
    Dim FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione

    ''' <summary>
    ''' Fixing the ID keeps Me.ClientID the same on the first render and on the AJAX reload, and the
    ''' generated element ids (containers, hidden search values, dropdowns, ButtonCerca) all depend
    ''' on it.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ID = "RicercaRigheDaStampare"
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try

            'Recupero il dizionario delle parole da utilizzare all'interno della pagina seguendo la lingua dell'utente
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneEtichette\Dictionary"), "application")

            'Procedura di inizializzazione dei valori
            InizializzaValori()


            ' Appending an empty string turns a missing value into "" before Trim, and ToLower
            ' makes the match case-insensitive; anything other than caricatabella, including no
            ' action at all, renders the container shell.
            Select Case (Request("azione") & "").Trim().ToLower
                Case "caricatabella"
                    StampaTabella()
                Case Else
                    GeneraContainer()
            End Select


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before the rendering methods: it creates the production-order and label helpers and
    ''' loads the application's functions and parameters keyed by the app request value.
    ''' </summary>
    Private Sub InizializzaValori()
        Try

            'Inizializzo ogetto contenente funzioni Ordini di Produzione
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)

            'Inizializzo ogetto contenente funzioni etichette
            FunzioniEtichette = New PWKernel.FunzioniEtichette(Login)


            'Recupera Lista delle funzioni, permette di recuperare tutte le funzioni associate all'applicazione
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            'Recupera Lista dei parametri, permette di recuperare tutti i parametri associate all'applicazione
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            NumeroDecimaliQuantita = 2
            ' Example: a parameter value of "3" gives three decimals, so a quantity of 8 later
            ' shows as 8.000 under the N3 format. A blank or missing value keeps 2, and a
            ' non-integer makes Integer.Parse throw, which is logged and also leaves 2.
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' First-pass output: three empty DIVs plus a script that fetches the real table into the first
    ''' one.
    ''' </summary>
    Private Sub GeneraContainer()
        Try

            'Creo i Container
            Dim container As New HtmlGenericControl("DIV")
            ' Container1 receives the table; Container2 and Container3 are handed to the search
            ' controls, and Container2 also receives the single-row print response. Their client
            ' ids become ClientID_Container1 to ClientID_Container3, which is what the URL below
            ' names.
            container.ID = "Container1"
            Me.Controls.Add(container)
            container = New HtmlGenericControl("DIV")
            container.ID = "Container2"
            Me.Controls.Add(container)
            container = New HtmlGenericControl("DIV")
            container.ID = "Container3"
            Me.Controls.Add(container)

            'Prendo i parametri
            Dim Url As String = "app=" & TestoJs(Request("app"))
            Url &= "&page=" & TestoJs(Request("page"))
            Url &= "&azione=caricatabella"
            Url &= "&container1=" & Me.ClientID & "_Container1"
            Url &= "&container2=" & Me.ClientID & "_Container2"
            Url &= "&container3=" & Me.ClientID & "_Container3"
            ' Defaults are filled in here, so the caricatabella request always carries modalita
            ' (solodastampare when absent) and programma (GestioneDDTFornitore when absent).
            If (Request("modalita") & "").Trim() <> "" Then
                Url &= "&modalita=" & TestoJs(Request("modalita"))
            Else
                Url &= "&modalita=solodastampare"
            End If

            If (Request("programma") & "").Trim() <> "" Then
                Url &= "&programma=" & TestoJs(Request("programma"))
            Else
                Url &= "&programma=GestioneDDTFornitore"
            End If


            ' Filters already on the first request are forwarded so the table opens filtered; this
            ' test reads the raw request, so an absent programma takes the DDT branch, matching
            ' the default set above.
            If (Request("programma") & "").Trim() = "" OrElse (Request("programma") & "").Trim() = "GestioneDDTFornitore" Then

                If (Request("findprodotto") & "").Trim() <> "" Then
                    Url &= "&findprodotto=" & TestoJs(Request("findprodotto"))
                End If
                If (Request("cercalotto") & "").Trim() <> "" Then
                    Url &= "&cercalotto=" & TestoJs(Request("cercalotto"))
                End If

                If (Request("cercaddt") & "").Trim() <> "" Then
                    Url &= "&cercaddt=" & TestoJs(Request("cercaddt"))
                End If




            ElseIf (Request("programma") & "").Trim() <> "" AndAlso (Request("programma") & "").Trim() = "GestioneOrdiniProduzione" Then

                If (Request("cercaordineprod") & "").Trim() <> "" Then
                    Url &= "&cercaordineprod=" & TestoJs(Request("cercaordineprod"))
                End If
            End If

            'Creo lo script che mi chiama il container
            Dim Script As New HtmlGenericControl("SCRIPT")
            ' The URL sits inside a single-quoted JavaScript string, which is why each forwarded
            ' request value passes through TestoJs.
            Script.InnerHtml = "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container1','POST');"
            Me.Controls.Add(Script)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region "Funzioni per la creazione della Tabella"
    ''' <summary>
    ''' Procedura che permette di costruire la Tabella contenete le informazioni, filtri, intestazione e informazioni aggiuntive sui dati
    ''' </summary>
    ''' <remarks>Dovrà essere definita una funzione speciale che verrà eseguita chiamata via AJAX</remarks>
    Private Sub StampaTabella()
        ' The connection is created outside Try so the Finally block can check and close it even
        ' when opening or a later step throws.
        Dim DBDati As New OdbcConnection
       Try

            'Procedura che mi apre le connessioni al Database dei dati
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            'Crea la toolbar della pagina
            StampaTabella_ToolBar()

            'Crea l'intestazione delle righe da stampare
            StampaTabella_Intestazione()

            'Creo uno scrolling div 
            Dim Scroll As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerRigheDaStampare", 98, False, 0, True, True)
            ' Controls are added in call order, so the toolbar and heading render above the scroll
            ' table; header and body are assigned afterwards and are Nothing if their builders
            ' failed.
            Me.Controls.Add(Scroll)

            'Creo l'Header
            Scroll.Header = StampaTabella_Herder()


            'Creo il Body
            Dim ApplicatoFiltro As Boolean = True
            ' ApplicatoFiltro stays True only when the current mode has at least one non-blank
            ' filter: product, DDT or lot for supplier DDTs (and, through Case Else, when
            ' programma is absent), or the order key for production orders. Without one, the body
            ' shows a prompt instead of running a query.
            Select Case (Request("programma") & "").Trim()
                Case "GestioneDDTFornitore"
                    If (Request("findprodotto") & "").Trim() = "" AndAlso (Request("cercaddt") & "").Trim() = "" AndAlso (Request("cercalotto") & "").Trim() = "" Then
                        ApplicatoFiltro = False
                    End If
                Case "GestioneOrdiniProduzione"
                    If (Request("cercaordineprod") & "").Trim() = "" Then
                        ApplicatoFiltro = False
                    End If
                Case Else
                    If (Request("findprodotto") & "").Trim() = "" AndAlso (Request("cercaddt") & "").Trim() = "" AndAlso (Request("cercalotto") & "").Trim() = "" Then
                        ApplicatoFiltro = False
                    End If
            End Select
            Scroll.Body = StampaTabella_Dati(DBDati, ApplicatoFiltro)


            'Dichiaro gli eventi per la tastiera
            Dim ElencoFunzioniButton As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter triggers the search button built in StampaTabella_Herder_Filtri with ID
            ' ButtonCerca, whose client id is ClientID_ButtonCerca.
            ElencoFunzioniButton.EnterKey = ClientID & "_ButtonCerca"
            ' Page down and page up are bound only when TotalPage is neither 0 nor 1.
            If TotalPage <> 0 AndAlso TotalPage <> 1 Then
                ElencoFunzioniButton.PageDownKey = ClientID & "_PageForward"
                ElencoFunzioniButton.PageUpKey = ClientID & "_PageBackward"
            End If
            Dim KeyboardAction As New ControlliGrafici.KeyboardManager(Login, ElencoFunzioniButton, "righedastampare")
            Me.Controls.Add(KeyboardAction)

            'Chiudo la connessione
            DBDati.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Builds the toolbar with a back-to-desktop button on F12 and the mode dropdowns as its
    ''' caption.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()
        Try

            'Stampo la ToolBar
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolrighedastampare", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)

            'Stampo Bottone Torna al Menu    
            Dim TornaMenu As String = ""
            If Language.ContainsKey("tornaadesktop") Then TornaMenu = Language("tornaadesktop") Else TornaMenu = "tornaadesktop"
            ' This button navigates the whole browser window to default.aspx with the same app and
            ' page 4, rather than making an AJAX call.
            ToolBar.AddButton("window.location.href = 'default.aspx?app=" & TestoJs(Request("app")) & "&page=4'", "ButtonDesktop", TornaMenu, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F12Key, Nothing)

            'Inserisco la caption della pagina
            StampaTabella_ToolBar_Caption(ToolBar)

            'Aggiungo TooBar alla pagina
            Me.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-row table of dropdowns used as the toolbar caption: the programma selector
    ''' always, and the modalita selector only in supplier-DDT mode.
    ''' </summary>
    Private Sub StampaTabella_ToolBar_Caption(ByRef ToolBar As ControlliGrafici.ToolBar)
        Try
            'Inserisco la caption della pagina
            Dim DropProgramma As DropDownList = Nothing
            Dim Item As ListItem = Nothing
            Dim Url As String = ""
            'Tabella di controllo per l'allineamento delle caption
            Dim TableControlli As New Table
            Dim Row As New TableRow
            Dim Cell As New TableCell
            'Drop Down per stabilire quale programma visualizzare
            DropProgramma = New DropDownList
            DropProgramma.ID = "DropProgramma"
            DropProgramma.CssClass = "InputWhite"
            Item = New ListItem
            Item.Value = "GestioneDDTFornitore"
            If Language.ContainsKey("ddtfornitore") Then Item.Text = Language("ddtfornitore") Else Item.Text = "ddtfornitore"
            DropProgramma.Items.Add(Item)
            Item = New ListItem
            Item.Value = "GestioneOrdiniProduzione"
            If Language.ContainsKey("ordineproduzione") Then Item.Text = Language("ordineproduzione") Else Item.Text = "ordineproduzione"
            DropProgramma.Items.Add(Item)
            ' An absent programma selects the DDT entry. Setting SelectedValue to a value not in
            ' the list throws in ASP.NET, which would be logged and leave the toolbar without a
            ' caption.
            If (Request("programma") & "").Trim() <> "" Then
                DropProgramma.SelectedValue = Request("programma")
            Else
                DropProgramma.SelectedValue = "GestioneDDTFornitore"
            End If
            'Inserisce l'evento
            Url = "app=" & TestoJs(Request("app"))
            Url &= "&page=" & TestoJs(Request("page"))
            Url &= "&azione=caricatabella"

            ' GeneraUrl appends the containers, the current mode's search values and the dropdown
            ' values read in the browser, so changing the selection reloads the table into
            ' container1 with the newly chosen programma.
            GeneraUrl(Url, True, True, True)
            DropProgramma.Attributes.Add("onchange", "AjaxExecute('" & Url & "','" & TestoJs(Request("container1")) & "','POST');")
            'aggiungo il drop alla Cella
            Cell.Controls.Add(DropProgramma)
            Row.Cells.Add(Cell)


            'Drop Down per selezionare come visualizzare le righe
            If (Request("programma") & "").Trim() = "" OrElse (Request("programma") & "").Trim() = "GestioneDDTFornitore" Then
                'Creo una colonna vuota per far spazio tra un valore e l'altro 
                Cell = New TableCell
                'Creo un drop per la modalita modalita
                DropProgramma = New DropDownList
                DropProgramma.ID = "DropModalita"
                DropProgramma.CssClass = "InputWhite"
                'Voce per le etichette completate
                Item = New ListItem
                ' In StampaTabella_Dati, completa adds no ETICHETTESTAMPATE condition,
                ' solostampate keeps rows with printed labels, and solodastampare, also the
                ' default, keeps rows with none.
                Item.Value = "completa"
                If Language.ContainsKey("modalitacompleta") Then Item.Text = Language("modalitacompleta") Else Item.Text = "modalitacompleta"
                DropProgramma.Items.Add(Item)
                'Voce per le etichette stampate
                Item = New ListItem
                Item.Value = "solostampate"
                If Language.ContainsKey("solostampate") Then Item.Text = Language("solostampate") Else Item.Text = "solostampate"
                DropProgramma.Items.Add(Item)
                'Voce per le etichette da stampare
                Item = New ListItem
                Item.Value = "solodastampare"
                If Language.ContainsKey("solodastampare") Then Item.Text = Language("solodastampare") Else Item.Text = "solodastampare"
                DropProgramma.Items.Add(Item)
                If (Request("modalita") & "").Trim() <> "" Then
                    DropProgramma.SelectedValue = Request("modalita")
                Else
                    DropProgramma.SelectedValue = "solodastampare"
                End If
                'Inserisce l'evento
                Url = "app=" & TestoJs(Request("app"))
                Url &= "&page=" & TestoJs(Request("page"))
                Url &= "&azione=caricatabella"

                GeneraUrl(Url, True, True, True)
                DropProgramma.Attributes.Add("onchange", "AjaxExecute('" & Url & "','" & TestoJs(Request("container1")) & "','POST');")
                'aggiungo il drop alla Cella
                Cell.Controls.Add(DropProgramma)
                Row.Cells.Add(Cell)
            End If


            TableControlli.Rows.Add(Row)
            ' The caption is assigned only after both cells are built; if anything above throws,
            ' the toolbar keeps no caption.
            ToolBar.Caption = TableControlli

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a full-width heading table: a 60-pixel icon cell followed by a cell with the translated
    ''' title.
    ''' </summary>
    Private Sub StampaTabella_Intestazione()
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(60)

            'Aggiungo l'immagine
            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv Barcode")
            Cell.Controls.Add(Icona)
            Row.Cells.Add(Cell)

            'Aggiungo la Cella
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionerighedastampare") Then Cell.Text = Language("intestazionerighedastampare") Else Cell.Text = "intestazionerighedastampare"
            Row.Cells.Add(Cell)

            Tabella.Rows.Add(Row)
            Me.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Procedura che restituisce la testata della tabella
    ''' </summary>
    Private Function StampaTabella_Herder() As WebControls.Table

        Try
            'Imposto le proprieta della tabella
            Dim tabella As New Table
            tabella.CssClass = "HeaderTable"
            tabella.Width = Unit.Percentage(100)
            tabella.CellSpacing = 0
            tabella.CellPadding = 0

            'Creo riga della tabella
            Dim Row As New TableRow
            Row.CssClass = "HeaderRow"
            'Creo le celle della tabella
            Dim Cella As New TableHeaderCell
            ' The first column is wider for production orders (37%) because that mode has no
            ' totstampe column; its header cells total 37+20+18+20+5 = 100%. An unrecognised
            ' programma leaves this width unset.
            Select Case (Request("programma") & "").Trim()
                Case "GestioneDDTFornitore", ""
                    Cella.Width = Unit.Percentage(20)
                Case "GestioneOrdiniProduzione"
                    Cella.Width = Unit.Percentage(37)
            End Select
            If Language.ContainsKey("prodotto") Then Cella.Text = Language("prodotto") Else Cella.Text = "prodotto"
            Row.Cells.Add(Cella)


            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(20)
            ' The second and third captions switch with the mode: DDT and lot for supplier DDTs or
            ' any other value, order and production line for production orders.
            Select Case (Request("programma") & "").Trim()
                Case "GestioneDDTFornitore"
                    If Language.ContainsKey("ddt") Then Cella.Text = Language("ddt") Else Cella.Text = "ddt"
                Case "GestioneOrdiniProduzione"
                    If Language.ContainsKey("ordine") Then Cella.Text = Language("ordine") Else Cella.Text = "ordine"
                Case Else
                    If Language.ContainsKey("ddt") Then Cella.Text = Language("ddt") Else Cella.Text = "ddt"
            End Select

            Row.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(18)
            Select Case (Request("programma") & "").Trim()
                Case "GestioneDDTFornitore"
                    If Language.ContainsKey("lotto") Then Cella.Text = Language("lotto") Else Cella.Text = "lotto"
                Case "GestioneOrdiniProduzione"
                    If Language.ContainsKey("linea") Then Cella.Text = Language("linea") Else Cella.Text = "linea"
                Case Else
                    If Language.ContainsKey("lotto") Then Cella.Text = Language("lotto") Else Cella.Text = "lotto"
            End Select
            Row.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("quantita") Then Cella.Text = Language("quantita") Else Cella.Text = "quantita"
            Row.Cells.Add(Cella)

            ' totstampe labels the printed-labels column that only DDT rows fill.
            Select Case (Request("programma") & "").Trim()
                Case "GestioneDDTFornitore", ""

                    'Colonna esplicativa della quantita totale delle etichette
                    Cella = New TableHeaderCell
                    Cella.Width = Unit.Percentage(20)
                    If Language.ContainsKey("totstampe") Then Cella.Text = Language("totstampe") Else Cella.Text = "totstampe"
                    Row.Cells.Add(Cella)
            End Select


            'Creo delle celle vuote a destra
            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(5)
            Cella.Text = "&nbsp;"
            Row.Cells.Add(Cella)


            tabella.Rows.Add(Row)

            ' The filter row is appended under the caption row, so the returned table carries both
            ' the titles and the search inputs.
            StampaTabella_Herder_Filtri(tabella)

            Return tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing is returned on failure, leaving the scroll table without a header.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Procedura che permette di inserire nel Herder delle righe aggiuntive che serviranno per la creazione dei filtri
    ''' </summary>
    Private Sub StampaTabella_Herder_Filtri(ByRef Table As WebControls.Table)
        ' Adds the search row whose inputs line up under the header columns, followed by the
        ' search button.
        Try
            'Creo l'url da chiamare per l'esecuzione delle ricerche
            Dim Url As String = "app=" & TestoJs(Request("app"))
            Url &= "&page=" & TestoJs(Request("page"))
            ' azione is copied from the current request, which is caricatabella during the AJAX
            ' load, so searching reloads the same table.
            Url &= "&azione=" & TestoJs(Request("azione"))

            ' After GeneraUrl the string embeds browser-side reads of the hidden search values and
            ' dropdowns; it is reused for the product search's change handler and for the search
            ' button.
            GeneraUrl(Url, True, True, True)

            'Ricerca
            Dim Row As New TableRow
            Row.CssClass = "TrSearch"

            Dim Cella As New TableCell
            Select Case (Request("programma") & "").Trim()
                Case "GestioneDDTFornitore", ""
                    Cella.Width = Unit.Percentage(20)
                Case "GestioneOrdiniProduzione"
                    Cella.Width = Unit.Percentage(37)
            End Select
            Dim RicercaCodiceProdotto As PopUpRicerca.PopupRicerca
            If (Request("programma") & "").Trim() = "" OrElse (Request("programma") & "").Trim() = "GestioneDDTFornitore" Then
                'Creo elemento per la ricerca del Codice Prodotto
                RicercaCodiceProdotto = New PopUpRicerca.PopupRicerca(Login, "FindProdotto", "an_prod", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                ' Restoring the value from the request keeps the chosen filter visible after each
                ' reload.
                If (Request("findprodotto") & "") <> "" Then
                    RicercaCodiceProdotto.Value = Request("findprodotto")
                End If
                RicercaCodiceProdotto.FiltraDitta = False

                'Assegno un len maggiore
                RicercaCodiceProdotto.Width = Unit.Percentage(90)

                'Procedura che mi permette di recuperare i valori all'interno della ricerca
                RicercaCodiceProdotto.CodeField = "CODICE"
                RicercaCodiceProdotto.DescriptionField = "DESCRIZIONE"
                'Gestisco l'evento onChange della ricerca
                RicercaCodiceProdotto.OnChangeValue = "AjaxExecute('" & Url & "','" & TestoJs(Request("container1")) & "','POST');"
                Cella.Controls.Add(RicercaCodiceProdotto)
            Else
                Cella.Text = "&nbsp;"
            End If
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(20)
            Dim RicercaDDT As PopUpRicerca.PopupRicerca
            If (Request("programma") & "").Trim() = "" OrElse (Request("programma") & "").Trim() = "GestioneDDTFornitore" Then
                'Creo elemento per la ricerca Del dt_ddtfor_head
                RicercaDDT = New PopUpRicerca.PopupRicerca(Login, "RicercaCercaDDT", "dt_ddtfor_head", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                RicercaDDT.Width = Unit.Percentage(98)
                RicercaDDT.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                If (Request("cercaddt") & "").Trim() <> "" Then
                    RicercaDDT.Value = Request("cercaddt")
                End If
                'Procedura che mi permette di recuperare i valori all'interno della ricerca
                RicercaDDT.CodeField = "CHIAVE"
                ' The description is a SQL expression showing the number, ' del ' and the date
                ' formatted by Utility.SQL_DateFormat as %d/%m/%Y, while the stored code is
                ' CHIAVE, which StampaTabella_Dati compares with CHIAVEDDT.
                RicercaDDT.DescriptionField = "CONCAT(NUMERODDT,' del '," & Utility.SQL_DateFormat("DATADDT", TelnoVan.TelnoVan.DateColType.Date, "%d/%m/%Y") & " )"
                Cella.Controls.Add(RicercaDDT)
            ElseIf (Request("programma") & "").Trim() <> "" AndAlso (Request("programma") & "").Trim() = "GestioneOrdiniProduzione" Then
                'Creo elemento per la ricerca Del dt_ordprz
                RicercaDDT = New PopUpRicerca.PopupRicerca(Login, "FindOrdPrz", "dt_ordprz", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                RicercaDDT.Width = Unit.Percentage(98)
                RicercaDDT.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                If (Request("cercaordineprod") & "").Trim() <> "" Then
                    RicercaDDT.Value = Request("cercaordineprod")
                End If
                'Procedura che mi permette di recuperare i valori all'interno della ricerca
                RicercaDDT.CodeField = "CHIAVE"
                RicercaDDT.DescriptionField = "CONCAT(NUMEROORDINE,' del '," & Utility.SQL_DateFormat("DATAORDINE", TelnoVan.TelnoVan.DateColType.Date, "%d/%m/%Y") & " )"
                Cella.Controls.Add(RicercaDDT)
            End If
            Row.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(18)
            Dim RicercaLotti As PopUpRicerca.PopupRicerca
            If (Request("programma") & "").Trim() = "" OrElse (Request("programma") & "").Trim() = "GestioneDDTFornitore" Then
                'Creo elemento per la ricerca Dei Lotti
                RicercaLotti = New PopUpRicerca.PopupRicerca(Login, "RicercaLotto", "dt_lotti_head", Request("container2"), Login.DBAziendaString, Application, Request("container3"), False, Nothing)
                RicercaLotti.Width = Unit.Percentage(98)
                RicercaLotti.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                If (Request("cercalotto") & "").Trim() <> "" Then
                    RicercaLotti.Value = Request("cercalotto")
                End If
                'Procedura che mi permette di recuperare i valori all'interno della ricerca
                RicercaLotti.CodeField = "CHIAVE"
                RicercaLotti.DescriptionField = "DESCRIZIONE"
                Cella.Controls.Add(RicercaLotti)
            Else
                Cella.Text = "&nbsp;"
            End If
            Row.Cells.Add(Cella)


            ' This extra empty cell sits under the totstampe header column, which exists only for
            ' supplier DDTs.
            If (Request("programma") & "").Trim() = "" OrElse (Request("programma") & "").Trim() = "GestioneDDTFornitore" Then
                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)
                Cella.Text = ""
                Row.Cells.Add(Cella)
            End If

            'Creo cella di riempimento
            Cella = New TableCell
            Cella.Width = Unit.Percentage(20)
            Cella.Text = ""
            Row.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(5)
            Dim ButtonSearch As New HtmlInputButton
            ButtonSearch.ID = "ButtonCerca"
            ButtonSearch.Attributes.Add("class", "ButtonSearch")
            ' The button has no server-side handler; clicking it only runs the AJAX reload with
            ' the current filter values.
            ButtonSearch.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & TestoJs(Request("container1")) & "','POST');")
            Cella.Controls.Add(ButtonSearch)
            Row.Cells.Add(Cella)


            'Aggiungo la riga
            Table.Rows.Add(Row)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Procedura che calcola le righe della tabella
    ''' </summary>
    Private Function StampaTabella_Dati(ByRef DBData As OdbcConnection, ByVal ApplicatoFiltro As Boolean) As WebControls.Table
        Try
            Dim Tabella As New Table
            'Imposto le proprieta della tabella
            Tabella.ID = "TableEtich"
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0

            'Recupero le righe da stampare
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing


            'Dichiaro le verie classi con cui leggo i dati
            Dim tstDDT As New PWKernel.FunzioniDDTFornitore.TestataDDTFornitore

            'Controllo
            If ApplicatoFiltro Then
                Dim Filtro As String = ""
                'Carico i dati che dovrò estrarre 
                Dim Query As String = " "
                Dim ParametriQuery As New List(Of Object)


                'Carico i dati per i DDT
                Dim TestaLike As String = " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
                Select Case (Request("programma") & "").Trim()
                    Case "GestioneDDTFornitore"
                        ' Supplier DDT rows are grouped by DDT and product: other columns take MAX
                        ' and TOTQTA is the SUM. Two rows of one product on one DDT with
                        ' quantities 5 and 3 give QUANTITA 5 and TOTQTA 8. TIPORIGA='1' limits the
                        ' rows considered.
                        Query &= "SELECT CHIAVEDDT,MAX(PWDATA) AS PWDATA,MAX(CAUSALE) AS CAUSALE,MAX(CODICEFORNITORE) AS CODICEFORNITORE,MAX(NUMERODDT) AS NUMERODDT,MAX(DATADDT) AS DATADDT,PRODOTTO,MAX(DESCPRODOTTO) AS DESCPRODOTTO,MAX(QUANTITA) AS QUANTITA,"
                        Query &= "MAX(ETICHETTESTAMPATE) AS ETICHETTESTAMPATE,MAX(CHIAVETESTATALOTTO) AS CHIAVETESTATALOTTO,MAX(CHIAVE) AS CHIAVE,MAX(UM) AS UM,SUM(QUANTITA) AS TOTQTA FROM dt_ddtfor_rows " & TestaLike
                        Query &= "  AND TIPORIGA='1'"
                    Case "GestioneOrdiniProduzione"
                        ' Production-order output rows are read ungrouped; product, order details
                        ' and line are looked up later from the order record.
                        Query &= "SELECT CHIAVE,CHIAVEORDINE,QUANTITA FROM dt_ordprz_vers " & TestaLike
                    ' An absent programma reaches this branch and builds the same DDT query.
                    Case "", "GestioneDDTFornitore"
                        Query &= "SELECT CHIAVEDDT,MAX(PWDATA) AS PWDATA,MAX(CAUSALE) AS CAUSALE,MAX(CODICEFORNITORE) AS CODICEFORNITORE,MAX(NUMERODDT) AS NUMERODDT,MAX(DATADDT) AS DATADDT,PRODOTTO,MAX(DESCPRODOTTO) AS DESCPRODOTTO,MAX(QUANTITA) AS QUANTITA,"
                        Query &= "MAX(ETICHETTESTAMPATE) AS ETICHETTESTAMPATE,MAX(CHIAVETESTATALOTTO) AS CHIAVETESTATALOTTO,MAX(CHIAVE) AS CHIAVE,MAX(UM) AS UM,SUM(QUANTITA) AS TOTQTA FROM dt_ddtfor_rows " & TestaLike
                        Query &= "  AND TIPORIGA='1'"
                End Select


                ' Label-state filters apply only outside production-order mode. Example: modalita
                ' solostampate adds ETICHETTESTAMPATE>0, solodastampare or blank adds
                ' ETICHETTESTAMPATE=0, and completa adds nothing.
                If (Request("programma") & "").Trim() <> "GestioneOrdiniProduzione" Then
                    If ((Request("modalita") & "").Trim() <> "" AndAlso (Request("modalita") & "").Trim() = "solostampate") Then
                        Query &= " AND ETICHETTESTAMPATE>0"
                    ElseIf ((Request("modalita") & "").Trim() <> "" AndAlso (Request("modalita") & "").Trim() = "solodastampare") Then
                        Query &= " AND ETICHETTESTAMPATE=0"
                    ElseIf (Request("modalita") & "").Trim() = "" Then
                        Query &= " AND ETICHETTESTAMPATE=0"
                    End If

                    'Aggiungo un filtro che mi elimina tutte le righe che hanno come valore in etichettenascosta 1
                    'questa condizione mi server per dire che il DDT realitivo non deve essere stampato ner l'adempimento previsto
                    Query &= " AND ETICHNASCOSTA = 0"
                End If

                Select Case (Request("programma") & "").Trim()
                    Case "GestioneDDTFornitore"
                        If (Request("findprodotto") & "").Trim() <> "" Then
                            ' ODBC placeholders are positional, so ParametriQuery must receive
                            ' values in the order the ? marks are appended: product first, then
                            ' DDT key.
                            Query &= " AND PRODOTTO=?"
                            ParametriQuery.Add(Utility.ValidateString(Request("findprodotto"), TelnoVan.TelnoVan.MatchType.JsValue))
                        End If
                        If (Request("cercalotto") & "").Trim() <> "" Then
                            ' The lot key is written into the text as a number through CLng; a
                            ' non-numeric value makes CLng throw, and the function then logs and
                            ' returns Nothing.
                            Query &= " AND CHIAVETESTATALOTTO=" & CLng(Request("cercalotto"))
                        End If

                        If (Request("cercaddt") & "").Trim() <> "" Then
                            Query &= " AND CHIAVEDDT=?"
                            ParametriQuery.Add(Utility.ValidateString(Request("cercaddt"), TelnoVan.TelnoVan.MatchType.JsValue))
                        End If
                        ' GROUP BY must follow every WHERE condition, which is why all filters are
                        ' appended before it.
                        Query &= " GROUP BY CHIAVEDDT,PRODOTTO ORDER BY PWDATA DESC  "
                    Case "GestioneOrdiniProduzione"
                        If (Request("cercaordineprod") & "").Trim() <> "" Then
                            Query &= " AND CHIAVEORDINE=" & CLng((Request("cercaordineprod") & "").Trim())
                        End If
                        ' DESC applies only to CHIAVEORDINE; PWDATA sorts ascending.
                        Query &= "  ORDER BY PWDATA,CHIAVEORDINE DESC  "
                    Case "", "GestioneDDTFornitore"
                        If (Request("findprodotto") & "").Trim() <> "" Then
                            Query &= " AND PRODOTTO=?"
                            ParametriQuery.Add(Utility.ValidateString(Request("findprodotto"), TelnoVan.TelnoVan.MatchType.JsValue))
                        End If
                        If (Request("cercalotto") & "").Trim() <> "" Then
                            Query &= " AND CHIAVETESTATALOTTO=" & CLng(Request("cercalotto"))
                        End If
                        If (Request("cercaddt") & "").Trim() <> "" Then
                            Query &= " AND CHIAVEDDT=?"
                            ParametriQuery.Add(Utility.ValidateString(Request("cercaddt"), TelnoVan.TelnoVan.MatchType.JsValue))
                        End If
                        Query &= " GROUP BY CHIAVEDDT,PRODOTTO ORDER BY PWDATA DESC  "
                End Select


                Dim DAValori As New OdbcDataAdapter(Query, DBData)
                For Each Parametro As Object In ParametriQuery
                    ' Parameters are attached in list order, matching the placeholders in the
                    ' query text.
                    DAValori.SelectCommand.Parameters.AddWithValue("?", Parametro)
                Next
                Dim DTValori As New DataTable
                DAValori.Fill(DTValori)
                Dim RigheValori As IEnumerator = DTValori.Rows.GetEnumerator

                Riga = New TableRow
                Cella = New TableCell
                Dim Index As Integer = 0
                Dim ReadRecord As Boolean = True


                Dim CellaInputPrinter As New TableCell
                Select Case (Request("programma") & "").Trim()
                    Case "GestioneDDTFornitore"
                        ' The row builders consume the enumerator and append rows to Tabella
                        ' directly; an empty result leaves the table with no rows.
                        StampaTabella_DatiDDt(DBData, RigheValori, Tabella)
                    Case "GestioneOrdiniProduzione"
                        StampaTabella_DatiOrdPrzVers(DBData, RigheValori, Tabella)
                    Case "", "GestioneDDTFornitore"
                        StampaTabella_DatiDDt(DBData, RigheValori, Tabella)
                End Select
            Else
                Riga = New TableRow
                Cella = New TableCell

                'Se accedo la pagina senza applicare un filtro
                If Language.ContainsKey("at_inseriscifiltriobbligatoriricerca") Then Cella.Text = Language("at_inseriscifiltriobbligatoriricerca") Else Cella.Text = "at_inseriscifiltriobbligatoriricerca"

                ' This single-cell row asks the user to fill in the required filters.
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

            End If
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing leaves the scroll table with no body.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Writes one row per grouped DDT/product result, inserting a DDT heading row whenever
    ''' CHIAVEDDT differs from the previous row's.
    ''' </summary>
    Private Sub StampaTabella_DatiDDt(ByRef DBData As OdbcConnection, ByRef RigheDati As IEnumerator, ByRef Table As WebControls.Table)
        Try
            'Dichiaro le verie classi con cui leggo i dati
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing

            Dim tstDDT As New PWKernel.FunzioniDDTFornitore.TestataDDTFornitore
            Dim ChiaveDDt As Integer = 0
            Dim ReadRecord As Boolean = True
            Dim DescLotto As String = ""

            'Aggiungo le righe vere e proprie con i valori che mi servono 
            Dim CellaInputPrinter As New TableCell
            While RigheDati.MoveNext
                DescLotto = ""
                ' ChiaveDDt starts at 0, so the first row always gets a heading unless its
                ' CHIAVEDDT is 0; rows of one DDT share a heading only while they arrive
                ' consecutively.
                If ChiaveDDt <> RigheDati.Current("CHIAVEDDT") Then
                    Riga = New TableRow
                    Riga.CssClass = "OrangeRow BoldCell"
                    Cella = New TableCell
                    Cella.Width = Unit.Percentage(95)
                    ' The heading spans seven columns so it covers the whole data row.
                    Cella.ColumnSpan = 7
                    If Language.ContainsKey("nddt") Then Cella.Text = Language("nddt") Else Cella.Text = "nddt"
                    Cella.Text &= " " & RigheDati.Current("NUMERODDT")
                    If Language.ContainsKey("dataddt") Then
                        Cella.Text &= " " & Language("dataddt")
                    Else
                        Cella.Text &= " dataddt"
                    End If
                    ' DATADDT is stored as yyyyMMdd text and shown as dd/MM/yyyy; a value in any
                    ' other form throws, ending the loop with the rows already added kept.
                    Cella.Text &= " " & Date.ParseExact(RigheDati.Current("DATADDT"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    Riga.Cells.Add(Cella)
                    Table.Rows.Add(Riga)
                    ChiaveDDt = RigheDati.Current("CHIAVEDDT")
                End If

                'Inserisco le colonne vere e proprie
                Riga = New TableRow
                Cella = New TableCell
                Cella.Width = Unit.Percentage(40)
                'Recupero le informazioni in merito al prodotto
                Cella.Text = RigheDati.Current("PRODOTTO") & " - " & RigheDati.Current("DESCPRODOTTO")
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(18)
                Cella.HorizontalAlign = HorizontalAlign.Left
                'Recupero le informazioni in merito al lotto
                If RigheDati.Current("CHIAVETESTATALOTTO") & "" <> "" AndAlso RigheDati.Current("CHIAVETESTATALOTTO") > 0 Then
                    DescLotto &= "N. int " & Utility.GetCodeValue(DBData, "dt_lotti_head", RigheDati.Current("CHIAVETESTATALOTTO"), "CHIAVE", "LOTTOINTERNO", True, Nothing, "", -1)
                    DescLotto &= "  N. est " & Utility.GetCodeValue(DBData, "dt_lotti_head", RigheDati.Current("CHIAVETESTATALOTTO"), "CHIAVE", "LOTTOESTERNO", True, Nothing, "", -1)
                    ' Length - 1 > 35 means truncation starts at 37 characters: a 36-character
                    ' text is shown whole, while a 37-character one becomes its first 35
                    ' characters plus '...'.
                    If DescLotto.Length - 1 > 35 Then
                        'Taglio la descrizione se è troppo lunga
                        Cella.Text = DescLotto.Substring(0, 35) & "..."
                    Else
                        Cella.Text = DescLotto
                    End If
                Else
                    Cella.Text = "&nbsp"
                End If
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)
                Cella.HorizontalAlign = HorizontalAlign.Right
                ' TOTQTA, the summed quantity, follows the unit and uses NumeroDecimaliQuantita
                ' decimals; UM KG, TOTQTA 8 and 2 decimals give 'KG 8.00', with separators from
                ' the server culture.
                Cella.Text = RigheDati.Current("UM") & " " & (Decimal.Parse(RigheDati.Current("TOTQTA")).ToString("N" & NumeroDecimaliQuantita))
                Riga.Cells.Add(Cella)


                'Inserisce la quantità stampata
                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)
                Cella.HorizontalAlign = HorizontalAlign.Right
                ' ETICHETTESTAMPATE is the group's MAX from the query.
                Cella.Text = RigheDati.Current("ETICHETTESTAMPATE")
                Riga.Cells.Add(Cella)


                'Aggiungo bottone che mi permette di stampare le etichette senza entrare direttamente nelle pagine
                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Width = Unit.Percentage(2)
                Dim ButtonStampaDocumentt As New HtmlInputButton
                ' The button id carries the group's CHIAVE, the MAX within that group, which is
                ' also the chiaveriga sent for printing.
                ButtonStampaDocumentt.ID = "RigaSingola_" & RigheDati.Current("CHIAVE")
                ButtonStampaDocumentt.Attributes.Add("class", "ButtonPrinterShadow")

                ' url is an Object passed ByRef to GeneraUrl's String parameter, so VB converts it
                ' for the call and copies the extended text back.
                Dim url As Object
                url = "app=" & TestoJs(Request("app"))
                url &= "&page=2"
                url &= "&azione=stampaetichetta_esterna"
                url &= "&chiaveriga=" & RigheDati.Current("CHIAVE")
                GeneraUrl(url, True, True, True)
                ' The print request goes to page 2 with azione stampaetichetta_esterna and loads
                ' into container2, leaving the listing in container1 in place.
                ButtonStampaDocumentt.Attributes.Add("onclick", "AjaxExecute('" & url & "','" & TestoJs(Request("container2")) & "','POST');")

                Cella.Controls.Add(ButtonStampaDocumentt)
                Riga.Cells.Add(Cella)
                Table.Rows.Add(Riga)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per production-order output record, taking product, order number, date and
    ''' line from the order record loaded through FunzioniOrdiniProduzione.
    ''' </summary>
    Private Sub StampaTabella_DatiOrdPrzVers(ByRef DBData As OdbcConnection, ByRef RigheDati As IEnumerator, ByRef Table As WebControls.Table)
        Try
            Dim ValoreProdotto As String = ""

            'Dichiaro le verie classi con cui leggo i dati
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing
            Dim Ordine As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Dim ChiaveOrdine As Integer = 0

            'Aggiungo le righe vere e proprie con i valori che mi servono 
            While RigheDati.MoveNext
                ' The order is fetched whenever CHIAVEORDINE differs from ChiaveOrdine;
                ' CHIAVEORDINE must parse as an Integer, or the loop ends with an exception.
                If ChiaveOrdine <> Integer.Parse((RigheDati.Current("CHIAVEORDINE") & "").Trim) Then
                    'Recuper l'odrine dal database
                    Ordine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, Integer.Parse((RigheDati.Current("CHIAVEORDINE") & "").Trim), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    ' A key of 0 or less means no order was found; the exception message carries
                    ' the CHIAVEORDINE, is logged by the Catch below, and no further rows are
                    ' added.
                    If Ordine.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & (RigheDati.Current("CHIAVEORDINE") & "").Trim)
                    End If
                End If

                ' Descrizione Articolo logico
                Riga = New TableRow
                Cella = New TableCell
                Cella.Width = Unit.Percentage(37)

                ValoreProdotto = Ordine.CodiceProdotto
                'Recupero le descrizioni del prodotto
                Cella.Text = Ordine.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", Ordine.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Riga.Cells.Add(Cella)
                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)

                'Recupero le informazioni dell'ordine di produzione 
                If Language.ContainsKey("nordine") Then Cella.Text = Language("nordine") Else Cella.Text = "nordine"
                Cella.Text &= " " & Ordine.NumeroOrdine
                If Language.ContainsKey("dataordine") Then
                    Cella.Text &= " " & Language("dataordine")
                Else
                    Cella.Text &= " dataordine"
                End If

                ' DataOrdine is expected as yyyyMMdd text and is shown as dd/MM/yyyy.
                Cella.Text &= " " & Date.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                Riga.Cells.Add(Cella)

                'Recupera  la descrizione della linea produttiva associata alla chiave Ordine
                Cella = New TableCell
                Cella.Width = Unit.Percentage(18)
                Cella.HorizontalAlign = HorizontalAlign.Left
                If (Ordine.LineaProduzione & "").Trim() <> "" Then
                    ' The line description is read from an_prz_linee by CODICE; a blank line code
                    ' shows a non-breaking space instead.
                    Cella.Text = Ordine.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", Ordine.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Else
                    Cella.Text = "&nbsp"
                End If
                Riga.Cells.Add(Cella)

                'Imposto il Valore della quantita prevista
                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)
                Cella.HorizontalAlign = HorizontalAlign.Right
                ' QUANTITA comes from this dt_ordprz_vers row and uses NumeroDecimaliQuantita
                ' decimals.
                Cella.Text = Decimal.Parse(RigheDati.Current("QUANTITA")).ToString("N" & NumeroDecimaliQuantita)
                Riga.Cells.Add(Cella)

                'Aggiungo una cella di controllo 
                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Width = Unit.Percentage(3)
                Dim TextQuantita As New TextBox
                TextQuantita.Width = Unit.Percentage(60)
                ' Each row gets a quantity box with id TextQuantita_ plus the record's CHIAVE,
                ' starting at 1; CheckTextBoxValue is called with 'number' on every key release.
                TextQuantita.ID = "TextQuantita_" & RigheDati.Current("CHIAVE")
                TextQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                TextQuantita.CssClass = "InputWhiteRight"
                TextQuantita.Text = "1"
                Cella.Controls.Add(TextQuantita)
                Riga.Cells.Add(Cella)


                'imposto la cella di destra
                Cella = New TableCell
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Width = Unit.Percentage(2)
                Riga.Cells.Add(Cella)


                Table.Rows.Add(Riga)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Extends a query string in place. The search and mode pieces are not literal values: each
    ''' closes the surrounding single-quoted JavaScript string, concatenates a value read from the
    ''' page in the browser, and reopens the string, so the result is usable only inside
    ''' AjaxExecute('...').
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean, ByVal Cerca As Boolean, ByVal Modalita As Boolean)
        Try
            If Container Then
                'Paramentri container
                Url &= "&container1=" & TestoJs(Request("container1"))
                Url &= "&container2=" & TestoJs(Request("container2"))
                Url &= "&container3=" & TestoJs(Request("container3"))
            End If

            If Cerca Then
                'Parametri cerca
                If (Request("programma") & "").Trim() = "" OrElse (Request("programma") & "").Trim() = "GestioneDDTFornitore" Then
                    Url &= "&findprodotto='+ encodeURIComponent($('" & Me.ClientID & "_FindProdotto_Hidden').value)+'"
                    Url &= "&cercalotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLotto_Hidden').value)+'"
                    Url &= "&cercaddt='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCercaDDT_Hidden').value)+'"
                ElseIf (Request("programma") & "").Trim() <> "" AndAlso (Request("programma") & "").Trim() = "GestioneOrdiniProduzione" Then
                    Url &= "&cercaordineprod='+ encodeURIComponent($('" & Me.ClientID & "_FindOrdPrz_Hidden').value)+'"
                End If
            End If

            If Modalita Then
                'Parametri della modalita 
                Url &= "&programma='+ $('" & Me.ClientID & "_DropProgramma').value +'"

                If (Request("programma") & "").Trim() = "" OrElse (Request("programma") & "").Trim() = "GestioneDDTFornitore" Then
                    ' DropModalita exists only in DDT mode, so it is read under the same condition
                    ' that creates it.
                    Url &= "&modalita='+ $('" & Me.ClientID & "_DropModalita').value +'"
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Escapes a value for use inside a JavaScript string literal; concatenating "" first turns a
    ''' missing request value into an empty string.
    ''' </summary>
    Private Function TestoJs(ByVal Valore As String) As String
        Return HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function


End Class
