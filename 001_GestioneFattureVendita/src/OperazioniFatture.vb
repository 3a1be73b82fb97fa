' Runs the invoice-line actions of the sales invoice screen. The row-ordering subs move one line
' through the kernel and emit a script that reloads the line container. InizializzaValori fills
' the parameter lists, kernel helpers and number formats that the other methods read. The
' project-assignment window is built by GeneraWindowGestisciCommesse and its table helpers. Those
' helpers share one URL string passed ByRef, appending a commessa_<key> field per line, and
' ModificaCommesseRigheMassivo later reads those same fields inside a single ODBC transaction to
' detach and reattach lines.
Imports PWKernel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PopUpRicerca
Imports System.Web.HttpContext
Imports ControlliGrafici
Imports Siberix.ReportWriter
Imports WebWindow
Imports PWReport
Imports System.Data.Odbc
Imports TelnoVan
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl


#Region "Ordina Righe Fattura"
    ''' <summary>
    ''' Moves the line named by the chiaveriga request value up one place, then makes the client
    ''' reload the line list so the new order is shown.
    ''' </summary>
    Private Sub OrdinaRigheSpostaInAlto()
        Try
            ' A non-numeric chiaveriga makes CInt throw, and a False result from the kernel is
            ' turned into an exception. Both end in the Catch, so no reload script is emitted.
            If Not FunzioniFattureVendita.OrdinaRigheSpostaInAlto(CInt(Request("chiaveriga"))) Then Throw New Exception("er_OrdinaRigheSpostaInAlto")
            ' The script element is added to this control's output, so the browser runs the reload
            ' call when the response is inserted.
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The app value is JavaScript-encoded because the URL ends up inside a single-quoted
            ' literal of the generated script.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=6"
            Url &= "&azione=ordinarighefattura"
            ' GeneraUrl receives the URL ByRef and may extend it before it is embedded in the
            ' script.
            Me.GeneraUrl(Url, False, False, True)
            ' The target container also comes from the request (containerdatirighe), so the reload
            ' lands wherever the caller's line grid lives.
            Script.InnerHtml = "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("containerdatirighe")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            ' Failures are logged against the current user and the invoice card is shown again
            ' with the er_ordinarighe code instead of the reload.
            Utility.LogRecord(ex, Login.Utente)
            Me.VaiSchedaFattura("er_ordinarighe")
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of OrdinaRigheSpostaInAlto for the downward move: same URL, same reload target and
    ''' same error code, only the kernel call differs.
    ''' </summary>
    Private Sub OrdinaRigheSpostaInBasso()
        Try
            If Not FunzioniFattureVendita.OrdinaRigheSpostaInBasso(CInt(Request("chiaveriga"))) Then Throw New Exception("er_OrdinaRigheSpostaInBasso")
            Dim Script As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=6"
            Url &= "&azione=ordinarighefattura"
            Me.GeneraUrl(Url, False, False, True)
            Script.InnerHtml = "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("containerdatirighe")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Me.VaiSchedaFattura("er_ordinarighe")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Must run before the other methods, because it creates every Funzioni* helper and the format
    ''' settings they read. If any parse fails, the Catch logs it and every assignment after the
    ''' failing line is skipped, leaving those members at their previous values.
    ''' </summary>
    Private Sub InizializzaValori()
        Try
            ' Functions, parameters and modules are loaded for the current app; the other lists
            ' come from fixed app names.
            ListaFunzioni = Utility.GetFunctions(Request("app"), , True)
            ListaParametri = Utility.GetParameters(Request("app"), , True)
            ListaParametriPegasoWeb = Utility.GetParameters("GestionePegasoweb", "CICLOATTIVO", True)
            ListaModuli = Utility.GetUserModules(Request("app"), True)
            ListaFunzioniCommessa = Utility.GetFunctions("GestioneCommessa", , True)
            ListaFunzioniImpostazioniPegaso = Utility.GetFunctions("ImpostazioniPegaso", , True)

            ' Every kernel helper is built on the same Login, so all of them work on the same
            ' user's company database.
            FunzioniFattureVendita = New FunzioniFattureVendita(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniElementi = New FunzioniElementi(Login)
            FunzioniCampagnePromozionali = New PWKernel.FunzioniCampagnePromozionali(Login)
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
            FunzioniStampe = New PWKernel.FunzioniStampe(Login)
            FunzioniDocumentale = New PWKernel.FunzioniDocumentale(Login)
            FunzioniInvioDocumenti = New PWKernel.FunzioniInvioDocumenti(Login)
            FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)
            FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
            FunzioniListini = New PWKernel.FunzioniListini(Login)
            FunzioniScadenziari = New PWKernel.FunzioniScadenziari(Login)
            FunzioniContabilita = New PWKernel.FunzioniContabilita(Login)
            FunzioniLegami = New PWKernel.FunzioniLegami(Login)
            FunzioniAllestimenti = New PWKernel.FunzioniAllestimentiVendita(Login)
            FunzioniAnagraficheCoge = New PWKernel.FunzioniAnagraficheCoge(Login)
            FunzioniReclami = New PWKernel.FunzioniReclami(Login)

            ' A fresh NumberFormatInfo uses the invariant "." as NumberDecimalSeparator; only the
            ' currency separator is changed here.
            FormatoDecimali = New Globalization.NumberFormatInfo
            FormatoDecimali.CurrencyDecimalSeparator = ","

            ' Each decimal count defaults to 2 and is replaced only when the parameter exists and
            ' is not blank. For example, NUMERODECIMALIQUANTITA = "3" gives three decimals in the
            ' quantity column of the commesse window.
            NumeroDecimaliValori = 2
            ' Appending "" turns a Nothing value into an empty string, so Trim cannot fail on a
            ' missing value.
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
            ' Totals always use two decimals; no parameter overrides them.
            NumeroDecimaliTotali = 2

            ' Default of four rows for autocompletion lists unless RIGHEXAUTOCOMPLETAMENTO is set.
            NumeroRigheAutocompletamento = 4
            If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso (ListaParametri("RIGHEXAUTOCOMPLETAMENTO") & "").Trim <> "" Then
                NumeroRigheAutocompletamento = Integer.Parse(ListaParametri("RIGHEXAUTOCOMPLETAMENTO"))
            End If
            ' A missing or empty IMPORTOFATTMINBOLLO leaves the threshold at zero.
            If ListaParametri.ContainsKey("IMPORTOFATTMINBOLLO") AndAlso ListaParametri("IMPORTOFATTMINBOLLO") <> "" Then
                ' The comma is turned into a dot because the parse uses the dot as number decimal
                ' separator, so "77,47" becomes 77.47.
                ImportoFatturaMinBollo = Decimal.Parse(ListaParametri("IMPORTOFATTMINBOLLO").Replace(",", "."), FormatoDecimali)
            Else
                ImportoFatturaMinBollo = 0D
            End If

            ' Formats numbers for JavaScript literals: dot separator, no grouping and
            ' NumeroDecimaliValori digits, so 1234.5 with "N" and 2 digits becomes "1234.50".
            JSFormat = New System.Globalization.NumberFormatInfo
            JSFormat.NumberDecimalDigits = NumeroDecimaliValori
            JSFormat.NumberDecimalSeparator = "."
            JSFormat.NumberGroupSeparator = ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region "Modifica Massivo Commesse nelle Righe"

    ''' <summary>
    ''' Questa sub consente di Modificare le commesse delle righe della fattura di vendita
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ModificaCommesseRigheMassivo()
        ' The connection is declared outside the Try so the Finally can close it whatever happens.
        Dim DBData As New OdbcConnection
        Dim ObjTransaction As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'Inizio Transazione
            ObjTransaction = DBData.BeginTransaction()
            ' Maps each chosen project code to a comma-separated list of line keys that must be
            ' attached to it.
            Dim DicCommesse As New Dictionary(Of String, String)
            ' Collects keys of lines whose current project must be removed, whether they get a new
            ' project or are cleared.
            Dim ListaDaDissociareDaCommessa As String = ""
            Dim FunzioniCommessa As New FunzioniCommessa(Login)
            'RECUPERO le righe della fattura
            Dim filtrotiporiga As String = ""
            ' Uses the same line-type and product filters as the window, so the lines read here
            ' match the commessa_<key> fields posted from it.
            If (Request("findtiporiga") & "").Trim <> "" Then filtrotiporiga = Request("findtiporiga")
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, _
                                                           ObjTransaction, _
                                                           (Request("chiavefattura") & "").Trim, _
                                                           Request("cercaschedaproduct"), False, _
                                                           Nothing, filtrotiporiga)
            ' A Nothing result aborts the whole update. The message includes invoice key and
            ' filters for the log.
            If ListaRigheFattura Is Nothing Then Throw New Exception("er_RecuperaRigheFatturaVendita_" & (Request("chiavefattura") & "").Trim & "_" & Request("cercaschedaproduct") & "_" & filtrotiporiga)
            'Razzolo tra le righe della Fattura
            Dim ObjRigaFattura As FunzioniFattureVendita.RigaFattura
            For Each ObjRigaFattura In ListaRigheFattura
                'Commessa non indicata o non cambiata
                If Request("commessa_" & ObjRigaFattura.Chiave) Is Nothing OrElse ObjRigaFattura.Commessa = (Request("commessa_" & ObjRigaFattura.Chiave) & "").Trim Then Continue For
                Dim Commessa As String = (Request("commessa_" & ObjRigaFattura.Chiave) & "").Trim
                ' Only lines that had a project need detaching; a line going from empty to a code
                ' is only attached.
                If ObjRigaFattura.Commessa <> "" Then
                    ListaDaDissociareDaCommessa &= ObjRigaFattura.Chiave & ","
                End If
                'Se ho una commessa selezionata la gestisco
                If Commessa <> "" Then
                    'Creo la Lista delle riga da agganciare alla commessa
                    If Not DicCommesse.ContainsKey(Commessa) Then DicCommesse(Commessa) = ""
                    ' Keys are grouped per project so each project needs one association call; the
                    ' trailing comma is trimmed before the call.
                    DicCommesse(Commessa) &= ObjRigaFattura.Chiave & ","
                End If
            Next
            'Dissocio le righe dalle commesse precedenti
            If Not FunzioniFattureVendita.DissociaCommessaDaRigheFattura(DBData, ObjTransaction, ListaDaDissociareDaCommessa.TrimEnd(","c)) Then Throw New Exception("er_DissociaCommessaDaRigheFattura")
            'Ciclo sulle Commesse trovate e agganccio le righe
            For Each Commessa As String In DicCommesse.Keys
                ' Attachment runs after the detach step, so a line moving from one project to
                ' another ends up only on the new one.
                If Not FunzioniFattureVendita.AssociaCommessaARigheFattura(DBData, ObjTransaction, DicCommesse(Commessa).TrimEnd(","c), Commessa) Then Throw New Exception("er_AssociaCommessaARigheFattura_" & Commessa)
            Next
            'Commito le Modifiche
            ObjTransaction.Commit()
            ' Commit comes before the redirect, so the success code is shown only after the
            ' changes are stored.
            DBData.Close()
            ' Reloads the invoice card with the success code.
            Me.VaiSchedaFattura("ok_modificacommfattura")
        Catch ex As Exception
            ' Any failure after the transaction starts undoes every detach and attach done so far,
            ' so the lines keep their earlier projects.
            If ObjTransaction IsNot Nothing Then ObjTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Me.VaiSchedaFattura("er_modificacommfattura")
        Finally
            ' Closes the connection if an exception left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub
    Private Function ControllaDatiModificaCommesse() As String
        Dim ErrMsg As String = "" 'Stringa di Errore 

        Return ErrMsg
    End Function
#Region "Tabella dettaglio commesse fattura "
    ''' <summary>
    ''' questa sub serve per creare la Window di modifica massiva delle commesse nelle righe fattura
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowGestisciCommesse()
        ' Builds the window listing every invoice line with its own project search, plus a header
        ' row that can copy one project to all lines.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'recupera la testata della fattura
            Dim ObjFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            ' A non-numeric chiavefattura makes CInt throw before the lookup, and the window is
            ' not built.
            ObjFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CInt((Request("chiavefattura") & "").Trim))
            ' A key of zero or less is treated as invoice not found.
            If ObjFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & (Request("chiavefattura") & "").Trim)
            ' The window is rendered into the container named by the container2 request value,
            ' which the mass-apply button targets again.
            Dim Window As New WebWindow.WebWindow(Login, "windowgestcommesse", True, Request("container2"))
            If Language.ContainsKey("gestiscicommesse") Then
                Window.Title = Language("gestiscicommesse")
            Else : Window.Title = "gestiscicommesse"
            End If
            ' Fixed 800x480 size, matching the 800 width given to the scroll table.
            Window.Width = 800
            Window.Height = 480
            ' The explanation panel, and the create-project toolbar when enabled, are added before
            ' the line table so they appear above it.
            GeneraWindowGestisciCommesse_Tabella_Intestazione(Window)
            ' The base URL posts back to the same app, page and action, so the same window is
            ' regenerated with the new field values.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode((Request("app") & "").Trim)
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' GeneraUrl receives the URL ByRef and may extend it before the table helpers use it.
            Me.GeneraUrl(Url, False, False, True)
            'Recupera il Body delle righe modificando la commessa 
            Dim ScrollBodyRighe As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollgestiscicommesse", 320, True, 800, True, True)
            Window.Controls.Add(ScrollBodyRighe)
            ' Body must be built before Header and Footer: it appends one commessa_<key> field per
            ' line to Url, Header then adds commessamassiva, and Footer receives the URL carrying
            ' all of them.
            ScrollBodyRighe.Body = GeneraWindowGestisciCommesse_Tabella_Body(DBData, ObjFattura, Url)
            ScrollBodyRighe.Header = GeneraWindowGestisciCommesse_Tabella_Header(ObjFattura, Url)
            ScrollBodyRighe.Footer = GeneraWindowGestisciCommesse_Tabella_Footer(Url)
            ' Closing the window turns off its keyboard mappings so Enter no longer targets its
            ' buttons.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowgestcommesse');"
            Me.Controls.Add(Window)
            ' Enter is mapped to the control id <ClientID>_ButtonConferma within this window.
            Dim ObjActionKeyboard As New KeyboardManager.KeyboardButtonsListAction 'Mappatura tastiera
            ' Maps Enter to the confirm button while the window is active.
            ObjActionKeyboard.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ObjKeyboardManagerVitalizio As New KeyboardManager(Login, ObjActionKeyboard, "windowgestcommesse")
            Me.Controls.Add(ObjKeyboardManagerVitalizio)

            'Aggiungo i containers per gestire i Click sui Popup di ricerca
            Dim NewContainer As HtmlGenericControl
            ' Container4 and Container5 are the ids passed to every project search popup in this
            ' window, so they must exist on the page.
            NewContainer = New HtmlGenericControl("DIV")
            NewContainer.ID = "Container4"
            Me.Controls.Add(NewContainer)

            ' Second container used by the search popups.
            NewContainer = New HtmlGenericControl("DIV")
            NewContainer.ID = "Container5"
            Me.Controls.Add(NewContainer)

            'Aggiungo i containers per creare una commessa
            NewContainer = New HtmlGenericControl("DIV")
            ' Container6 receives the create-project form opened by the toolbar button.
            NewContainer.ID = "Container6"
            Me.Controls.Add(NewContainer)

            'Aggiungo i containers per creare una commessa
            NewContainer = New HtmlGenericControl("DIV")
            ' One more empty container added to the page.
            NewContainer.ID = "Container7"
            Me.Controls.Add(NewContainer)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection if an exception left it open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Questa sub consente di creare la tabella di intestazione della window in cui vengono modificate le commesse delle righe fattura
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowGestisciCommesse_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' If ABILITACREAZIONECOMMESSA holds anything other than True or False, Boolean.Parse
        ' throws. The Catch then logs it and neither the toolbar nor the explanation table is
        ' added to the window.
        Try
            'Tabella di Intestazione
            Dim TabellaIntestazione As New Table

            ' One row with an icon cell and a text cell explaining what the window does.
            TabellaIntestazione.CssClass = "WhiteTable"
            TabellaIntestazione.Width = Unit.Percentage(100)

            Dim Riga As TableRow
            Dim Cella As TableCell
            Dim ImgSmistamento As HtmlGenericControl

            'Pulsante per creare una nuova commessa
            If ListaParametri.ContainsKey("ABILITACREAZIONECOMMESSA") AndAlso Boolean.Parse(ListaParametri("ABILITACREAZIONECOMMESSA")) Then
                ' The toolbar is added only when project creation is enabled by parameter.
                Dim ToolWindow As New ControlliGrafici.ToolBar(Login, "toolwindowgestcommesse", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
                Dim TestoPulsante As String = ""
                ' Opens the project-creation page of GestioneCommessa with prov=windowgestcomm and
                ' loads it into Container6.
                Dim AzioneCrea As String = "AjaxExecute('app=GestioneCommessa&page=16&azione=creacommessa&prov=windowgestcomm&container2=" & Me.ClientID & "_Container6','" & Me.ClientID & "_Container6','POST')"
                If Language.ContainsKey("creacommessa") Then
                    TestoPulsante = Language("creacommessa")
                Else : TestoPulsante = "creacommessa"
                End If
                ToolWindow.AddButton(AzioneCrea, "ButtonAdd", TestoPulsante, KeyboardManager.KeyboardButtonsFunction.None, Nothing)
                Window.Controls.Add(ToolWindow)
            End If

            ' Icon cell of fixed 60 px width followed by the explanation text.
            Riga = New TableRow

            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)

            ImgSmistamento = New HtmlGenericControl("DIV")
            ImgSmistamento.Attributes.Add("Class", "IconDivMedium Progetto")
            Cella.Controls.Add(ImgSmistamento)
            Riga.Cells.Add(Cella)

            ' Each label shows the Language entry when present, otherwise the key itself, so a
            ' missing translation still displays something readable.
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegestiscicommesse") Then
                Cella.Text = Language("spiegazionegestiscicommesse")
            Else : Cella.Text = "spiegazionegestiscicommesse"
            End If
            Riga.Cells.Add(Cella)
            TabellaIntestazione.Rows.Add(Riga)
            Window.Controls.Add(TabellaIntestazione)
        Catch ex As Exception
            ' Errors are logged only, so the window opens without the header part.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' questa Sub creaaa la Testata della tabella delle commesse nelle righe e costruisce i campi relativi alla ricerca massiva delle commesse nelle righe
    ''' </summary>
    ''' <param name="ObjFattura"></param>
    ''' <param name="Url"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GeneraWindowGestisciCommesse_Tabella_Header(ByRef ObjFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef Url As String) As Table
        ' Builds two rows: the column titles, then a search row whose project picker and button
        ' apply one project to every line.
        Try
            Dim ScrollHeader As New Table
            ScrollHeader.CssClass = "CoolGrid"

            Dim HeaderRow As New TableRow
            HeaderRow.CssClass = "HeaderRow"
            Dim HeaderCell As New TableHeaderCell

            ' Title widths 34, 10, 6, 45 and 5 percent add up to 100.
            HeaderCell.Width = Unit.Percentage(34)
            If Language.ContainsKey("prodotto") Then : HeaderCell.Text = Language("prodotto")
            Else : HeaderCell.Text = "prodotto"
            End If
            HeaderRow.Cells.Add(HeaderCell)

            HeaderCell = New TableHeaderCell
            HeaderCell.Width = Unit.Percentage(10)
            If Language.ContainsKey("dtcons") Then : HeaderCell.Text = Language("dtcons")
            Else : HeaderCell.Text = "dtcons"
            End If
            HeaderRow.Cells.Add(HeaderCell)

            HeaderCell = New TableHeaderCell
            HeaderCell.Width = Unit.Percentage(6)
            If Language.ContainsKey("qta") Then : HeaderCell.Text = Language("qta")
            Else : HeaderCell.Text = "qta"
            End If
            HeaderRow.Cells.Add(HeaderCell)

            HeaderCell = New TableHeaderCell
            HeaderCell.Width = Unit.Percentage(45)
            If Language.ContainsKey("commessa") Then : HeaderCell.Text = Language("commessa")
            Else : HeaderCell.Text = "commessa"
            End If
            HeaderRow.Cells.Add(HeaderCell)

            ' Untitled narrow column above the mass-apply button.
            HeaderCell = New TableHeaderCell
            HeaderCell.Width = Unit.Percentage(5)
            HeaderRow.Cells.Add(HeaderCell)
            ScrollHeader.Rows.Add(HeaderRow)

            'Aggiungo una riga per inserire la commessa da aggiornare in maniera massiva
            HeaderRow = New TableRow
            ' Search row laid out under the title row.
            HeaderRow.CssClass = "TrSearch"
            Dim Cella As TableCell

            ' Three blank cells keep the picker under the project column, past product, date and
            ' quantity.
            Cella = New TableCell
            Cella.Text = " "
            HeaderRow.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Text = " "
            HeaderRow.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Text = " "
            HeaderRow.Cells.Add(Cella)

            Cella = New TableCell
            'AGGIUNGO LA POPUP DI RICERCA DELLA COMMESSA
            Cella.Style.Add("text-align", "-webkit-center")
            ' The picker id TextCommessa renders a hidden field <ClientID>_TextCommessa_Hidden,
            ' which the URL below reads in the browser.
            Dim PopupRicCommessa As New PopUpRicerca.PopupRicerca(Login, "TextCommessa", "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            ' Lists only projects with no closing date or closing on or after the invoice date,
            ' compared as numbers.
            PopupRicCommessa.Filter = "(DATACHIUSURA = 0 OR DATACHIUSURA >= " & ObjFattura.DataFattura & ")"
            ' With FILTROCOMMESSAPERCLIENTE true, projects are limited to those with no element
            ' code or the invoice's billing customer. Single quotes are doubled for the SQL
            ' literal, so AB'C becomes AB''C.
            If Login.ParametriAziendali.ContainsKey("FILTROCOMMESSAPERCLIENTE") AndAlso Boolean.Parse(Login.ParametriAziendali("FILTROCOMMESSAPERCLIENTE")) Then
                PopupRicCommessa.Filter &= " AND (CODICEELEMENTO = '' OR CODICEELEMENTO = '" & Replace(ObjFattura.ClienteFatturazione, "'", "''") & "')"
            End If
            PopupRicCommessa.Width = Unit.Percentage(95)
            Cella.Controls.Add(PopupRicCommessa)
            'Gestisco la commessa da inserire in tutte le righe
            Url &= "&commessamassiva='+encodeURIComponent($('" & Me.ClientID & "_TextCommessa_Hidden').value)+'"
            HeaderRow.Cells.Add(Cella)


            ' Cell holding the button that applies the chosen project to all lines.
            Cella = New TableCell
            'APPLICO IL PULSANTE PER AGGIORNARE TUTTE LE COMMESSE DELLE RIGHE DELLA FATTURA CON LA COMMESSA SELEZIONATA
            Dim ButtonModificaCommessaMassiva As New HtmlControls.HtmlInputButton
            Dim Titolo As String = ""
            Dim StrParam As String = "app=" & Request("app")
            ' Click disables the window's key mappings and reposts every field with
            ' applicacommessa=true into container2, so the window is rebuilt with all lines
            ' prefilled with commessamassiva.
            ButtonModificaCommessaMassiva.Attributes.Add("onclick", "DeActivateActionKeyList('windowgestcommesse');AjaxExecute('" & Url & "&applicacommessa=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowgestcommesse');")
            If Language.ContainsKey("modificacommessamassiva") Then
                Titolo = Language("modificacommessamassiva")
            Else : Titolo = "modificacommessamassiva"
            End If
            ButtonModificaCommessaMassiva.Attributes.Add("title", Titolo)
            ButtonModificaCommessaMassiva.Attributes.Add("class", "ButtonTableEdit")

            Cella.Controls.Add(ButtonModificaCommessaMassiva)
            HeaderRow.Cells.Add(Cella)

            ScrollHeader.Rows.Add(HeaderRow)
            ' On error Nothing is returned and logged, leaving the scroll table without a header.
            Return ScrollHeader
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Questa sub consente di creare il Body della tabella che serve a modificare le commesse delle righe della fattura
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ObjFattura"></param>
    ''' <param name="Url"></param>
    ''' <remarks></remarks>
    Private Function GeneraWindowGestisciCommesse_Tabella_Body(ByRef DBData As OdbcConnection, _
                                                                ByRef ObjFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                                                ByRef Url As String) As Table
        ' One row per invoice line with a project picker per line. Each picker's value is also
        ' appended to Url so the later post carries every line.
        Try
            Dim TxtValore As TextBox = Nothing

            Dim ScrollBody As New Table
            ScrollBody.CssClass = "CoolGridSmall"

            Dim BodyRow As TableRow = Nothing
            Dim BodyCell As TableCell = Nothing

            ' Same line-type filter that ModificaCommesseRigheMassivo applies, so both see the
            ' same set of lines.
            Dim filtrotiporiga As String = ""
            If (Request("findtiporiga") & "").Trim <> "" Then filtrotiporiga = Request("findtiporiga")

            'Recupera le righe della fattura
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, _
                                                           ObjFattura.Chiave, _
                                                           Request("cercaschedaproduct"), False, _
                                                           Nothing, filtrotiporiga)
            ' A Nothing list aborts the body and the scroll table gets Nothing.
            If ListaRigheFattura Is Nothing Then Throw New Exception("er_RecuperaRigheFatturaVendita_" & ObjFattura.Chiave & "_" & Request("cercaschedaproduct") & "_" & filtrotiporiga)

            Dim ObjRigaFattura As FunzioniFattureVendita.RigaFattura
            ' The loop appends to the ByRef Url once per line, so the URL grows with the number of
            ' lines.
            For Each ObjRigaFattura In ListaRigheFattura
                BodyRow = New TableRow
                BodyCell = New TableCell
                BodyCell.CssClass = "BlueCell textTruncate"
                BodyCell.Width = Unit.Percentage(34)
                ' COLREG and DESART lines show "code - description"; every other row type shows
                ' only the description. The tooltip repeats the text for truncated cells.
                Select Case ObjRigaFattura.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.COLREG, TelnoVan.TelnoVan.TipoRigaCicloAttivo.DESART
                        BodyCell.Text = ObjRigaFattura.Prodotto & " - " & ObjRigaFattura.DescrizioneProdotto
                        BodyCell.ToolTip = BodyCell.Text
                    Case Else
                        BodyCell.Text = ObjRigaFattura.DescrizioneProdotto
                        BodyCell.ToolTip = BodyCell.Text
                End Select
                BodyRow.Cells.Add(BodyCell)

                BodyCell = New TableCell
                BodyCell.HorizontalAlign = HorizontalAlign.Center
                BodyCell.CssClass = "BlueCell"
                BodyCell.Width = Unit.Percentage(10)
                ' Dates are stored as yyyyMMdd text and shown as dd/MM/yyyy; values not passing
                ' Utility.IsDate leave the cell empty.
                If Utility.IsDate(ObjRigaFattura.DataConsegnaRichiesta) Then
                    BodyCell.Text = Date.ParseExact(ObjRigaFattura.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
                BodyRow.Cells.Add(BodyCell)

                BodyCell = New TableCell
                BodyCell.HorizontalAlign = HorizontalAlign.Right
                BodyCell.CssClass = "BlueCell"
                BodyCell.Width = Unit.Percentage(6)
                ' Quantity is parsed with the current culture and shown with
                ' NumeroDecimaliQuantita decimals. With 2, a quantity of 3 appears as 3.00 or 3,00
                ' depending on culture.
                BodyCell.Text = Decimal.Parse(ObjRigaFattura.QuantitaVendita).ToString("N" & NumeroDecimaliQuantita)
                BodyRow.Cells.Add(BodyCell)

                BodyCell = New TableCell
                BodyCell.Width = Unit.Percentage(50)
                BodyCell.HorizontalAlign = HorizontalAlign.Center
                'AGGIUNGO LA POPUP DI RICERCA DELLA COMMESSA per ogni riga
                Dim PopupRicCommessa = New PopUpRicerca.PopupRicerca(Login, "TextCommessa_" & ObjRigaFattura.Chiave, "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                PopupRicCommessa.Filter = "(DATACHIUSURA = 0 OR DATACHIUSURA >= " & ObjFattura.DataFattura & ")"
                If Login.ParametriAziendali.ContainsKey("FILTROCOMMESSAPERCLIENTE") AndAlso Boolean.Parse(Login.ParametriAziendali("FILTROCOMMESSAPERCLIENTE")) Then
                    PopupRicCommessa.Filter &= " AND (CODICEELEMENTO = '' OR CODICEELEMENTO = '" & Replace(ObjFattura.ClienteFatturazione, "'", "''") & "')"
                End If
                PopupRicCommessa.Width = Unit.Percentage(95)
                BodyCell.Controls.Add(PopupRicCommessa)
                ' Adds commessa_<key> with the same literal-splicing form used for
                ' commessamassiva; ModificaCommesseRigheMassivo reads these names back.
                Url &= "&commessa_" & ObjRigaFattura.Chiave & "='+encodeURIComponent($('" & Me.ClientID & "_TextCommessa_" & ObjRigaFattura.Chiave & "_Hidden').value)+'"
                BodyRow.Cells.Add(BodyCell)
                ' When the mass-apply button reposted the window, every line gets commessamassiva,
                ' even an empty one. A value that is not True or False makes Boolean.Parse throw
                ' and the body is not built.
                If (Request("applicacommessa") & "").Trim <> "" AndAlso Boolean.Parse((Request("applicacommessa") & "").Trim) Then
                    PopupRicCommessa.Value = (Request("commessamassiva") & "").Trim
                Else
                    'reimposto anche i valori eventualmente reimpostati da utente
                    If (Request("commessa_" & ObjRigaFattura.Chiave) & "").Trim <> "" Then
                        ' Otherwise a value the user already typed and reposted wins over the
                        ' stored one.
                        PopupRicCommessa.Value = (Request("commessa_" & ObjRigaFattura.Chiave) & "").Trim
                    Else
                        ' A blank posted value falls back to the project stored on the line, so
                        ' clearing a field does not survive a window rebuild.
                        PopupRicCommessa.Value = ObjRigaFattura.Commessa
                    End If
                End If
                ScrollBody.Rows.Add(BodyRow)
            Next

            ' On error Nothing is returned after logging.
            Return ScrollBody
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#End Region


End Class
