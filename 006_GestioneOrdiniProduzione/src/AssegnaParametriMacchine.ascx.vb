' Serves a web user control for assigning parameters to stampo/pressa/mescola combinations. The
' "azione" request value decides what each request does: every AJAX call re-enters Page_Load and
' runs one step. A request with no known action draws three empty container divs and a script that
' asks for the table. Later requests draw the sortable, paged table, or they open, check and save
' the combination, parameter, note and signalling-level windows. InizializzaValori must run before
' any action, because it fills the shared fields that every renderer reads: the function and
' parameter lists, the kernel helpers, and the paging and sort state. The paging values, sort
' values and container names are read again from each request.
Imports System.Data.Odbc
Imports System.Data
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniProdotti

Partial Public Class AssegnaParametriMacchine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Functions enabled for the current app, taken from Utility.GetFunctions. A NUMERODECIMALI
    ''' entry here overrides the one in ListaParametri.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Parameters of the current app. They supply NUMERODECIMALI and RIGHEXAUTOCOMPLETAMENTO.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)
    Private NumeroRighePerPagina As Integer
    ''' <summary>
    ''' Page count sent back by the client as "totalpage", or 1 when absent. The table gets a pager
    ''' footer only when this is neither 0 nor 1.
    ''' </summary>
    Private TotalPage As Integer
    ''' <summary>
    ''' Current page, 1-based, read from "actualpage". Defaults to 1.
    ''' </summary>
    Private ActualPage As Integer
    ''' <summary>
    ''' Column key the table is sorted on. The default "CHIAVE" matches none of the header sort
    ''' buttons, so on first load every button is drawn in its inactive style.
    ''' </summary>
    Private Ord_Dettaglio As String
    ''' <summary>
    ''' Sort direction, "crescente" or "decrescente". The sort buttons compare it after
    ''' lower-casing.
    ''' </summary>
    Private Ord_Verso As String
    ''' <summary>
    ''' Number of suggestions offered by autocompletion. Defaults to 5.
    ''' </summary>
    Private NumeroRigheAutocompletamento As Integer
    ''' <summary>
    ''' Decimal digits to use. Stays 0 unless NUMERODECIMALI is configured.
    ''' </summary>
    Private NumeroDecimali As Integer
    Private FormatoDecimali As NumberFormatInfo
    Private FunzioniProdotti As PWKernel.FunzioniProdotti


    Public Sub New()
    End Sub


    ''' <summary>
    ''' Gives the control a fixed ID, so that Me.ClientID and the "_Container1/2/3" names built from
    ''' it come out the same on every request. The AJAX URLs and scripts rely on those names
    ''' matching the divs drawn on the first load.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init


        'Setto l'ID della User Control
        Me.ID = "AssegnaParametriMacchine"
    End Sub


    ''' <summary>
    ''' Single entry point for both the first page load and every AJAX callback. It rebuilds the
    ''' session-based helpers, loads the dictionary and the shared state, then runs only the branch
    ''' named by "azione". Each branch adds its output to Me.Controls.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '---------------------------------------------------------------------------
        ' LANCIATO AL CARICAMENTO DELLA PAGINA
        '---------------------------------------------------------------------------

        ' Importo le variabili di sessione
        Login = CType(Session("PWLOGIN"), TelnoVan.TelnoVan.StrutturaLogin)

        ' Creo la classe di utilità
        Utility = New TelnoVan.TelnoVan(Login)

        ' Any exception from here on is logged and not rethrown. Controls added before the failure
        ' are still part of the output.
        Try

            'carico il dizionario delle parole
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")

            ' Must come before the Select, because every branch reads the lists, helpers and
            ' paging/sort fields filled here.
            Call InizializzaValori()


            ' Gestisco il comando richiesto
            Select Case (Request("azione") & "").Trim.ToLower
                ' The action name is trimmed and lower-cased before matching, so " CaricaTabella "
                ' also lands here. This branch only redraws the table, using the paging and sort
                ' values already in the request.
                Case "caricatabella"
                    Call StampaTabella()
                ' Each paging action first changes ActualPage through its helper, then redraws the
                ' table with the new value.
                Case "pagebackward"
                    Call PageBackward()
                    Call StampaTabella()
                Case "pageforward"
                    Call PageForward()
                    Call StampaTabella()
                Case "pagego"
                    Call PageGo()
                    Call StampaTabella()
                Case "eliminaabbinamento"
                    ' Deletion takes two round trips. If confermato is not exactly "true", a
                    ' PWWindow keyed "dm_eliminaabbinamento" is shown instead, and only a later
                    ' request with confermato=true runs the delete.
                    If Request("confermato") & "" = "true" Then Call EliminaCombinazionePresseStampiMescole() Else Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "dm_" & Request("azione"), Request))
                ' Insert and copy share the same form and the same check. ControllaDatiInseriti
                ' returns an empty string when the data is acceptable, and otherwise the text to
                ' display.
                Case "inserisciabbinamento", "copiaabbinamento"
                    If Request("confermato") & "" = "true" Then
                        Dim dati As String = ControllaDatiInseriti()
                        If dati.IsEmpty Then
                            If Request("azione") = "copiaabbinamento" Then
                                Call CopiaCombinazionePresseStampiMescole()
                            Else
                                Call InserisciCombinazionePresseStampiMescole()
                            End If
                        Else
                            ' On invalid data the form is drawn again first and the message window
                            ' is added after it, so both appear in the same response.
                            Call GeneraWindowAbbinamento()
                            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, dati, Request))
                        End If
                    Else
                        ' Step without confirmation: only the form is drawn, and nothing is saved.
                        Call GeneraWindowAbbinamento()
                    End If
                Case "gestioneabbinamento_parametri"
                    Call GeneraWindowAbbinamento_Parametri()
                Case "eliminaparametro"
                    ' Deletes the parameter row keyed by "chiave" at once, with no confirmation
                    ' step. It then redraws the parameter window so the list no longer shows the
                    ' row.
                    FunzioniOrdiniProduzione.EliminaCombinazionePresseStampiMescole_Parametri(Request("chiave"))
                    Call GeneraWindowAbbinamento_Parametri()
                Case "inserisciparametro"
                    ' Unlike modificaparametro, insertion is not gated by confermato, so the check
                    ' runs on every request for this action.
                    Dim datiString As String = ControllaDatiParametriInseriti()

                    If (datiString & "").Trim = "" Then
                        Call InserisciParametroCombinazione()
                        ' After a successful insert the response holds only a script. That script
                        ' asks for gestioneabbinamento_parametri again with the same
                        ' chiavecombinazione, loading the refreshed window into the container
                        ' named by container2.
                        Dim url As String = "app=" & Request("app")
                        url &= "&page=" & Request("page")
                        url &= "&azione=gestioneabbinamento_parametri"

                        url &= "&chiavecombinazione=" & Request("chiavecombinazione")

                        Call GeneraUrl(url, True, True, True, True)
                        Dim myScript As New HtmlControls.HtmlGenericControl("Script")
                        ' The URL goes in as GeneraUrl builds it (its '+ ... +' pieces close the
                        ' literal); the container name is encoded for the single-quoted literal.
                        myScript.InnerHtml = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                        Me.Controls.Add(myScript)
                    Else
                        ' On an error the parameter window is redrawn and the message from
                        ' ControllaDatiParametriInseriti is shown with it. Nothing is saved.
                        Call GeneraWindowAbbinamento_Parametri()
                        Call GeneraWindowInformazioni(datiString)
                    End If
                Case "modificaparametro"
                    ' Follows the same two-step pattern as the combination form. Without
                    ' confermato the window is only drawn. With it, the data is checked, saved,
                    ' and the window reloaded by the same kind of script used after an insert.
                    If Request("confermato") & "" = "true" Then
                        Dim datiString As String = ControllaDatiParametriInseriti()


                        If (datiString & "").Trim = "" Then
                            Call ModificaParametroCombinazione()
                            Dim url As String = "app=" & Request("app")
                            url &= "&page=" & Request("page")
                            url &= "&azione=gestioneabbinamento_parametri"
                            url &= "&chiavecombinazione=" & Request("chiavecombinazione")
                            Call GeneraUrl(url, True, True, True, True)
                            Dim myScript As New HtmlControls.HtmlGenericControl("Script")
                            myScript.InnerHtml = "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                            Me.Controls.Add(myScript)
                        Else
                            Call GeneraWindowAbbinamento_Parametri()
                            Call GeneraWindowInformazioni(datiString)
                        End If
                    Else
                        Call GeneraWindowAbbinamento_Parametri()
                    End If
                Case "stampapdf"
                    Call GeneraStampaParametriCombinazione()
                ' Viewing notes and managing notes both open the same note window.
                Case "gestionenote", "visualizzanote"
                    Call GeneraWindowNote()
                Case "inseriscinota"
                    Call InserisciNota()
                Case "modificanota"
                    ' A note change is saved only when confermato is exactly "true". Otherwise the
                    ' note window is shown again.
                    If (Request("confermato") & "") = "true" Then
                        Call ModificaNota()
                    Else
                        Call GeneraWindowNote()
                    End If
                Case "eliminanota"
                    Call EliminaNota()
                Case "livellosegnalazioni"
                    ' Here confermato is trimmed before comparing, so " true" also counts as
                    ' confirmed.
                    If (Request("confermato") & "").Trim = "true" Then
                        Call ModificaLivelloSegnalazioni()
                    Else
                        Call GeneraWindowLivelloSegnalazioni()
                    End If
                ' An unknown or missing action is treated as the first load of the page.
                Case Else
                    ' Nuovo Caricamento
                    Call GeneraContainer()
            End Select

        Catch ex As Exception
            ' The error is logged against the current user and is not rethrown.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills this request's shared state from the app configuration and the request. If a step
    ''' fails, for instance on a non-numeric NUMERODECIMALI or actualpage, the error is logged and
    ''' the remaining assignments are skipped. The later fields then keep their defaults: ActualPage
    ''' and TotalPage stay 0 and the sort fields stay Nothing.
    ''' </summary>
    Private Sub InizializzaValori()


        Try
            'recupero le funzionalità disponibili
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)

            'recupero le parametri disponibili
            ListaParametri = Utility.GetParameters(Request("app"), "", True)

            ' The kernel helpers are created again on each request with the current login.
            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

            ' Only the currency decimal separator is set to a comma. Every other NumberFormatInfo
            ' setting keeps the default of a new instance.
            FormatoDecimali = New NumberFormatInfo
            FormatoDecimali.CurrencyDecimalSeparator = ","

            'recupero il numero decimali
            NumeroDecimali = 0
            ' The parameter value is read first and the function value second, so the function
            ' value wins when both are set. For example, parameter 2 and function 3 give 3
            ' decimals. Integer.Parse throws on non-numeric text.
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri("NUMERODECIMALI") & "").Trim <> "" Then NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))

            'carico il numero di pagina attuale
            If (Request("actualpage") & "") <> "" Then
                ' Integer.Parse throws on a non-numeric value, which ends this method through the
                ' Catch.
                ActualPage = Integer.Parse(Request("actualpage"))
            Else
                ActualPage = 1
            End If

            'carico il numero pagine totale
            If (Request("totalpage") & "") <> "" Then
                TotalPage = Integer.Parse(Request("totalpage"))
            Else
                TotalPage = 1
            End If

            'carico le possibili variabili
            If (Request("orddettaglio") & "").Trim <> "" Then
                ' The column name received is kept as it is. It is later compared case-sensitively
                ' with the header column keys.
                Ord_Dettaglio = Request("orddettaglio")
            Else
                Ord_Dettaglio = "CHIAVE"
            End If
            If (Request("ordverso") & "").Trim <> "" Then
                Ord_Verso = Request("ordverso")
            Else
                Ord_Verso = "crescente"
            End If

            'imposto il numero di righe per l'auto completamento 
            'recupero il parametri inserito nelle funzionalita applicative
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") Then
                ' CInt converts the stored text. When the key is missing, the default of 5
                ' suggestions applies.
                NumeroRigheAutocompletamento = CInt(ListaParametri("RIGHEXAUTOCOMPLETAMENTO"))
            Else
                NumeroRigheAutocompletamento = 5
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ''' <summary>
    ''' Draws the three empty target divs and a startup script that requests the table. Later
    ''' requests learn the div names from the container1/2/3 values placed in this URL, so those
    ''' values must stay in step with the IDs set here.
    ''' </summary>
    Private Sub GeneraContainer()
        '--------------------------------------------------------------------------------
        ' GENERA I CONTAINER DELLA PAGINA
        '--------------------------------------------------------------------------------

        Try
            Dim container As HtmlControls.HtmlGenericControl
            '---------------------------------------------------------------------------
            ' CONTAINER PORTALBASEUSERCONTROLS
            '---------------------------------------------------------------------------

            'Genero il div container1
            container = New HtmlControls.HtmlGenericControl("DIV")
            container.ID = "Container1"
            Me.Controls.Add(container)


            'Genero il div container2
            container = New HtmlControls.HtmlGenericControl("DIV")
            container.ID = "Container2"
            Me.Controls.Add(container)


            'Genero il div container3
            container = New HtmlControls.HtmlGenericControl("DIV")
            container.ID = "Container3"
            Me.Controls.Add(container)

            '----------------------------------------------------------

            Dim sUrl As String

            'Richiamo la pagina che mi carica la tabella
            sUrl = "app=" & Request("app")
            sUrl &= "&page=" & Request("page")
            sUrl &= "&azione=caricatabella"
            ' The names sent are ClientID plus "_ContainerN", matching the client IDs the child
            ' divs get inside this control.
            sUrl &= "&container1=" & Me.ClientID & "_Container1"
            sUrl &= "&container2=" & Me.ClientID & "_Container2"
            sUrl &= "&container3=" & Me.ClientID & "_Container3"

            Dim myScript As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' Here the whole URL is JavaScript-encoded because it is built only from request
            ' values, without GeneraUrl. The table is loaded into Container1.
            myScript.InnerHtml = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(sUrl) & "','" & HttpUtility.JavaScriptStringEncode(Me.ClientID & "_Container1") & "','POST');"
            Me.Controls.Add(myScript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the full table view for the current page and sort, in this order: refresh script,
    ''' toolbar, optional title, then the scroll table. The scroll table is added to Me.Controls
    ''' before its header, body and footer are assigned.
    ''' </summary>
    Private Sub StampaTabella()
        '----------------------------------------------------------------------------
        ' GENERA LA TABELLA DELLA RICERCA 
        '----------------------------------------------------------------------------


        Dim myConn As New OdbcConnection

        Try

            ' The connection is opened here and lent to StampaTabella_Dati for the body. It is
            ' closed at the end of the Try, and the Finally closes it only if an exception left it
            ' open.
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()

            'genero lo script per l'aggiornamento della pagina
            Dim script As New HtmlControls.HtmlGenericControl("SCRIPT")
            script.InnerHtml = Utility.CreaScriptAggirnaTab("Param.Stam.", "Assegna parametri stampi/presse/mescole", "")
            Me.Controls.Add(script)

            ' stampo il toolbar
            Call StampaTabella_ToolBar()

            'Controllo se non sia all'interno della gestione prodotti
            If (Request("origine") & "").Trim <> "GestioneProdotti" Then Call StampaTabella_Intestazione()

            ' creo la tabella
            Dim sTab As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containerordprod", 95, False, 0, True, True)


            Me.Controls.Add(sTab)

            ' stampo l'header della tabella
            sTab.Header = StampaTabella_HerderRow()

            ' stampo il body della tabella
            sTab.Body = StampaTabella_Dati(myConn)

            ' stampo la paginazione se presente
            If TotalPage <> 0 AndAlso TotalPage <> 1 Then sTab.Footer = StampaTabella_Paginazione()

            '-----------------------------------------------
            'Gestisco la pressione del tasto INVIO
            Dim listAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Enter key is mapped to the client ID ClientID_ButtonCerca.
            listAction.EnterKey = Me.ClientID & "_ButtonCerca"

            ' Creo il tastaierino
            Dim keyboard As New ControlliGrafici.KeyboardManager(Login, listAction, "ricercaordprod")
            Me.Controls.Add(keyboard)

            myConn.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the toolbar above the table. Inside product management (origine=GestioneProdotti),
    ''' the add button appears only when modalitascheda is "1" and the desktop button never appears.
    ''' Elsewhere both buttons appear.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()
        '-------------------------------------------------------------
        ' GENERA IL TOOLBAR DELLA RICERCA
        '-------------------------------------------------------------

        Try

            ' Genero il toolbar
            Dim toolbar As New ControlliGrafici.ToolBar(Login, "toolricercaordprod", False)
            toolbar.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard

            Dim urlComandi As String
            Dim stringaAAC As String = ""

            'Controllo se non sia all'interno della gestione prodotti
            If (Request("origine") & "").Trim <> "GestioneProdotti" OrElse (Request("modalitascheda") & "").Trim = "1" Then
                'Bottone inserimento
                urlComandi = "app=" & Request("app")
                urlComandi &= "&page=" & Request("page")
                urlComandi &= "&azione=inserisciabbinamento"

                Call GeneraUrl(urlComandi, True, True, True, True)

                ' Captions come from the dictionary and fall back to the key itself when there is
                ' no translation. Every caption in this control follows this pattern.
                If Language.ContainsKey("inserisciabbinamento") Then stringaAAC = Language("inserisciabbinamento") Else stringaAAC = "inserisciabbinamento"
                ' The add button loads the combination form into the container named by
                ' container2. There, Page_Load's inserisciabbinamento branch draws the form
                ' because confermato is absent.
                toolbar.AddButton("AjaxExecute('" & urlComandi & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonAdd", stringaAAC, 4)
            End If

            'Controllo se non sia all'interno della gestione prodotti
            If (Request("origine") & "").Trim <> "GestioneProdotti" Then
                'ritorno al desktop
                If Language.ContainsKey("tornaadesktop") Then stringaAAC = Language("tornaadesktop") Else stringaAAC = "tornaadesktop"
                ' The app name is JavaScript-encoded because it ends up inside a single-quoted
                ' href assignment. The page value is always 1.
                toolbar.AddButton("window.location.href='default.aspx?app=" & HttpUtility.JavaScriptStringEncode(Request("app")) & "&page=1'", "ButtonDesktop", stringaAAC, 11)
            End If


            Me.Controls.Add(toolbar)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ''' <summary>
    ''' Title row shown only outside product management. It has an 80-pixel icon cell styled with
    ''' the user's Login.Icona class and a caption cell.
    ''' </summary>
    Private Sub StampaTabella_Intestazione()
        '------------------------------------------------------------------------
        ' GENERA LA TABELLA DELL'INTESTAZIONE
        '------------------------------------------------------------------------
        Try
            ' gestisco la tabella
            Dim table As New WebControls.Table
            table.CssClass = "WhiteTable"
            table.Width = Unit.Percentage(100)
            table.CellPadding = 3
            table.CellSpacing = 0
            Dim row As WebControls.TableRow
            Dim cell As WebControls.TableCell
            Dim img As HtmlControls.HtmlGenericControl

            row = New WebControls.TableRow
            cell = New WebControls.TableCell
            cell.Width = Unit.Pixel(80)
            img = New HtmlControls.HtmlGenericControl("DIV")
            img.Attributes.Add("Class", "IconDiv " & Login.Icona)
            cell.Controls.Add(img)
            row.Cells.Add(cell)

            cell = New WebControls.TableCell
            cell.CssClass = "BlueCell"

            If Language.ContainsKey("assegnaoparametrimacchine") Then cell.Text = Language("assegnaoparametrimacchine") Else cell.Text = "assegnaoparametrimacchine"
            row.Cells.Add(cell)

            table.Rows.Add(row)

            Me.Controls.Add(table)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header table: one caption row with a sort button per data column, then the filter
    ''' row added by StampaTabella_HerderRow_Filtri. Returns Nothing on error, which leaves the
    ''' scroll table without a header.
    ''' </summary>
    Private Function StampaTabella_HerderRow() As WebControls.Table
        '-------------------------------------------------------------------------------------------------
        ' CREO L'HEADER DELLA TABELLA
        '-------------------------------------------------------------------------------------------------

        Try

            'genero la prima tabella che avra la colonna del filtro
            Dim itemTable As New WebControls.Table
            itemTable.CssClass = "HeaderTable"
            itemTable.Width = Unit.Percentage(100)
            itemTable.CellSpacing = 0
            itemTable.CellPadding = 0

            'Genero la riga del filtro
            Dim itemRowFiltri As WebControls.TableRow
            itemRowFiltri = New WebControls.TableRow
            itemRowFiltri.CssClass = "HeaderRow"
            Dim itemCellFiltri As WebControls.TableHeaderCell
            Dim itemLabel As WebControls.Label
            'Controllo se non sia all'interno della gestione prodotti


            If (Request("origine") & "").Trim <> "GestioneProdotti" Then

                itemCellFiltri = New WebControls.TableHeaderCell
                itemCellFiltri.Width = Unit.Percentage(20)
                itemLabel = New WebControls.Label
                If Language.ContainsKey("prodotto") Then
                    itemLabel.Text = Language("prodotto")
                Else
                    itemLabel.Text = "prodotto"
                End If
                itemCellFiltri.Controls.Add(itemLabel)
                itemCellFiltri.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("PRODOTTO"))
                itemRowFiltri.Cells.Add(itemCellFiltri)
            End If


            itemCellFiltri = New WebControls.TableHeaderCell
            If (Request("origine") & "").Trim <> "GestioneProdotti" Then
                itemCellFiltri.Width = Unit.Percentage(20)
            Else
                itemCellFiltri.Width = Unit.Percentage(25)
            End If

            itemLabel = New WebControls.Label
            If Language.ContainsKey("stampo") Then
                itemLabel.Text = Language("stampo")
            Else
                itemLabel.Text = "stampo"
            End If
            itemCellFiltri.Controls.Add(itemLabel)
            itemCellFiltri.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("STAMPO"))
            itemRowFiltri.Cells.Add(itemCellFiltri)

            itemCellFiltri = New WebControls.TableHeaderCell
            If (Request("origine") & "").Trim <> "GestioneProdotti" Then
                itemCellFiltri.Width = Unit.Percentage(20)
            Else
                itemCellFiltri.Width = Unit.Percentage(25)
            End If
            itemLabel = New WebControls.Label
            If Language.ContainsKey("pressa") Then
                itemLabel.Text = Language("pressa")
            Else
                itemLabel.Text = "pressa"
            End If
            itemCellFiltri.Controls.Add(itemLabel)
            itemCellFiltri.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("PRESSA"))
            itemRowFiltri.Cells.Add(itemCellFiltri)

            itemCellFiltri = New WebControls.TableHeaderCell
            If (Request("origine") & "").Trim <> "GestioneProdotti" Then
                itemCellFiltri.Width = Unit.Percentage(20)
            Else
                itemCellFiltri.Width = Unit.Percentage(25)
            End If
            itemLabel = New WebControls.Label
            If Language.ContainsKey("mescola") Then
                itemLabel.Text = Language("mescola")
            Else
                itemLabel.Text = "mescola"
            End If
            itemCellFiltri.Controls.Add(itemLabel)
            itemCellFiltri.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("MESCOLA"))
            itemRowFiltri.Cells.Add(itemCellFiltri)

            itemCellFiltri = New WebControls.TableHeaderCell
            If (Request("origine") & "").Trim <> "GestioneProdotti" Then
                itemCellFiltri.Width = Unit.Percentage(17)
            Else
                itemCellFiltri.Width = Unit.Percentage(21)
            End If
            itemLabel = New WebControls.Label
            If Language.ContainsKey("fornitore") Then
                itemLabel.Text = Language("fornitore")
            Else
                itemLabel.Text = "fornitore"
            End If
            itemCellFiltri.Controls.Add(itemLabel)
            itemCellFiltri.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("FORNITORE"))
            itemRowFiltri.Cells.Add(itemCellFiltri)

            ' Narrow column for the signalling level. It is captioned "S." with the full name as
            ' its tooltip, and has no sort button.
            itemCellFiltri = New WebControls.TableHeaderCell
            itemCellFiltri.Width = Unit.Percentage(2)
            itemCellFiltri.Text = "S."
            If Language.ContainsKey("livellosegnalazioni") Then
                itemCellFiltri.ToolTip = Language("livellosegnalazioni")
            Else
                itemCellFiltri.ToolTip = "livellosegnalazioni"
            End If
            itemRowFiltri.Cells.Add(itemCellFiltri)

            ' Blank last header cell, with no sort button.
            itemCellFiltri = New WebControls.TableHeaderCell
            itemCellFiltri.Width = Unit.Percentage(2)
            itemCellFiltri.Text = "&nbsp;"
            itemRowFiltri.Cells.Add(itemCellFiltri)


            ' aggiungo la riga all'header
            itemTable.Rows.Add(itemRowFiltri)

            'Aggiungo i filtri
            Call StampaTabella_HerderRow_Filtri(itemTable)

            ' The filter row is added to the same table before it is returned, so a successful
            ' call always yields both header rows.
            Return itemTable

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try


    End Function

    ''' <summary>
    ''' Returns the sort toggle for one column. On the active column, the state "crescente" gets
    ''' class ButtonActiveUpArrow and its URL asks for "decrescente"; the state "decrescente" gets
    ''' ButtonActiveDownArrow and asks for "crescente". Any other column asks for "decrescente". For
    ''' example, with Ord_Dettaglio STAMPO and "crescente", the STAMPO button sends
    ''' orddettaglio=STAMPO&amp;ordverso=decrescente, and the PRESSA button sends
    ''' orddettaglio=PRESSA&amp;ordverso=decrescente.
    ''' </summary>
    Private Function StampaTabella_HerderRow_ButtonOrdinamento(ByVal Colonna As String) As HtmlControls.HtmlInputButton
        '-------------------------------------------------------------------------------------------------
        ' AGGIUNGE IL BOTTONE DI ORDINAMENTO NELLA RIGA DELL'HEADER DELLA TABELLA
        '-------------------------------------------------------------------------------------------------

        Try
            ' --------------------------------------------------------------------------------------
            ' Ordering column
            ' --------------------------------------------------------------------------------------

            'generico bottone per l'ordinamento
            Dim OrderingButton As New HtmlControls.HtmlInputButton

            Dim urlordinamento As String = "app=" & Request("app")
            urlordinamento &= "&page=" & Request("page")
            ' Sorting reloads the table on the current page, with only the order parameters
            ' changed.
            urlordinamento &= "&azione=caricatabella"

            'genera l'url
            Call GeneraUrl(urlordinamento, True, True, True, False)

            ' The comparison with the column key is exact and case-sensitive. A direction other
            ' than the two known words leaves the active button with no onclick and no class.
            If Colonna = Ord_Dettaglio Then
                If Ord_Verso.ToLower = "crescente" Then
                    urlordinamento &= "&orddettaglio=" & Colonna
                    urlordinamento &= "&ordverso=decrescente"

                    ' The reload goes to the container named by container1, the one that holds the
                    ' table.
                    OrderingButton.Attributes.Add("onclick", "AjaxExecute('" & urlordinamento & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")
                    OrderingButton.Attributes.Add("class", "ButtonActiveUpArrow")
                ElseIf Ord_Verso.ToLower = "decrescente" Then
                    urlordinamento &= "&orddettaglio=" & Colonna
                    urlordinamento &= "&ordverso=crescente"

                    OrderingButton.Attributes.Add("onclick", "AjaxExecute('" & urlordinamento & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")
                    OrderingButton.Attributes.Add("class", "ButtonActiveDownArrow")
                End If
            Else
                urlordinamento &= "&orddettaglio=" & Colonna
                urlordinamento &= "&ordverso=decrescente"
                OrderingButton.Attributes.Add("onclick", "AjaxExecute('" & urlordinamento & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');")
                OrderingButton.Attributes.Add("class", "ButtonNotActiveDownArrow")
            End If

            Return OrderingButton

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function


End Class
