' Shows the customer groupings that still have rows waiting to be invoiced, as an ASP.NET user
' control driven by the "azione" request value. A plain load builds three empty DIV containers and
' a script that calls AjaxExecute back with azione=showtable. That second request runs
' GeneraPagina, which prints the toolbar, the title block and a paged ScrollTable filled from a
' UNION over dt_ddtven_head and vl_ordven. The paging actions move ActualPage and then rebuild the
' same page. Between requests, state lives only in the query string: InizializzaValori re-reads
' the container ids, filters, actualpage, totalpage and sezione, and GeneraUrl writes them back
' into every link.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports ControlliGrafici
Imports WebWindow
Imports System.Data.Odbc
Imports System.Data
Imports System.Web.UI.HtmlControls

''' <summary>
''' Every request builds a new instance. Page_Load and InizializzaValori fill the fields, and the
''' printing methods then read them, so only what the generated URLs carry survives from one AJAX
''' call to the next.
''' </summary>
Public Class IngressoAreaTransitoRigheFattura
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Built in Page_Load from the session login. It supplies the dictionary, functions,
    ''' parameters, code lookups and the error logging used in every Catch.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Most lookups check ContainsKey and fall back to the key text itself. The title cell and the
    ''' clientebloccato message index the dictionary directly, so a missing key there throws and is
    ''' only logged.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Supplies RIGHEPERPAGINA and the agent rights keys AUTORIZZATUTTIAGENTI and AGENTIAUTORIZZATI
    ''' read by StampaTabella_Dati.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Supplies the decimal counts, RIGHEXAUTOCOMPLETAMENTO and PERIODOFATTURAZIONE, the last of
    ''' which drives the mass invoicing date range.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)

    ''' <summary>
    ''' Taken from Session("PWLOGIN") on each request. It gives the connection string, company,
    ''' database type, session id and user used across the control.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

    'Documento Corrente
    Dim Container1 As String
    ''' <summary>
    ''' Container1 to Container3 hold client element ids received as request values. Container1 is
    ''' where the list reloads itself, Container2 receives the toolbar actions and is handed to the
    ''' search popups together with Container3, and Container3 receives the lock information
    ''' request.
    ''' </summary>
    Dim Container2 As String
    Dim Container3 As String
    ''' <summary>
    ''' Each decimal count defaults to 2 in InizializzaValori and is overridden by a non-blank
    ''' application parameter. NumeroDecimaliTotali is always 2.
    ''' </summary>
    Dim NumeroDecimaliValori As Integer
    Dim NumeroDecimaliQuantita As Integer
    Dim NumeroDecimaliSconti As Integer
    Dim NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Defaults to 4 and is passed to every search popup as LimiteDiRigheContainerOpzioni.
    ''' </summary>
    Dim NumeroRigheAutocompletamento As Integer
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita = Nothing
    ''' <summary>
    ''' Page size, used both for the SQL offset and for the TotalPage division. It comes from
    ''' ListaFunzioni RIGHEPERPAGINA, or 20 when that key is missing or blank.
    ''' </summary>
    Dim NumeroRighePerPagina As Integer
    ''' <summary>
    ''' Starts from the request value and is overwritten by StampaTabella_Dati with the fresh count.
    ''' The toolbar is built before that happens, so its links carry the incoming value while the
    ''' footer links carry the new one.
    ''' </summary>
    Dim TotalPage As Integer
    ''' <summary>
    ''' 1-based page number. It can become 0 through PageForward or PageGo when TotalPage is 0, and
    ''' the data query then falls back to offset 0.
    ''' </summary>
    Dim ActualPage As Integer

    ''' <summary>
    ''' Fixing the ID keeps the ClientID prefix predictable. Every client-side id in this control
    ''' (containers, ButtonCerca, InputPage, the search hidden fields) is rebuilt by hand as
    ''' ClientID &amp; "_" &amp; child id, on both the full load and the AJAX requests.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Me.ID = "IngressoAreaTransitoRigheFattura"
    End Sub

    ''' <summary>
    ''' The dictionary, functions and parameters must be loaded before InizializzaValori reads them
    ''' and before any printing method runs. An exception anywhere is logged under "PWNET", and the
    ''' response keeps whatever controls were added before it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)
        Try
            'Recupera Linguaaggio
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")
            'Recupera le funzioni
            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            'Recupera i Parametri dell'Applicazione
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            'Inizializza Valori 
            InizializzaValori()
            'Gestisce le Azioni
            Dim Azione As String = Request("azione") & ""
            ' The paging actions first move ActualPage against the TotalPage received in the
            ' request. GeneraPagina then recomputes TotalPage from the database.
            Select Case Azione
                Case "clientebloccato"
                    ' Shows only an error window naming the user looked up from the idlogin
                    ' request value. No list is built in this case.
                    Dim MyInfoWin As InfoWindow = New WebWindow.InfoWindow(Login, "popuperrore")
                    MyInfoWin.Icon = InfoWindow.IconType.[Error]
                    MyInfoWin.Title = Language("errore")
                    MyInfoWin.Message = Language("lutente") & Utility.RecuperaInformazioniLogin(Request("idlogin")).DescrizioneUtente & Language("staattualmentelavorandosulcliente")
                    MyInfoWin.Height = 150
                    MyInfoWin.Width = 300
                    Me.Controls.Add(MyInfoWin)
                ' Sent by the script from GeneraContainer and by the search button. Its output
                ' replaces the content of container1.
                Case "showtable"
                    GeneraPagina()
                Case "pagebackward"
                    PageBackward()
                    GeneraPagina()
                Case "pageforward"
                    PageForward()
                    GeneraPagina()
                Case "pagego"
                    PageGo()
                    GeneraPagina()
                ' Any other or missing azione is treated as the first full page load. The call on
                ' SbloccaRecordFattureInTransito happens only here, never on the AJAX actions, and
                ' always before the containers are emitted.
                Case Else
                    Dim FunzioniParagoni As New PWKernel.FunzioniFattureVendita(Login)
                    FunzioniParagoni.SbloccaRecordFattureInTransito(False, "SessionID")
                    GeneraContainer()
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Emits the three target DIVs plus a script that immediately requests the list. The page
    ''' itself therefore contains no data, and the table arrives through the showtable call.
    ''' </summary>
    Private Sub GeneraContainer()
        '****************************************************************
        'Aggiunge i container
        '****************************************************************
        Try
            'Creo il container
            Dim Container1 As New HtmlControls.HtmlGenericControl("DIV")
            Container1.ID = "Container1"
            Me.Controls.Add(Container1)

            Dim Container2 As New HtmlControls.HtmlGenericControl("DIV")
            Container2.ID = "Container2"
            Me.Controls.Add(Container2)

            Dim Container3 As New HtmlControls.HtmlGenericControl("DIV")
            Container3.ID = "Container3"
            Me.Controls.Add(Container3)

            'Inizializzo i container
            Dim MyScript As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The showtable call passes on this request's paging, sezione and filter values, so
            ' the list reopens in the same state it was left in.
            MyScript.InnerHtml = "AjaxExecute('app=" & ParametroUrl(Request("app"))
            MyScript.InnerHtml += "&page=" & ParametroUrl(Request("page"))
            MyScript.InnerHtml += "&azione=showtable"
            ' The container ids are sent as ClientID plus "_" plus the DIV id. The next request
            ' reads them back in InizializzaValori as Container1 to Container3.
            MyScript.InnerHtml += "&container1=" & Me.ClientID & "_" & Container1.ID
            MyScript.InnerHtml += "&container2=" & Me.ClientID & "_" & Container2.ID
            MyScript.InnerHtml += "&container3=" & Me.ClientID & "_" & Container3.ID

            MyScript.InnerHtml += "&actualpage=" & ParametroUrl(Request("actualpage"))
            MyScript.InnerHtml += "&totalpage=" & ParametroUrl(Request("totalpage"))

            MyScript.InnerHtml += "&sezione=" & ParametroUrl(Request("sezione"))
            MyScript.InnerHtml += "&findcliefatt=" & ParametroUrl(Request("findcliefatt"))
            MyScript.InnerHtml += "&findcliesped=" & ParametroUrl(Request("findcliesped"))
            MyScript.InnerHtml += "&findcausale=" & ParametroUrl(Request("findcausale"))
            MyScript.InnerHtml += "&findmodalitapagamento=" & ParametroUrl(Request("findmodalitapagamento"))

            ' The second argument makes container1 the element that receives the response, and the
            ' request is sent as POST.
            MyScript.InnerHtml += "','" & Me.ClientID & "_" & Container1.ID & "','POST');"

            Me.Controls.Add(MyScript)
        Catch ex As Exception
            'Errore durante la creazione dei container
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' A value that fails to parse jumps to the Catch, so every later assignment is skipped. For
    ''' example, a non-numeric NUMERODECIMALIQUANTITA leaves NumeroRighePerPagina and ActualPage at
    ''' 0 and FunzioniFattureVendita at Nothing.
    ''' </summary>
    Private Sub InizializzaValori()
        '****************************************************************
        'Recupera le variaibile pssate come parametro
        '****************************************************************
        Try
            'Assegna i container
            Container1 = Request("container1") & ""
            Container2 = Request("container2") & ""
            Container3 = Request("container3") & ""

            NumeroDecimaliValori = 2
            ' A parameter is used only when the key exists and its trimmed text is not blank. A
            ' blank value keeps the default of 2.
            If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If

            NumeroDecimaliQuantita = 2
            If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If

            NumeroDecimaliSconti = 2
            If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If

            NumeroDecimaliTotali = 2

            NumeroRigheAutocompletamento = 4
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso (ListaParametri("RIGHEXAUTOCOMPLETAMENTO") & "").Trim <> "" Then
                ' The string is converted implicitly to Integer. Non-numeric text throws and ends
                ' initialisation through the Catch.
                NumeroRigheAutocompletamento = ListaParametri("RIGHEXAUTOCOMPLETAMENTO")
            End If

            ' The page size is read from ListaFunzioni, not ListaParametri like the settings
            ' above.
            If ListaFunzioni.ContainsKey("RIGHEPERPAGINA") AndAlso (ListaFunzioni("RIGHEPERPAGINA") & "").Trim <> "" Then
                NumeroRighePerPagina = ListaFunzioni("RIGHEPERPAGINA")
            Else
                NumeroRighePerPagina = 20
            End If

            ' A missing actualpage or totalpage means page 1 of 1. A new search, which sends
            ' neither, therefore always restarts from the first page.
            If Request("actualpage") & "" <> "" Then
                ActualPage = Integer.Parse(Request("actualpage"))
            Else
                ActualPage = 1
            End If

            If Request("totalpage") & "" <> "" Then
                TotalPage = Integer.Parse(Request("totalpage"))
            Else
                TotalPage = 1
            End If

            FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        Catch ex As Exception
            'Errore in inizializza variabili
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Opens one ODBC connection for the whole rendering and lends it to StampaTabella, which runs
    ''' all the counting, data and lookup queries on it. The toolbar and title need no database
    ''' access. Errors here are logged under Login.Utente rather than "PWNET".
    ''' </summary>
    Private Sub GeneraPagina()
        Dim DBData As New OdbcConnection
        Try
            'Stringa di connessione
            DBData.ConnectionString = Login.DBAziendaString

            'Apre la connessione
            DBData.Open()

            'Stampa Toolbar
            StampaTabella_ToolBar()

            'Stampa Intestazione
            StampaTabella_Intestazione()

            'Stampa Documento
            StampaTabella(DBData)

            'Chiude il database
            DBData.Close()
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        Finally
            ' The Finally closes a connection that an exception left open, so it is closed once
            ' whichever path was taken.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds four buttons with function keys F2, F3, F4 and F12. The first three post to page=3
    ''' into container2 and carry containers, filters, paging and sezione through GeneraUrl. The
    ''' last one replaces the whole window with the desktop page.
    ''' </summary>
    Private Sub StampaTabella_ToolBar()
        Try
            'Toolbar
            Dim ToolbarGenerica As New ToolBar(Login, "toolingareatrfatt", False, ToolBar.AttivaStutturaTastiFunzione.NonAttivare)

            'Bottoni toolbar
            Dim testo As String = ""
            Dim Url As String = ""
            Url = "app=" & ParametroUrl(Request("app"))
            Url += "&page=3"
            Url += "&azione=nuoverighefatturaintransito"
            GeneraUrl(Url, True, True, True)
            If Language.ContainsKey("nuoverighepercliente") = True Then
                testo = Language("nuoverighepercliente")
            Else
                testo = "nuoverighepercliente"
            End If
            ToolbarGenerica.AddButton("AjaxExecute('" & Url & "','" & ParametroScript(Request("container2")) & "','POST')", "ButtonAdd", testo, KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)

            Url = "app=" & ParametroUrl(Request("app"))
            Url += "&page=3"
            Url += "&azione=fatturazionecentralizzata"
            Url += "&tipoelemento=consorzio"
            ' In the prefatture section the request gains prefattura=true, and the label below
            ' switches to the prefatturazione dictionary key.
            If (Request("sezione") & "").Trim = "prefatture" Then Url += "&prefattura=true"

            ' Dates are written as year, two-digit month and two-digit day, and this range covers
            ' the whole current month. DaysInMonth returns 28 to 31, so the end date always has
            ' two day digits.
            Url += "&datada=" & DateTime.Now.Year & DateTime.Now.Month.ToString().PadLeft(2, "0") & "01"
            Url += "&dataa=" & DateTime.Now.Year & DateTime.Now.Month.ToString().PadLeft(2, "0") & DateTime.DaysInMonth(DateTime.Now.Year, DateTime.Now.Month)
            GeneraUrl(Url, True, True, True)
            If (Request("sezione") & "").Trim = "prefatture" Then
                If Language.ContainsKey("prefatturazionecentralizzata") = True Then
                    testo = Language("prefatturazionecentralizzata")
                Else
                    testo = "prefatturazionecentralizzata"
                End If
            Else
                If Language.ContainsKey("fatturazionecentralizzata") = True Then
                    testo = Language("fatturazionecentralizzata")
                Else
                    testo = "fatturazionecentralizzata"
                End If
            End If

            ToolbarGenerica.AddButton("AjaxExecute('" & Url & "','" & ParametroScript(Request("container2")) & "','POST')", "ButtonAdd", testo, KeyboardManager.KeyboardButtonsFunction.F3Key, Nothing)

            Url = "app=" & ParametroUrl(Request("app"))
            Url += "&page=3"
            Url += "&azione=fatturazionedimassa"
            If (Request("sezione") & "").Trim = "prefatture" Then Url += "&prefattura=true"
            ' With PERIODOFATTURAZIONE set to 15GIORNI and today past the 15th, the range is the
            ' 1st to the 15th of the current month. Otherwise it is the whole previous month.
            ' AddMonths(-1) also rolls the year back, so in January the range falls in December of
            ' the previous year.
            If ListaParametri.ContainsKey("PERIODOFATTURAZIONE") AndAlso (ListaParametri("PERIODOFATTURAZIONE") & "").Trim = "15GIORNI" Then
                If Now.Day > 15 Then
                    Url += "&datada=" & Now.Year & Now.Month.ToString().PadLeft(2, "0") & "01"
                Else
                    Url += "&datada=" & Now.AddMonths(-1).Year & Now.AddMonths(-1).Month.ToString().PadLeft(2, "0") & "01"
                End If
            Else
                Url += "&datada=" & Now.AddMonths(-1).Year & Now.AddMonths(-1).Month.ToString().PadLeft(2, "0") & "01"
            End If
            ' The same condition is tested again for the end date, and its branches must stay
            ' paired with the start-date branches above.
            If ListaParametri.ContainsKey("PERIODOFATTURAZIONE") AndAlso (ListaParametri("PERIODOFATTURAZIONE") & "").Trim = "15GIORNI" Then
                If Now.Day > 15 Then
                    Url += "&dataa=" & Now.Year & Now.Month.ToString().PadLeft(2, "0") & "15"
                Else
                    Url += "&dataa=" & Now.AddMonths(-1).Year & Now.AddMonths(-1).Month.ToString().PadLeft(2, "0") & Date.DaysInMonth(Now.AddMonths(-1).Year, Now.AddMonths(-1).Month)
                End If
            Else
                Url += "&dataa=" & Now.AddMonths(-1).Year & Now.AddMonths(-1).Month.ToString().PadLeft(2, "0") & Date.DaysInMonth(Now.AddMonths(-1).Year, Now.AddMonths(-1).Month)
            End If

            GeneraUrl(Url, True, True, True)
            If (Request("sezione") & "").Trim = "prefatture" Then
                If Language.ContainsKey("prefatturazionedimassa") = True Then
                    testo = Language("prefatturazionedimassa")
                Else
                    testo = "prefatturazionedimassa"
                End If
            Else
                If Language.ContainsKey("fatturazionedimassa") = True Then
                    testo = Language("fatturazionedimassa")
                Else
                    testo = "fatturazionedimassa"
                End If
            End If
            ToolbarGenerica.AddButton("AjaxExecute('" & Url & "','" & ParametroScript(Request("container2")) & "','POST')", "ButtonAdd", testo, KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)

            If Language.ContainsKey("tornaadesktop") = True Then
                testo = Language("tornaadesktop")
            Else
                testo = "tornaadesktop"
            End If
            ' Unlike the other buttons, this one navigates the whole window to page=1 and forwards
            ' only the app value.
            ToolbarGenerica.AddButton("window.location.href = 'default.aspx?app=" & ParametroUrl(Request("app")) & "&page=1';", "ButtonDesktop", testo, KeyboardManager.KeyboardButtonsFunction.F12Key, Nothing)

            'Aggiunge la toolbar
            Me.Controls.Add(ToolbarGenerica)
        Catch Ex As Exception
            'Errore durante la creazione della toolbar e del testo
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a one-row table split 6% and 94%: an icon DIV, then a blue cell whose two lines come
    ''' from dictionary keys read without a fallback.
    ''' </summary>
    Private Sub StampaTabella_Intestazione()
        Try
            'Creo tabella intestazione
            Dim IntestazioneTabella As New Table
            IntestazioneTabella.CssClass = "WhiteTable"
            IntestazioneTabella.Width = Unit.Percentage(100)
            IntestazioneTabella.CellPadding = 1
            IntestazioneTabella.CellSpacing = 1

            'Colonna Icone
            Dim MyRow As New TableRow
            Dim MyCell As New TableCell
            MyCell.Width = Unit.Percentage(6)
            Dim Icone As New HtmlControls.HtmlGenericControl("DIV")
            Icone.Attributes.Add("Class", "IconDiv FattureVendita")
            MyCell.Controls.Add(Icone)
            MyRow.Cells.Add(MyCell)

            'Aggiungo il titolo
            MyCell = New TableCell
            MyCell.Width = Unit.Percentage(94)

            Dim TitleTable As New Table
            TitleTable.Width = Unit.Percentage(100)
            TitleTable.CellPadding = 0
            TitleTable.CellSpacing = 0
            TitleTable.CssClass = "WhiteTable"
            Dim TitleRow As New TableRow
            TitleRow.CssClass = "WhiteRow"
            Dim TitleCell As New TableCell
            TitleCell.Width = Unit.Percentage(100)
            TitleCell.CssClass = "BlueCell"
            TitleCell.Text = Language("clientisottostanticonrighesospese") & "<BR>" & Language("selezionacliente")
            TitleRow.Cells.Add(TitleCell)
            TitleTable.Rows.Add(TitleRow)
            MyCell.Controls.Add(TitleTable)
            MyRow.Cells.Add(MyCell)

            'Aggiunge la riga
            IntestazioneTabella.Rows.Add(MyRow)

            'Aggiunge la tabella
            Me.Controls.Add(IntestazioneTabella)
        Catch Ex As Exception
            'Errore durante la creazione dell'intestazione
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters. The body must be built before the TotalPage test, because
    ''' StampaTabella_Dati is what recomputes TotalPage. The footer appears only when TotalPage is
    ''' neither 0 nor 1.
    ''' </summary>
    Private Sub StampaTabella(ByRef DBdata As OdbcConnection)
        Try
            'Crea lo script che effettua l'aggiornamento della toolbar
            Dim Myscript As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' Adds a script from CreaScriptAggirnaTab with fixed tab labels. It is emitted on
            ' every showtable and paging request.
            Myscript.InnerHtml = Utility.CreaScriptAggirnaTab("Fatt Vendita", "Righe sospese Fatture Vendita", "")
            Me.Controls.Add(Myscript)

            Dim MyScrollTable As New ScrollTable(Login, Me.ClientID, "ScrollTable", 96, False, 0, True, True)
            Me.Controls.Add(MyScrollTable)

            'Crea e carica l'intestazione
            MyScrollTable.Header = StampaTabella_Header()

            'Carica il body
            MyScrollTable.Body = StampaTabella_Dati(DBdata)

            If TotalPage <> 0 AndAlso TotalPage <> 1 Then
                'Carica il footer
                MyScrollTable.Footer = StampaTabella_Paginazione()
            End If

            'delclaraiont varabile tipo KeyboardButtonsListAction mettere a nothing e true se bisogna utilizzarlo altrimenti non passarlo, usarlo sempre dentro gli if
            Dim MyKeyBoard As KeyboardManager
            Dim MyKeyBoardCustomAction As KeyboardManager.KeyboardButtonsListAction

            'Aggiunge la incremento con il tasto cerca
            MyKeyBoardCustomAction.EnterKey = Me.ClientID & "_ButtonCerca"

            MyKeyBoard = New KeyboardManager(Login, MyKeyBoardCustomAction, "ingareatrfatt")
            Me.Controls.Add(MyKeyBoard)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Column widths add up to 98%: selection 2, billing client 22, shipping client 22, address 22,
    ''' causale 12, currency 4, payment 12 and button 2. The filter row and each data row build
    ''' eight cells in this same order, so a new column here needs one in both places.
    ''' </summary>
    Private Function StampaTabella_Header() As Table
        Try
            'Crea tabella intestazione
            Dim MyTable As New Table
            MyTable.Width = Unit.Percentage(100)
            MyTable.CellPadding = 0
            MyTable.CellSpacing = 0

            MyTable.CssClass = "TableGenerica"

            'Crea intestazione
            Dim MyRow As TableRow = New TableRow
            MyRow.CssClass = "HeaderRow"

            'Selezione
            Dim MyCell As TableHeaderCell
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(2)
            MyRow.Cells.Add(MyCell)

            'Cliefatt
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(22)
            If Language.ContainsKey("cliefatt") = True Then
                MyCell.Text = Language("cliefatt")
            Else
                MyCell.Text = "cliefatt"
            End If
            MyRow.Cells.Add(MyCell)

            'Cliesped
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(22)
            If Language.ContainsKey("cliesped") = True Then
                MyCell.Text = Language("cliesped")
            Else
                MyCell.Text = "cliesped"
            End If
            MyRow.Cells.Add(MyCell)

            'Indirizzo
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(22)
            If Language.ContainsKey("indirizzo") = True Then
                MyCell.Text = Language("indirizzo")
            Else
                MyCell.Text = "indirizzo"
            End If
            MyRow.Cells.Add(MyCell)

            'Causale
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(12)
            If Language.ContainsKey("causale") = True Then
                MyCell.Text = Language("causale")
            Else
                MyCell.Text = "causale"
            End If
            MyRow.Cells.Add(MyCell)

            'Valuta
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(4)
            If Language.ContainsKey("valuta") = True Then
                MyCell.Text = Language("valuta")
            Else
                MyCell.Text = "valuta"
            End If
            MyRow.Cells.Add(MyCell)

            'ModPag
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(12)
            If Language.ContainsKey("modpag") = True Then
                MyCell.Text = Language("modpag")
            Else
                MyCell.Text = "modpag"
            End If
            MyRow.Cells.Add(MyCell)

            'Btn
            MyCell = New TableHeaderCell
            MyCell.Width = Unit.Percentage(2)
            MyRow.Cells.Add(MyCell)

            MyTable.Rows.Add(MyRow)
            MyTable.Rows.Add(MyRow)

            'Aggiunge i filtri
            StampaTabella_Header_Filtri(MyTable)

            Return MyTable
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The four search popups use multiple selection and are pre-filled from the find values in the
    ''' request, so the filters survive each reload. Their names must stay in step with the
    ''' "_Hidden" ids read by GeneraUrl. The selection, address and currency cells stay empty.
    ''' </summary>
    Private Sub StampaTabella_Header_Filtri(ByRef Table As Table)
        Try
            'Riga di ricerca
            Dim MyRow As New TableRow
            MyRow.CssClass = "TrSearch"
            'selezione
            Dim MyCell As New TableCell
            MyRow.Cells.Add(MyCell)

            'cliefatt
            MyCell = New TableCell
            Dim MyPopupRicerca As New PopUpRicerca.PopupRicerca(Login, "ricercacliefat", "vl_enti_indi", Container2, Login.DBAziendaString, Application, Container3, False, Nothing)
            MyPopupRicerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            MyPopupRicerca.WidthWindow = 900
            MyPopupRicerca.DescriptionField = "RAGIONE"
            ' The billing popup only lists clients and agents whose code equals their own
            ' CLIENTEFATTURAZIONE. The shipping popup below drops that condition.
            MyPopupRicerca.Filter = "(TIPO='CLIENTE' OR TIPO='AGENTE') AND CODICE=CLIENTEFATTURAZIONE"
            MyPopupRicerca.Width = Unit.Percentage(98)
            ' Autocompletion starts after 3 characters for the two customer popups and after 1 for
            ' causale and payment mode.
            MyPopupRicerca.NumeroMinimoCaratteriXAutocompletamentoValue = 3
            If (Request("findcliefatt") & "").Trim <> "" Then
                MyPopupRicerca.Value = Request("findcliefatt") & ""
            End If
            MyPopupRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            MyCell.Controls.Add(MyPopupRicerca)
            MyRow.Cells.Add(MyCell)

            'cliesped
            MyCell = New TableCell
            MyPopupRicerca = New PopUpRicerca.PopupRicerca(Login, "ricercacliesped", "vl_enti_indi", Container2, Login.DBAziendaString, Application, Container3, False, Nothing)
            MyPopupRicerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            MyPopupRicerca.WidthWindow = 900
            MyPopupRicerca.DescriptionField = "RAGIONE"
            MyPopupRicerca.Filter = "(TIPO='CLIENTE' OR TIPO='AGENTE')"
            MyPopupRicerca.Width = Unit.Percentage(98)
            MyPopupRicerca.NumeroMinimoCaratteriXAutocompletamentoValue = 3
            If (Request("findcliesped") & "").Trim <> "" Then
                MyPopupRicerca.Value = Request("findcliesped") & ""
            End If
            MyPopupRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            MyCell.Controls.Add(MyPopupRicerca)
            MyRow.Cells.Add(MyCell)

            'indirizzo
            MyCell = New TableCell
            MyRow.Cells.Add(MyCell)

            'Causale
            MyCell = New TableCell
            MyPopupRicerca = New PopUpRicerca.PopupRicerca(Login, "ricercacausale", "an_causaliven", Container2, Login.DBAziendaString, Application, Container3, False, Nothing)
            MyPopupRicerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            MyPopupRicerca.DescriptionField = "DESCRIZIONE"
            MyPopupRicerca.Width = Unit.Percentage(98)
            MyPopupRicerca.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            MyPopupRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If (Request("findcausale") & "").Trim <> "" Then
                MyPopupRicerca.Value = Request("findcausale") & ""
            End If
            MyCell.Controls.Add(MyPopupRicerca)
            MyRow.Cells.Add(MyCell)

            'valuta
            MyCell = New TableCell
            MyRow.Cells.Add(MyCell)

            'Modalità di pagamento
            MyCell = New TableCell
            MyPopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaModalitaPagamento", "an_modpag", Container2, Login.DBAziendaString, Application, Container3, False, Nothing)
            MyPopupRicerca.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            MyPopupRicerca.DescriptionField = "DESCRIZIONE"
            MyPopupRicerca.Width = Unit.Percentage(98)
            MyPopupRicerca.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            MyPopupRicerca.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If (Request("findmodalitapagamento") & "").Trim <> "" Then
                MyPopupRicerca.Value = Request("findmodalitapagamento") & ""
            End If
            MyCell.Controls.Add(MyPopupRicerca)
            MyRow.Cells.Add(MyCell)

            'Pulsante di ricerca
            MyCell = New TableCell
            ' GeneraUrl is called without Paginazione here, so actualpage and totalpage are not
            ' sent. InizializzaValori then resets both to 1, and a new search shows the first
            ' page.
            Dim MyInputButton As New HtmlControls.HtmlInputButton
            MyInputButton.ID = "ButtonCerca"
            MyInputButton.Attributes.Add("class", "ButtonSearch")
            Dim Url As String
            Url = "app=" & ParametroUrl(Request("app"))
            Url += "&page=" & ParametroUrl(Request("page"))
            Url += "&azione=showtable"
            GeneraUrl(Url, True, True)
            MyInputButton.Attributes.Add("OnClick", "AjaxExecute('" & Url & "','" & ParametroScript(Request("container1")) & "','POST');")
            MyCell.Controls.Add(MyInputButton)
            MyRow.Cells.Add(MyCell)

            Table.Rows.Add(MyRow)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one WHERE clause used in both halves of a UNION, counts the groups to set TotalPage,
    ''' and reads one page of them. It then renders each group with several GetCodeValue lookups on
    ''' the same connection. On any error it returns Nothing, so the ScrollTable body is left unset.
    ''' </summary>
    Private Function StampaTabella_Dati(ByRef DBdata As OdbcConnection) As Table
        Try
            Dim FunzioniElementi As New PWKernel.FunzioniElementi(Login)
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim FunzioniBolle As New PWKernel.FunzioniDDTVendita(Login)
            ' Returns the sale causali as one comma-separated string.
            Dim Causali As String = FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(DBdata, PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.TuttiTipi)

            'Crea la tabella che conterrà i dati e gli appende lo stile
            Dim MyTable As New Table
            MyTable.CellPadding = 0
            MyTable.CellSpacing = 0
            MyTable.CssClass = "CoolGrid"

            'Da usare nel ciclo for each sottostante e nel ciclo all order by delle fatture
            Dim MyRow As TableRow
            Dim MyCell As TableCell

            'Valori dei filtri passati come parametri
            Dim ParametriFiltro As New List(Of String)

            ' The base filter keeps rows of the current company or with no company, with an empty
            ' STATO, and with AVANZAMENTOFATTURAZIONE N or P.
            Dim FiltroWhere As String = " WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL)" & " AND (STATO='' OR STATO IS NULL)"
            FiltroWhere = FiltroWhere & " AND (AVANZAMENTOFATTURAZIONE='N' OR AVANZAMENTOFATTURAZIONE='P')"
            ' A list "A,B" becomes CAUSALE IN('A','B'). An empty list becomes CAUSALE='', which
            ' matches only rows with a blank causale.
            If (Causali & "").Trim <> "" Then
                'Caricano tutte le causali che sono associate al tipo di documenti 
                FiltroWhere = FiltroWhere & " AND CAUSALE IN('" & Causali.Replace(",", "','") & "')"
            Else
                FiltroWhere = FiltroWhere & " AND CAUSALE=''"
            End If
            ' Each active filter appends one "?" and adds its value to ParametriFiltro in the same
            ' order. ODBC binds by position, not by the "@p" name, so the order of these blocks
            ' and of the Add calls must agree.
            If (Request("findcliefatt") & "").Trim <> "" Then
                FiltroWhere = FiltroWhere & " AND CLIENTEFATTURAZIONE=?"
                ParametriFiltro.Add(Request("findcliefatt"))
            End If

            If (Request("findcliesped") & "").Trim <> "" Then
                FiltroWhere = FiltroWhere & " AND INTESTATARIO=?"
                ParametriFiltro.Add(Request("findcliesped"))
            End If

            If (Request("findcausale") & "").Trim <> "" Then
                FiltroWhere = FiltroWhere & " AND CAUSALE=?"
                ParametriFiltro.Add(Request("findcausale"))
            End If

            ' findvaluta is read here, but no link built in this control sends it.
            If (Request("findvaluta") & "").Trim <> "" Then
                FiltroWhere = FiltroWhere & " AND VALUTA=?"
                ParametriFiltro.Add(Request("findvaluta"))
            End If

            If (Request("findmodalitapagamento") & "").Trim <> "" Then
                FiltroWhere = FiltroWhere & " AND MODALITAPAGAMENTO=?"
                ParametriFiltro.Add(Request("findmodalitapagamento"))
            End If

            'controllo i diritti dell'utente  con riferimento all'Agente
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) = True Then
            ElseIf ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                FiltroWhere = FiltroWhere & " AND CLIENTEFATTURAZIONE IN (SELECT CODICE FROM an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') AND AGENTE IN ('" & ListaFunzioni("AGENTIAUTORIZZATI").Replace(",", "','") & "'))"
            End If

            ' One list line is one distinct combination of these six columns.
            Dim GroupBy As String = " GROUP BY CLIENTEFATTURAZIONE,INTESTATARIO,INDIRIZZOALTERNATIVO,CAUSALE,VALUTA,MODALITAPAGAMENTO"
            Dim OrderBy As String = "CLIENTEFATTURAZIONE,INTESTATARIO,INDIRIZZOALTERNATIVO,CAUSALE,VALUTA,MODALITAPAGAMENTO"
            Dim Where As String = ""
            Where += "SELECT DISTINCT INTESTATARIO,CLIENTEFATTURAZIONE,INDIRIZZOALTERNATIVO,CAUSALE,VALUTA,MODALITAPAGAMENTO FROM dt_ddtven_head"
            Where += FiltroWhere & " AND NONFATTFORZATO<>" & PWKernel.FunzioniDDTVendita.ForzaturaFatturabile.NonFatturabile & "  UNION "
            Where += "SELECT DISTINCT INTESTATARIO,CLIENTEFATTURAZIONE,INDIRIZZOALTERNATIVO,CAUSALE,VALUTA,MODALITAPAGAMENTO FROM vl_ordven"
            Where += FiltroWhere & " AND TIPORIGA IN (" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale & "," & TelnoVan.TelnoVan.TipoRigaCicloAttivo.NotaDiCredito & ")"

            'stringa dove verranno bufferizzate le istruzioni SQL
            Dim SQLCommand As String = ""
            Dim SQLParameter As String = ""

            SQLCommand += Where
            SQLCommand += GroupBy
            SQLCommand += " ORDER BY " & OrderBy
            ' With 20 rows per page, page 3 gives offset 3*20-20 = 40, written as LIMIT 40,20 for
            ' MySQL or OFFSET 40 ROWS FETCH NEXT 20 ROWS ONLY otherwise. ActualPage 0 uses offset
            ' 0. A DBType not listed here gets no paging clause.
            Select Case Login.DBType
                Case TelnoVan.TelnoVan.DBType.MySQL
                    If ActualPage > 0 Then
                        Dim Rigapartenza As Integer = (ActualPage * NumeroRighePerPagina) - NumeroRighePerPagina
                        SQLCommand += " LIMIT " & Rigapartenza & "," & NumeroRighePerPagina
                    Else
                        SQLCommand += " LIMIT 0," & NumeroRighePerPagina
                    End If
                Case TelnoVan.TelnoVan.DBType.MSQL, TelnoVan.TelnoVan.DBType.UnDefined
                    If ActualPage > 0 Then
                        Dim Rigapartenza As Integer = (ActualPage * NumeroRighePerPagina) - NumeroRighePerPagina
                        SQLCommand += " OFFSET  " & Rigapartenza & " ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    Else
                        SQLCommand += " OFFSET  0 ROWS FETCH NEXT " & NumeroRighePerPagina & " ROWS ONLY"
                    End If
            End Select

            Dim NumeroDiRecord As Integer = 0
            ' The count wraps the same UNION and GROUP BY text, without ORDER BY or paging, so it
            ' counts every group that matches the filters.
            Dim CMDSQL As New OdbcCommand("SELECT COUNT(*) FROM (" & Where & " " & GroupBy & ") AS TABSQL", DBdata)
            'Il filtro compare due volte nella UNION
            For Ripetizione As Integer = 1 To 2
                For Each Valore As String In ParametriFiltro
                    CMDSQL.Parameters.AddWithValue("@p", Valore)
                Next
            Next
            NumeroDiRecord = Long.Parse(CMDSQL.ExecuteScalar)
            ' Integer / Integer yields a Double in VB, so 45 groups at 20 per page give 2.25,
            ' which Ceiling turns into 3. Zero groups give 0, and then no footer is printed.
            TotalPage = Math.Ceiling(NumeroDiRecord / NumeroRighePerPagina)

            Dim DBSecondario As OdbcDataAdapter = New Odbc.OdbcDataAdapter(SQLCommand, DBdata)
            ' The page query holds the same twice-repeated placeholders, so it needs the same
            ' doubled binding.
            For Ripetizione As Integer = 1 To 2
                For Each Valore As String In ParametriFiltro
                    DBSecondario.SelectCommand.Parameters.AddWithValue("@p", Valore)
                Next
            Next

            'Recupera la tabella dati
            Dim DataTable As New DataTable
            DBSecondario.Fill(DataTable)

            For Each MyDataRaw In DataTable.Rows
                Dim LockingProgramma As Boolean = False
                MyRow = New TableRow
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)

                'Crea bottone lock
                Dim UserCode As String = Utility.GetCodeValue(DBdata, "dt_fatven_blkt", MyDataRaw("CLIENTEFATTURAZIONE"), "CODICEELEMENTO", "USERINUSE", True, Nothing, "", -1) & ""
                If UserCode.Trim <> "" AndAlso UserCode & "" <> Login.SessionID Then
                    Dim MyIcone As New HtmlControls.HtmlGenericControl("DIV")

                    'aggiunge il bottone standard
                    MyIcone.Attributes.Add("class", "ButtonLockAnimato")

                    Dim Url As String = ""
                    Url = "app=" & ParametroUrl(Request("app"))
                    Url += "&page=3"
                    Url += "&azione=informazionirecordlock"
                    ' The other user's code is encrypted with SessionCryptData keyed on the
                    ' session id before it goes into the URL. The response is loaded into
                    ' container3.
                    Url += "&usercode=" & ParametroUrl(Utility.SessionCryptData(Session.SessionID, UserCode))
                    MyIcone.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & ParametroScript(Request("container3")) & "','POST');")


                    If Language.ContainsKey("elementoinusodaaltroutente") Then
                        MyIcone.Attributes.Add("title", Language("elementoinusodaaltroutente"))
                    Else
                        MyIcone.Attributes.Add("title", "elementoinusodaaltroutente")
                    End If
                    MyCell.Controls.Add(MyIcone)
                    ' Suppresses the accept button at the end of the row, so a group in use
                    ' elsewhere cannot be opened from here.
                    LockingProgramma = True
                Else
                    MyCell.Text = ""
                End If
                MyRow.Cells.Add(MyCell)


                'cliefatt
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(22)
                MyCell.CssClass = "textTruncate"
                ' Cells show the code, " - ", then the looked-up description, and the tooltip
                ' repeats the full text because the cell style truncates it.
                MyCell.Text = MyDataRaw("CLIENTEFATTURAZIONE") & " - " & Utility.GetCodeValue(DBdata, "an_enti", MyDataRaw("CLIENTEFATTURAZIONE"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                MyCell.ToolTip = MyCell.Text
                MyRow.Cells.Add(MyCell)

                'Intestatario
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(22)
                MyCell.CssClass = "textTruncate"
                MyCell.Text = MyDataRaw("INTESTATARIO") & " - " & Utility.GetCodeValue(DBdata, "an_enti", MyDataRaw("INTESTATARIO"), "CODICE", "RAGIONE", True, Nothing, "", -1)
                MyCell.ToolTip = MyCell.Text
                MyRow.Cells.Add(MyCell)

                'indirizzo 
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(22)
                MyCell.CssClass = "textTruncate"
                If (MyDataRaw("INDIRIZZOALTERNATIVO") & "").trim <> "" Then
                    Dim indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, MyDataRaw("INDIRIZZOALTERNATIVO"))
                    ' The address is printed only when the lookup returns a Codice above 0.
                    ' Otherwise the cell stays empty. A blank INDIRIZZOALTERNATIVO gets a
                    ' non-breaking space instead.
                    If indirizzo.Codice > 0 Then
                        MyCell.Text = indirizzo.Via & "," & indirizzo.Civico & " " & indirizzo.CAP & " " & indirizzo.Localita & " " & indirizzo.Provincia
                        MyCell.ToolTip = MyCell.Text
                    End If
                Else
                    MyCell.Text = "&nbsp;"
                End If

                MyRow.Cells.Add(MyCell)

                'Causale
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(12)
                MyCell.CssClass = "textTruncate"
                MyCell.Text = MyDataRaw("CAUSALE") & " - " & Utility.GetCodeValue(DBdata, "an_causaliven", MyDataRaw("CAUSALE"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                MyCell.ToolTip = MyCell.Text
                MyRow.Cells.Add(MyCell)

                'Valuta
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(4)
                MyCell.CssClass = "textTruncate"
                MyCell.HorizontalAlign = HorizontalAlign.Center
                MyCell.Text = MyDataRaw("VALUTA")
                MyCell.ToolTip = MyCell.Text
                MyRow.Cells.Add(MyCell)

                'Mod pag
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(12)
                MyCell.CssClass = "textTruncate"
                MyCell.Text = MyDataRaw("MODALITAPAGAMENTO") & " - " & Utility.GetCodeValue(DBdata, "an_modpag", MyDataRaw("MODALITAPAGAMENTO"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                MyCell.ToolTip = MyCell.Text
                MyRow.Cells.Add(MyCell)

                'Creo il bottone
                MyCell = New TableCell
                MyCell.Width = Unit.Percentage(2)
                MyCell.HorizontalAlign = HorizontalAlign.Center

                If LockingProgramma = False Then
                    Dim myInputbutton As New HtmlControls.HtmlInputButton
                    myInputbutton.Attributes.Add("class", "ButtonAccept")

                    'Gestisce il passaggio dei parametri
                    Dim Url As String = "window.location.href='default.aspx?"
                    Url = Url & "app=" & ParametroUrl(Request("app"))
                    Url += "&page=4"
                    ' Filters and sezione are added, but not the containers, because page=4 is a
                    ' full navigation and not an AJAX load.
                    GeneraUrl(Url, False, True)
                    ' Only billing client, shipping client, causale and currency are passed on.
                    ' The address and payment mode of the group are not.
                    Url = Url & "&cliefatt=" & ParametroUrl(MyDataRaw("CLIENTEFATTURAZIONE"))
                    Url = Url & "&cliesped=" & ParametroUrl(MyDataRaw("INTESTATARIO"))
                    Url = Url & "&causale=" & ParametroUrl(MyDataRaw("CAUSALE"))
                    Url = Url & "&valuta=" & ParametroUrl(MyDataRaw("VALUTA")) & "'"

                    'Inserisci gli attributi
                    myInputbutton.Attributes.Add("onclick", Url)
                    ' Double-clicking the row runs the same navigation as the button. Locked rows
                    ' get neither.
                    MyRow.Attributes.Add("ondblclick", Url)
                    MyCell.Controls.Add(myInputbutton)
                End If

                'Aggiungi la cella alla riga
                MyRow.Cells.Add(MyCell)

                'Aggiungi la riga alla tabella
                MyTable.Rows.Add(MyRow)
            Next

            Return MyTable
        Catch Ex As Exception
            'Errore durante la creazione della tabella dati
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the pager: back, page box, "of N", go and forward. Each button reloads container1
    ''' through AjaxExecute.
    ''' </summary>
    Private Function StampaTabella_Paginazione() As Table
        Try
            'Scrive il footer
            Dim FooterTable As New Table
            FooterTable.CssClass = "FooterTable"
            FooterTable.Width = Unit.Percentage(100)
            FooterTable.CellSpacing = 0
            FooterTable.CellPadding = 0

            'Riga
            Dim RigaTH As New TableRow
            RigaTH.CssClass = "Pager"

            'Cella
            Dim CellaTH As New TableCell
            CellaTH.HorizontalAlign = HorizontalAlign.Center

            'Bottone precedente
            Dim bt As New HtmlControls.HtmlInputButton
            bt.ID = "PageBackward"
            bt.Attributes.Add("Class", "LeftArrow")
            If Language.ContainsKey("backward") Then
                bt.Attributes.Add("Title", Language("backward"))
            Else
                bt.Attributes.Add("Title", "backward")
            End If

            Dim Url As String
            Url = "app=" & ParametroUrl(Request("app"))
            Url += "&page=" & ParametroUrl(Request("page"))
            Url += "&azione=pagebackward"
            ' Paginazione sends the current ActualPage and a TotalPage already refreshed by
            ' StampaTabella_Dati. PageBackward, PageForward and PageGo work from these values on
            ' the next request.
            GeneraUrl(Url, True, True, True)
            bt.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & ParametroScript(Request("container1")) & "','POST');")
            CellaTH.Controls.Add(bt)

            'Pagina
            Dim Lbl As New Label
            Lbl.CssClass = "Label"
            If Language.ContainsKey("page") Then
                Lbl.Text = Language("page")
            Else
                Lbl.Text = "page"
            End If
            CellaTH.Controls.Add(Lbl)

            Dim TxB As New TextBox
            TxB.CssClass = "InputPage"
            ' The client id becomes ClientID_InputPage, which the go button reads when clicked.
            ' MaxLength limits typed input to 5 characters.
            TxB.ID = "InputPage"
            TxB.MaxLength = 5
            TxB.Attributes.Add("Size", "5")
            TxB.Text = ActualPage.ToString
            CellaTH.Controls.Add(TxB)

            'Di
            Lbl = New Label
            Lbl.CssClass = "Label"
            If Language.ContainsKey("of") Then
                Lbl.Text = Language("of")
            Else
                Lbl.Text = "of"
            End If
            Lbl.Text += " " & TotalPage.ToString
            CellaTH.Controls.Add(Lbl)

            'Bottone Go
            bt = New HtmlControls.HtmlInputButton
            bt.Attributes.Add("Class", "ButtonGo")
            Url = "app=" & ParametroUrl(Request("app"))
            Url += "&page=" & ParametroUrl(Request("page"))
            Url += "&azione=pagego"
            GeneraUrl(Url, True, True, True)
            ' This closes the JavaScript string, appends the box value through encodeURIComponent
            ' at click time, and reopens the string for the closing quote added below.
            Url += "&inputpage='+ encodeURIComponent(" & Me.ClientID & "_InputPage.value) + '"
            bt.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & ParametroScript(Request("container1")) & "','POST');")
            If Language.ContainsKey("go") Then
                bt.Value = Language("go")
            Else
                bt.Value = "go"
            End If
            CellaTH.Controls.Add(bt)

            'Bottone successivo
            bt = New HtmlControls.HtmlInputButton
            bt.ID = "PageForward"
            bt.Attributes.Add("Class", "RightArrow")
            If Language.ContainsKey("forward") Then
                bt.Attributes.Add("Title", Language("forward"))
            Else
                bt.Attributes.Add("Title", "forward")
            End If
            Url = "app=" & ParametroUrl(Request("app"))
            Url += "&page=" & ParametroUrl(Request("page"))
            Url += "&azione=pageforward"
            GeneraUrl(Url, True, True, True)
            bt.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & ParametroScript(Request("container1")) & "')")
            CellaTH.Controls.Add(bt)

            'Aggiunge la cella alla riga
            RigaTH.Cells.Add(CellaTH)

            'Aggiunge la riga alla tabella
            FooterTable.Rows.Add(RigaTH)

            'Aggiunge la tabella
            Return FooterTable
        Catch Ex As Exception
            'Errore durante la creazione del footer
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Page 3 goes to 2. Pages 1 and 0 both end at 1.
    ''' </summary>
    Private Sub PageBackward()
        If ActualPage > 1 Then
            ActualPage = ActualPage - 1
        Else
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Page 2 of 5 goes to 3, and page 5 of 5 stays 5. Page 0 jumps to TotalPage, and when
    ''' TotalPage is 0 the result is 0, which the query treats as offset 0.
    ''' </summary>
    Private Sub PageForward()
        If ActualPage >= 1 AndAlso ActualPage < TotalPage Then
            ActualPage = ActualPage + 1
        Else
            ActualPage = TotalPage
        End If
    End Sub

    Private Sub PageGo()
        ' ValidateString with Numerico filters the input first. An empty result becomes 0 and is
        ' later clamped to 1.
        If Utility.ValidateString(Request("inputpage"), TelnoVan.TelnoVan.MatchType.Numerico).Trim = "" Then
            ActualPage = 0
        Else
            ActualPage = Long.Parse(Utility.ValidateString(Request("inputpage"), TelnoVan.TelnoVan.MatchType.Numerico))
        End If
        ' The upper clamp runs first and the lower one is an ElseIf. For example, 9 with TotalPage
        ' 4 gives 4, and with TotalPage 0 any positive input gives 0.
        If ActualPage > TotalPage Then
            ActualPage = TotalPage
        ElseIf ActualPage < 1 Then
            ActualPage = 1
        End If
    End Sub

    ''' <summary>
    ''' Appends to the caller's Url in place. The filter fragments close and reopen a single-quoted
    ''' JavaScript string, so the result is valid only when the whole Url sits inside '...' in a
    ''' script. sezione is appended in every case.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal ifContainer As Boolean, ByVal ifCerca As Boolean, Optional ByVal Paginazione As Boolean = False)
        '****************************************************************
        'Gestisce il passaggio delle variabili
        '****************************************************************
        Try
            'Container
            If ifContainer = True Then
                Url += "&container1=" & ParametroUrl(Container1)
                Url += "&container2=" & ParametroUrl(Container2)
                Url += "&container3=" & ParametroUrl(Container3)
            End If

            'Passaggio filtri
            If ifCerca = True Then
                ' The hidden field ids reuse the names given to the search popups in
                ' StampaTabella_Header_Filtri. The values are read in the browser at click time,
                ' not from the request.
                Url += "&findcliefatt='+encodeURIComponent($('" & Me.ClientID & "_ricercacliefat_Hidden').value)+'"
                Url += "&findcliesped='+encodeURIComponent($('" & Me.ClientID & "_ricercacliesped_Hidden').value)+'"
                Url += "&findcausale='+encodeURIComponent($('" & Me.ClientID & "_ricercacausale_Hidden').value)+'"
                Url += "&findmodalitapagamento='+encodeURIComponent($('" & Me.ClientID & "_RicercaModalitaPagamento_Hidden').value)+'"
            End If

            'Passaggio paginazione
            If Paginazione = True Then
                ' These are plain integers, so no encoding is applied.
                Url += "&actualpage=" & ActualPage
                Url += "&totalpage=" & TotalPage
            End If

            'Passaggio parametro sezione
            Url += "&sezione=" & ParametroUrl(Request("sezione"))
        Catch Ex As Exception
            'Errore durante la generazione dello url
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' URL-encodes the value so it is valid as a query parameter, then escapes it for a JavaScript
    ''' string so it cannot end the surrounding '...' literal. For example, "a b&amp;c" becomes
    ''' "a+b%26c". Nothing becomes an empty string.
    ''' </summary>
    Private Function ParametroUrl(ByVal Valore As Object) As String
        Return HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(Valore & ""))
    End Function

    ''' <summary>
    ''' Escapes only for a JavaScript string. It is used for container ids passed as the second
    ''' AjaxExecute argument, which are not part of a URL.
    ''' </summary>
    Private Function ParametroScript(ByVal Valore As Object) As String
        Return HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function
End Class
