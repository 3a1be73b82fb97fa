' Builds two popup windows for a production-order user control and handles the action that creates
' outsourced-work rows. The first window is a form for supplier, currency, requested delivery
' date, references and reference date. Changing the supplier re-posts the form through AjaxExecute
' without confermato, so the window is rebuilt with the posted values. The confirm button adds
' confermato=true; ControllaDatiCreaContoLavoroDaFase then checks the values and
' CreaContoLavoroDaFase creates the rows and emits a tab-switch script. The second window lists a
' component's open transit movements and offers deletion only for those not covered by the
' quantity already picked.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Linq

Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports ControlliGrafici
Imports ExcelMaker
Imports PWKernel
Imports PWReport

Imports Newtonsoft.Json
Imports UIRenderer

Imports OnBarcode.Barcode.WinForms


Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    Private FunzioniElementi As FunzioniElementi

    ''' <summary>
    ''' Fills the creation window with a header and a two-column form whose controls are pre-filled
    ''' from the posted request, so each AJAX round trip re-renders the user's current input. The
    ''' connection is opened here only so the supplier's default currency can be read when no
    ''' currency was posted.
    ''' </summary>
    Private Sub GeneraWindowCreaContoLavoroDaFase_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()


            GeneraWindowCreaContoLavoroDaFase_Tabella_Intestazione(Window)
            ' The fixed part of the URL repeats app, page, azione and chiavefase from the current
            ' request, so the re-post reaches this same action for the same phase.
            Dim UrlAjaxExcecute As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            UrlAjaxExcecute &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            UrlAjaxExcecute &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            UrlAjaxExcecute &= "&chiavefase=" & Uri.EscapeDataString(Request("chiavefase") & "")
            ' These fragments close and reopen a single-quoted JavaScript literal. Once the URL is
            ' embedded in AjaxExecute('...'), the browser concatenates the hidden field values at
            ' click time rather than the server baking them in.
            UrlAjaxExcecute &= "&fornitore='+encodeURIComponent($('" & ClientID & "_RicercaFornitore_Hidden').value)+'"
            UrlAjaxExcecute &= "&valuta='+encodeURIComponent($('" & ClientID & "_RicercaValuta_Hidden').value)+'"
            ' The date goes out as digits only: year padded to 4, month to 2, day to 2. For
            ' example, a month of 3 becomes "03". This yyyyMMdd form is what the later CInt
            ' conversion in CreaContoLavoroDaFase expects.
            UrlAjaxExcecute &= "&dataconsegnarichiesta=' + PadLeftNumber($('" & ClientID & "_SelDataConsegnaRichiesta_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataConsegnaRichiesta_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataConsegnaRichiesta_Giorno').value, 2) +'"
            UrlAjaxExcecute &= "&riferimenti='+encodeURIComponent($('" & ClientID & "_TextRiferimenti').value)+'"
            UrlAjaxExcecute &= "&datariferimenti=' + PadLeftNumber($('" & ClientID & "_SelDataRiferimenti_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataRiferimenti_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataRiferimenti_Giorno').value, 2) +'"
            ' The adjusted URL string is shared by the supplier change handler below and, with
            ' confermato appended, by the confirm button.
            Me.GeneraUrl(UrlAjaxExcecute, True, True, False)

            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim Riga As New TableRow

            ' The title header spans both columns of the label/field layout used by every row
            ' below. As on every label, the translated text is shown when the key exists in
            ' Language; otherwise the raw key is used.
            Dim Cella As TableCell = New TableHeaderCell
            Cella.ColumnSpan = 2
            If Language.ContainsKey("dati") Then Cella.Text = Language("dati") Else Cella.Text = "dati"
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Riga = New TableRow

            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            If Language.ContainsKey("fornitore") Then Cella.Text = Language("fornitore") Else Cella.Text = "fornitore"
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(75)

            ' Supplier lookup over an_enti, restricted to TIPO='FORNITORE' and displaying RAGIONE.
            ' Its option lists use the Container4/Container5 DIVs created with the window.
            Dim Ricerca As New PopUpRicerca.PopupRicerca(Login, "RicercaFornitore", "an_enti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            Ricerca.LimiteDiRigheContainerOpzioni = 3
            Ricerca.Width = Unit.Percentage(98)
            Ricerca.DescriptionField = "RAGIONE"
            Ricerca.Filter = "TIPO='FORNITORE'"
            ' A supplier change disables the window's key lists and re-posts the form without
            ' confermato. The window is rebuilt, which lets the currency default to the new
            ' supplier's currency when none was chosen.
            Ricerca.OnChangeValue = "DeActivateActionKeyList('windowcreacontolavorodafase');DeActivateFunctionKeyList('toolwindowcreacontolavorodafase');AjaxExecute('" & UrlAjaxExcecute & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowcreacontolavorodafase');"
            Ricerca.HighLight = True
            ' Restoring the posted supplier keeps the selection across the re-post. Blank or
            ' whitespace-only values leave the lookup empty.
            If (Request("fornitore") & "").Trim <> "" Then Ricerca.Value = Request("fornitore")

            Cella.Controls.Add(Ricerca)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Riga = New TableRow

            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            If Language.ContainsKey("valuta") Then Cella.Text = Language("valuta") Else Cella.Text = "valuta"
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(75)

            ' Currency lookup over an_nazioni, using CODICEVALUTA as the value and NOMEVALUTA as
            ' the text.
            Ricerca = New PopUpRicerca.PopupRicerca(Login, "RicercaValuta", "an_nazioni", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            Ricerca.LimiteDiRigheContainerOpzioni = 2
            Ricerca.Width = Unit.Percentage(98)
            Ricerca.CodeField = "CODICEVALUTA"
            Ricerca.DescriptionField = "NOMEVALUTA"
            Ricerca.FiltraDitta = False
            Ricerca.HighLight = True
            ' An explicitly posted currency wins. Otherwise, with a supplier set, the supplier's
            ' own currency is used if it is non-blank. Otherwise the lookup stays empty, and the
            ' validation step will reject it.
            If (Request("valuta") & "").Trim <> "" Then
                Ricerca.Value = Request("valuta")
            Else
                If (Request("fornitore") & "").Trim <> "" Then
                    Dim Fornitore As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Request("fornitore"), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.PerRagioneSociale, False, False, False, False, False)

                    If (Fornitore.Valuta & "").Trim <> "" Then
                        Ricerca.Value = Fornitore.Valuta
                    End If
                End If
            End If

            Cella.Controls.Add(Ricerca)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Riga = New TableRow

            Cella = New TableCell
            If Language.ContainsKey("dataconsegnarichiesta") Then Cella.Text = Language("dataconsegnarichiesta") Else Cella.Text = "dataconsegnarichiesta"
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Dim SelData As New SelezionaData.SelezionaData(Login, "SelDataConsegnaRichiesta", ClientID & "_Container4", False)
            SelData.Width = Unit.Percentage(98)
            SelData.HighLight = True
            ' The picker is parsed only from a value that passes Utility.IsDate. Otherwise it
            ' keeps its initial state.
            If Utility.IsDate(Request("dataconsegnarichiesta") & "") Then
                SelData.Parse(Request("dataconsegnarichiesta"))
            End If
            Cella.Controls.Add(SelData)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Riga = New TableRow

            Cella = New TableCell
            If Language.ContainsKey("riferimenti") Then Cella.Text = Language("riferimenti") Else Cella.Text = "riferimenti"
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Dim TextBox As New TextBox
            ' The fixed ID TextRiferimenti yields the ClientID_TextRiferimenti element that the
            ' URL fragment above reads.
            TextBox.ID = "TextRiferimenti"
            TextBox.CssClass = "InputWhite"
            TextBox.Width = Unit.Percentage(98)
            TextBox.TextMode = TextBoxMode.MultiLine
            TextBox.Rows = 2
            If (Request("riferimenti") & "").Trim <> "" Then TextBox.Text = Request("riferimenti")
            Cella.Controls.Add(TextBox)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Riga = New TableRow

            Cella = New TableCell
            If Language.ContainsKey("datariferimenti") Then Cella.Text = Language("datariferimenti") Else Cella.Text = "datariferimenti"
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            SelData = New SelezionaData.SelezionaData(Login, "SelDataRiferimenti", ClientID & "_Container4", False)
            SelData.Width = Unit.Percentage(98)
            ' Same rule as the delivery date: only a valid posted date is loaded into the picker.
            If Utility.IsDate(Request("datariferimenti") & "") Then
                SelData.Parse(Request("datariferimenti"))
            End If
            Cella.Controls.Add(SelData)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Riga = New TableRow

            Cella = New TableCell
            Cella.ColumnSpan = 2
            Cella.HorizontalAlign = HorizontalAlign.Right

            Dim IButton As New HtmlInputButton
            IButton.ID = "ButtonConferma"
            IButton.Attributes.Add("class", "ButtonBlue")

            ' The flag is appended after the supplier handler has already captured the URL, so
            ' only the confirm button sends confermato=true.
            UrlAjaxExcecute &= "&confermato=true"
            IButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowcreacontolavorodafase');DeActivateFunctionKeyList('toolwindowcreacontolavorodafase');AjaxExecute('" & UrlAjaxExcecute & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowcreacontolavorodafase');")
            If Language.ContainsKey("conferma") Then IButton.Value = Language("conferma") Else IButton.Value = "conferma"
            Cella.Controls.Add(IButton)

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Window.Controls.Add(Tabella)
            ' Closed explicitly on success. The Finally block covers the path where an exception
            ' leaves the connection open.
            DBData.Close()
        Catch ex As Exception
            ' Errors are only logged, so the window keeps whatever rows were added before the
            ' failure.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the language key of the first failed check, or an empty string when all pass. The
    ''' checks run in order: supplier, delivery date, currency. An unexpected exception returns its
    ''' own error key instead.
    ''' </summary>
    Private Function ControllaDatiCreaContoLavoroDaFase() As String
        Try
            If (Request("fornitore") & "").Trim = "" Then Return "at_codicefornitore"
            If Not Utility.IsDate(Request("dataconsegnarichiesta") & "") Then Return "at_dataconsegnarichiesta"
            If (Request("valuta") & "").Trim = "" Then Return "at_valuta"

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiCreaContoLavoroDaFase"
        End Try
    End Function

    ''' <summary>
    ''' Creates the outsourced-work rows from the posted phase and then tells the client to switch
    ''' to the outsourced-order application. Any failure, including a non-numeric value reaching
    ''' CInt, ends in the Catch and returns to the order sheet with an error key.
    ''' </summary>
    Private Sub CreaContoLavoroDaFase()
        Try
            ' The dates are passed as integers, which works because they travel as yyyyMMdd digit
            ' strings, for example "20" & "...". CInt throws on an empty or non-numeric string.
            Dim ChiaveNewOrdineOutSource As Integer = FunzioniOrdiniProduzione.CreaRigheOrdineContoLavoroInTransitoDaFaseProduzione(CInt(Request("chiavefase")),
                                                                                                                                     Request("fornitore"),
                                                                                                                                     CInt(Request("dataconsegnarichiesta")),
                                                                                                                                     Request("valuta"),
                                                                                                                                     Request("riferimenti") & "",
                                                                                                                                     CInt(Request("datariferimenti")))
            ' A key of zero or below is treated as a failed creation and routed to the Catch like
            ' any other exception.
            If ChiaveNewOrdineOutSource <= 0 Then Throw New Exception("er_CreaRigheOrdineContoLavoroInTransitoDaFaseProduzione")

            ' The URL opens page 4 of GestioneOrdiniContoLavoro with the same form values, so the
            ' target page receives the supplier, currency, dates and references.
            Dim UrlScript As String = "app=GestioneOrdiniContoLavoro"
            UrlScript &= "&page=4"
            ' Each value is embedded inside a single-quoted JavaScript literal. The identifier and
            ' date fields go through ValidateString with MatchType.Numeric, while free-text
            ' riferimenti is JavaScript-string-encoded because it may contain quotes or line
            ' breaks.
            UrlScript &= "&fornitore='+encodeURIComponent('" & Utility.ValidateString(Request("fornitore") & "", TelnoVan.TelnoVan.MatchType.Numeric) & "')+'"
            UrlScript &= "&valuta='+encodeURIComponent('" & Utility.ValidateString(Request("valuta") & "", TelnoVan.TelnoVan.MatchType.Numeric) & "')+'"
            UrlScript &= "&dataconsegnarichiesta='+encodeURIComponent('" & Utility.ValidateString(Request("dataconsegnarichiesta") & "", TelnoVan.TelnoVan.MatchType.Numeric) & "')+'"
            UrlScript &= "&riferimenti='+encodeURIComponent('" & System.Web.HttpUtility.JavaScriptStringEncode(Request("riferimenti") & "") & "')+'"
            UrlScript &= "&datariferimenti='+encodeURIComponent('" & Utility.ValidateString(Request("datariferimenti") & "", TelnoVan.TelnoVan.MatchType.Numeric) & "')+'"

            ' The tab change is delivered as a SCRIPT element added to this control's output, with
            ' its body produced by Utility.CreaScriptCambioTab from the relative default.aspx URL.
            Dim Script As New HtmlGenericControl("SCRIPT")
            Script.InnerHtml = Utility.CreaScriptCambioTab("default.aspx?" & UrlScript, "")

            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error key is handed to VaiSchedaOrdine, which is called only on this failure
            ' path.
            VaiSchedaOrdine("er_creacontolavorodafase")
        End Try
    End Sub

    '
    ' Gestisce prelievo di una quantità di componente
    '
    Private Sub GeneraWindowGestionePrelievoComponente()
        Try
            ' The window is hosted in the container named by the posted container2. Its name
            ' matches the key-list names disabled on close and by the delete buttons.
            Dim Window As New WebWindow.WebWindow(Login, "windowgestioneprelievocomponente", True, Request("container2"))

            If Language.ContainsKey("gestioneprelievocomponente") Then Window.Title = Language("gestioneprelievocomponente") Else Window.Title = "gestioneprelievocomponente"
            Window.Width = 900
            Window.Height = 500

            ' All content, including the movement grid, is built before the window is added to the
            ' control tree.
            GeneraWindowGestionePrelievoComponente_Tabella(Window)

            ' Closing disables the same action and function key lists that are registered below,
            ' so Enter no longer triggers the mapped button.
            Window.OnCloseWindow &= "DeActivateActionKeyList('windowgestioneprelievocomponente');DeActivateFunctionKeyList('toolwindowgestioneprelievocomponente');"

            Me.Controls.Add(Window)

            '--- gestione tastiera
            Dim ActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client ID of an element named ButtonConferma inside this
            ' control.
            ActionList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim Tastiera As New KeyboardManager(Login, ActionList, "windowgestioneprelievocomponente")
            Me.Controls.Add(Tastiera)
            Dim ToolTastiera As New KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowgestioneprelievocomponente")
            Me.Controls.Add(ToolTastiera)
            '--- gestione tastiera

            Dim Container As HtmlGenericControl
            ' Container4 and Container5 are the DIV IDs that the lookup and date-picker controls
            ' in this control use as their targets.
            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the component's bill entry, the reservation causal and the transit warehouse, then
    ''' builds the grid. Each of these three lookups throws when missing: a key of zero or below, a
    ''' blank causal code, or an absent or blank MAGAZZINOTRANSITOPRODUZIONE parameter. A throw
    ''' happens before anything is added, so the window stays empty and the error is only logged.
    ''' </summary>
    Private Sub GeneraWindowGestionePrelievoComponente_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' recupero disitnta
            Dim CodiceDistinta As FunzioniOrdiniProduzione.DistintaOrdine = FunzioniOrdiniProduzione.RecuperaDistinta(DBData, Request("chiavecomponente"))
            If CodiceDistinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta")

            ' recupero causale ( a carico per trasferimento in produzione )
            Dim CausalePerPrelievo As FunzioniMagazzino.CausaliMovimentoMagazzino = FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(DBData, FunzioniMagazzino.ComportamentoCausale.companyPrenotaMagazzinoDiProduzione)
            If (CausalePerPrelievo.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale")

            ' recupero magazzino di transito produzione
            Dim MagazzinoTransitoProd As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").Trim <> "" Then
                MagazzinoTransitoProd = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
            End If

            GeneraWindowGestionePrelievoComponente_Tabella_Intestazione(Window)

            ' The grid is added to the window first. Its header, body and footer tables are then
            ' assigned, and the body and footer share the still-open connection.
            Dim GrigliaPrelievoComponente As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollprelievocomponente", 340, True, 800, True, True)
            Window.Controls.Add(GrigliaPrelievoComponente)
            GrigliaPrelievoComponente.Header = GeneraWindowGestionePrelievoComponente_Tabella_Header()
            GrigliaPrelievoComponente.Body = GeneraWindowGestionePrelievoComponente_Tabella_Body(DBData, CodiceDistinta, CausalePerPrelievo, MagazzinoTransitoProd)
            ' The footer is built from the same connection and bill entry as the body, before the
            ' connection is closed.
            GrigliaPrelievoComponente.Footer = GeneraWindowGestionePrelievoComponente_Tabella_Footer(DBData, CodiceDistinta)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a two-cell banner: a 60-pixel icon cell styled with the login's icon class, and the
    ''' translated explanation text.
    ''' </summary>
    Private Sub GeneraWindowGestionePrelievoComponente_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New TableRow
            Dim Cella As New TableCell

            Cella.Width = Unit.Pixel(60)
            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            If Language.ContainsKey("spiegazionegestioneprelievocomponente") Then Cella.Text = Language("spiegazionegestioneprelievocomponente") Else Cella.Text = "spiegazionegestioneprelievocomponente"
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header widths of 150, 250, 220, 50, 200 and 30 pixels match the body cells one by one, so
    ''' the columns of the separate header and body tables line up.
    ''' </summary>
    Private Function GeneraWindowGestionePrelievoComponente_Tabella_Header() As WebControls.Table
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)

            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"
            Dim Cella As New TableHeaderCell
            Cella.Width = Unit.Pixel(150)
            If Language.ContainsKey("data") Then Cella.Text = Language("data") Else Cella.Text = "data"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(250)
            If Language.ContainsKey("prodotto") Then Cella.Text = Language("prodotto") Else Cella.Text = "prodotto"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(220)
            If Language.ContainsKey("causale") Then Cella.Text = Language("causale") Else Cella.Text = "causale"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(50)
            Cella.Text = "UM"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(200)
            If Language.ContainsKey("quantita") Then Cella.Text = Language("quantita") Else Cella.Text = "quantita"
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(30)
            ' The last column is left blank; in the body it holds the per-row status or delete
            ' button.
            Cella.Text = ""
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returns Nothing on error, which leaves the grid without a header.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' One row is built per open movement (STATO empty) of this company, found in the transit
    ''' warehouse with the reservation causal for production order type 'P' and the component's
    ''' order key. Ordering by CHIAVE makes the coverage calculation below process movements in
    ''' ascending key order.
    ''' </summary>
    Private Function GeneraWindowGestionePrelievoComponente_Tabella_Body(ByRef DBData As OdbcConnection, Componente As FunzioniOrdiniProduzione.DistintaOrdine, CausaleCaricoPerTras As FunzioniMagazzino.CausaliMovimentoMagazzino, MagazzinoTransitoProd As String) As WebControls.Table
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)

            Dim Stringa As String
            Dim Riga As TableRow
            Dim DataAdapter As OdbcDataAdapter
            Dim Tabella2 As DataTable
            Dim Cella As TableCell

            ' Starts from the quantity already picked for production. Each movement is subtracted
            ' from this remainder in key order to decide whether it is still deletable.
            Dim QuantitàDaPrelevareInProduzione As Decimal = Componente.QuantitaPrelevata

            Stringa = "SELECT * FROM dt_maga_mov WHERE DITTA=? AND STATO=''"
            Stringa += " AND MAGAZZINO=?"
            Stringa += " AND CAUSALE=?"
            Stringa += " AND TIPOORDINE='P'"
            Stringa += " AND CHIAVEORDINE=?"
            Stringa += " ORDER BY CHIAVE"

            DataAdapter = New OdbcDataAdapter(Stringa, DBData)
            DataAdapter.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            DataAdapter.SelectCommand.Parameters.AddWithValue("MAGAZZINO", MagazzinoTransitoProd)
            DataAdapter.SelectCommand.Parameters.AddWithValue("CAUSALE", CausaleCaricoPerTras.Codice)
            DataAdapter.SelectCommand.Parameters.AddWithValue("CHIAVEORDINE", Componente.ChiaveOrdine)
            Tabella2 = New DataTable
            DataAdapter.Fill(Tabella2)
            For Each Row As DataRow In Tabella2.Rows
                Riga = New TableRow
                Cella = New TableCell
                Cella.Width = Unit.Pixel(150)
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' Dates are shown as yyyyMMdd text, and only for values that pass Utility.IsDate;
                ' otherwise the cell stays empty.
                If Utility.IsDate(Row("DATA")) Then Cella.Text = Date.ParseExact(Row("DATA"), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("yyyyMMdd")
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Pixel(250)
                ' The code comes from the movement row, but the description always comes from the
                ' component passed in.
                Cella.Text = Row("PRODOTTO") & " - " & Componente.DescrizioneProdotto
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Pixel(220)
                Cella.Text = CausaleCaricoPerTras.Codice & " - " & CausaleCaricoPerTras.Descrizione
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Pixel(50)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Text = Row("UM")
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Pixel(200)
                Cella.HorizontalAlign = HorizontalAlign.Right
                ' The stored quantity is reparsed as Decimal and shown with two decimals in the
                ' current culture's format.
                Cella.Text = Decimal.Parse(Row("QUANTITA")).ToString("N2")
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Pixel(30)
                Cella.HorizontalAlign = HorizontalAlign.Center

                ' While the remainder is positive, the row counts as already consumed and gets a
                ' non-clickable error marker. For example, with 10 picked and movements of 4, 5, 3
                ' and 2, the remainder goes 10→6→1→-2. The first three rows are locked, including
                ' the one that crosses zero, and only the 2 gets a delete button.
                If QuantitàDaPrelevareInProduzione > 0 Then
                    QuantitàDaPrelevareInProduzione -= Row("QUANTITA")

                    Dim IButton As New HtmlInputButton
                    IButton.Attributes.Add("class", "ButtonError")
                    If Language.ContainsKey("at_quantitagiaprelevataperproduzione") Then IButton.Attributes.Add("title", Language("at_quantitagiaprelevataperproduzione")) Else IButton.Attributes.Add("title", "at_quantitagiaprelevataperproduzione")
                    Cella.Controls.Add(IButton)
                Else

                    Dim IButton As New HtmlInputButton
                    IButton.Attributes.Add("class", "ButtonDelete")
                    ' The delete action reuses app and page but switches azione to
                    ' eliminaprelievocomponente. It carries the movement's CHIAVE and the
                    ' component key, so the window can be rebuilt for the same component
                    ' afterwards.
                    Dim NomeAzione As String = "app=" & Uri.EscapeDataString(Request("app") & "")
                    NomeAzione &= "&page=" & Uri.EscapeDataString(Request("page") & "")
                    NomeAzione &= "&azione=eliminaprelievocomponente"
                    NomeAzione &= "&chiavemovimento=" & Row("CHIAVE")
                    NomeAzione &= "&chiavecomponente=" & Uri.EscapeDataString(Request("chiavecomponente") & "")
                    Me.GeneraUrl(NomeAzione, True, True, False)

                    ' Like the other AJAX buttons, it disables this window's key lists before
                    ' posting into the container2 target.
                    IButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowgestioneprelievocomponente');DeActivateFunctionKeyList('toolwindowgestioneprelievocomponente');AjaxExecute('" & NomeAzione & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowgestioneprelievocomponente');")
                    Cella.Controls.Add(IButton)
                End If

                Riga.Cells.Add(Cella)

                Tabella.Rows.Add(Riga)
            Next

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the grid gets no body, and the exception is logged.
            Return Nothing
        End Try
    End Function

End Class
