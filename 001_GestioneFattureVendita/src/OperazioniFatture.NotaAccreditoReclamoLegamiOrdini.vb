' Creates a credit note from a claim and builds the popup windows that show, add and remove links
' between a sales invoice and sales orders. CreaNotaAccreditoDaReclamo turns optional request
' fields into typed values, unlocks the claim record and calls
' FunzioniFattureVendita.CreaNotaAccreditoDaReclamo. On success, VaiReclamo emits a script that
' loads the claim page into container1. GeneraWindowLegamiOrdini renders a window into container2
' with a toolbar, an explanation header and one row per linked order, each row with a delete
' button. The toolbar's add button posts into the control's Container4, where
' GeneraWindowInserisciLegameOrdine renders an order search whose confirm button posts the chosen
' key with confermato=true. Most methods log exceptions through Utility.LogRecord and do not
' rethrow them.
Imports TelnoVan.TelnoVan
Imports PWKernel

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione Variabili"

    ''' <summary>
    ''' Claim helper, used in this file only to unlock the claim record before the credit note is
    ''' created.
    ''' </summary>
    Dim FunzioniReclami As PWKernel.FunzioniReclami

#End Region

#Region "NotaAccredito"

    ''' <summary>
    ''' Reads each optional request field with the same pattern: it keeps 0, False, Nothing or ""
    ''' when the field is absent or blank and parses it otherwise. A present but non-numeric or
    ''' non-boolean value throws, as does a failed unlock or a non-positive returned key. All of
    ''' these go to the catch, which logs the detail and sends the user to
    ''' VaiAreaTransitoRigheFattura with one generic error key. The unlock happens before creation,
    ''' so a creation failure still leaves the claim record unlocked.
    ''' </summary>
    Private Sub CreaNotaAccreditoDaReclamo()
        Try
            'crea la nota accredito e sblocca il tab a reclami
            Dim AnnoReclamo As Integer = 0
            Dim distintabaseelos As Boolean = False
            ' The flag is true only when the parameter exists and Boolean.Parse reads it as True;
            ' any other text throws. The flag is passed twice to the creation call.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                distintabaseelos = True
            End If

            Dim KIndirizzoFatt As Integer = 0
            ' "(field Is Nothing OrElse field.Trim = "") = False" means the field is present and
            ' not blank; only then is it converted to an Integer.
            If (Request.Item("indirizzocliefatt") Is Nothing OrElse Request.Item("indirizzocliefatt").Trim = "") = False Then
                KIndirizzoFatt = CType(Request.Item("indirizzocliefatt"), Integer)
            End If
            ' The billing user is taken from the rifcliesped field, and If(..., "") turns a
            ' missing field into an empty string.
            Dim UtenteFatt As String = If(Request.Item("rifcliesped"), "")
            Dim KIndirizzoSped As Integer = 0
            If (Request.Item("indirizzocliesped") Is Nothing OrElse Request.Item("indirizzocliesped").Trim = "") = False Then
                KIndirizzoSped = CType(Request.Item("indirizzocliesped"), Integer)
            End If

            Dim EsenzioneIva As Integer = 0
            If If(Request.Item("esenzioneiva"), "") <> "" Then EsenzioneIva = Integer.Parse(If(Request.Item("esenzioneiva"), ""))
            Dim RifIntestatario As Integer = 0
            If Request.Item("contattoriffatturazione") Is Nothing = False AndAlso Request.Item("contattoriffatturazione").Trim <> "" Then RifIntestatario = CType(Request.Item("contattoriffatturazione"), Integer)
            Dim RifDestinatario As Integer = 0
            If Request.Item("contattorifspedizione") Is Nothing = False AndAlso Request.Item("contattorifspedizione").Trim <> "" Then RifDestinatario = CType(Request.Item("contattorifspedizione"), Integer)

            Dim ScontoPagamento As Decimal = 0
            ' Commas are replaced with dots before parsing with FormatoDecimali, so a
            ' comma-decimal input such as "12,5" becomes "12.5" first.
            If Request.Item("scontopagamento") Is Nothing = False AndAlso Request.Item("scontopagamento").Trim <> "" Then ScontoPagamento = Decimal.Parse(Request.Item("scontopagamento").Replace(",", "."), FormatoDecimali)
            ' For an enum, Nothing is the zero value, so without a tiposcontopagamento field the
            ' enum's zero member is passed on.
            Dim TipoScontoPagamento As FunzioniModalitaPagamento.tipoScontoPag = Nothing
            If Request.Item("tiposcontopagamento") Is Nothing = False AndAlso Request.Item("tiposcontopagamento").Trim <> "" Then TipoScontoPagamento = CType(Request.Item("tiposcontopagamento"), Integer)

            Dim Intestatario As Integer = 0
            If Request.Item("contattorifintestatario") Is Nothing = False AndAlso Request.Item("contattorifintestatario").Trim <> "" Then Intestatario = CType(Request.Item("contattorifintestatario"), Integer)
            Dim IndirizzoIntestatario As Integer = 0
            If Request.Item("indirizzointestatario") Is Nothing = False AndAlso Request.Item("indirizzointestatario").Trim <> "" Then IndirizzoIntestatario = CType(Request.Item("indirizzointestatario"), Integer)

            ' The reason text is passed as is, and a missing field becomes an empty string.
            Dim CausaleFattura As String = If(Request.Item("causale"), "")

            'Sblocco il record del Reclamo
            If Not FunzioniReclami.SbloccaRecordReclamo(False, Login.SessionID) Then Throw New Exception("er_SbloccaRecordReclamo")

            Dim PreFattura As Boolean = False
            If Request.Item("prefattura") Is Nothing = False AndAlso Request.Item("prefattura").Trim <> "" Then PreFattura = Boolean.Parse(Request.Item("prefattura"))
            Dim Ftdaemettere As Boolean = False
            If (Request("ftdaemettere") Is Nothing OrElse Request("ftdaemettere").Trim = "") = False Then Ftdaemettere = Boolean.Parse(Request("ftdaemettere"))
            Dim Dtfattdaemettere As Integer = 0
            ' The value is kept only if the trimmed text passes Utility.IsDate; it is then
            ' converted to an Integer, so only a purely numeric date string gets past the
            ' conversion.
            If Utility.IsDate(If(Request("dtfattdaemettere"), "").Trim) Then Dtfattdaemettere = CType(If(Request("dtfattdaemettere"), "").Trim, Integer)

            Dim RaggruppaRighe As FunzioniFattureVendita.RaggrupaRighe = Nothing
            ' The grouping choice is read only when the company parameter DDTASSOCIATE exists and
            ' is true; otherwise RaggruppaRighe stays at its zero value.
            If CType(Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso Login.ParametriAziendali("DDTASSOCIATE"), Boolean) Then
                'verifico se il parametro raggruppamentoddt è impositivo
                If Request.Item("raggrupparighe") Is Nothing = False AndAlso Request.Item("raggrupparighe").Trim <> "" Then RaggruppaRighe = CType(Integer.Parse(Request.Item("raggrupparighe").Trim), FunzioniFattureVendita.RaggrupaRighe)
            End If

            Dim DataDDTRiferimento As Integer = 0
            If Request.Item("dataddtriferimento") Is Nothing = False AndAlso Request.Item("dataddtriferimento").Trim <> "" Then DataDDTRiferimento = Integer.Parse(Request.Item("dataddtriferimento"))
            Dim Cambio As Decimal = 0
            If Request.Item("cambio") Is Nothing = False AndAlso Request.Item("cambio").Trim <> "" Then Cambio = Decimal.Parse(Request.Item("cambio").Replace(",", "."), FormatoDecimali)

            ' This is a positional call, so its argument order must match the callee exactly.
            ' kreclamo, datafattura and datadecorrenza are converted with CType, so a missing or
            ' non-numeric value throws here. The "& """ suffixes turn missing fields into empty
            ' strings.
            Dim ChiaveNotaAccredito As Integer = FunzioniFattureVendita.CreaNotaAccreditoDaReclamo(CType(If(Request("kreclamo"), "").Trim, Integer), Request("numerofattura"), CType(Request("datafattura"), Integer), Request("intestatario"), Request("cliefatt"), KIndirizzoFatt, UtenteFatt, KIndirizzoSped, CausaleFattura, Request("modalitapagamento") & "", If(Request("valuta"), "").Trim(), Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", Request("modalitaconsegna") & "", Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", EsenzioneIva, RifIntestatario, RifDestinatario, Request("bancaappoggio") & "", Request("originemerce") & "", ScontoPagamento, TipoScontoPagamento, Intestatario, IndirizzoIntestatario, If(Request("bancacliente"), "").Trim(), True, True, CType(If(Request("datadecorrenza"), "").Trim(), Integer), distintabaseelos, distintabaseelos, PreFattura, RaggruppaRighe, "", If(Request("riferimentifatture"), "").Trim(), If(Request("riferimentiddt"), "").Trim(), DataDDTRiferimento, If(Request("motivazionedoc"), "").Trim(), Cambio, If(Request("riffattele"), "").Trim, If(Request("listakreclami"), "").Trim, Ftdaemettere, Dtfattdaemettere)

            ' The function reports failure with a non-positive key. The claim key in this message
            ' reaches only the log, because the catch shows the generic key.
            If ChiaveNotaAccredito <= 0 Then Throw New Exception("er_CreaNotaAccreditoDaReclamo_" & If(Request("kreclamo"), "").Trim)

            'Carica il Reclamo
            VaiReclamo("", ChiaveNotaAccredito)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_CreaNotaAccreditoDaReclamo")
        End Try
    End Sub

#End Region

#Region "Reclami"

    ''' <summary>
    ''' Builds the query string for page 2 of GestioneReclami, carrying the new credit note key as
    ''' knotacr and the claim key from the current request. The one call in this file passes an
    ''' empty Informazioni.
    ''' </summary>
    Private Sub VaiReclamo(ByVal Informazioni As String, ByVal ChiaveInserimento As Integer)
        Try
            Dim url As String

            url = "app=GestioneReclami&page=2"
            url += "&knotacr=" & ChiaveInserimento
            url += "&informazioni=" & Informazioni
            url += "&tab=testata"
            url += "&azione=caricatabella"
            url += "&kreclamo=" & If(Request("kreclamo"), "").Trim

            ' The url goes through GeneraUrl before it is embedded in the script below.
            GeneraUrl(url, False, False, False)

            Dim Script As New Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' Both the url and the container id sit inside single-quoted JavaScript literals, so
            ' both are JavaScript-string-encoded. The claim page is then loaded into container1 by
            ' POST.
            Script.InnerHtml = "AjaxExecute('" & Web.HttpUtility.JavaScriptStringEncode(url) & "','" & Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(Script)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Window Legami Ordini"
    ''' <summary>
    ''' Renders the 900x400 linked-orders window into container2. The order of the steps matters:
    ''' the window's content is built first, then the close handler, then the companion controls.
    ''' </summary>
    Private Sub GeneraWindowLegamiOrdini()
        Try
            Dim windowordini As New WebWindow.WebWindow(Login, "windowordini", True, Request("container2"))
            ' Every label in this file uses the same rule: the translated text when Language has
            ' the key, otherwise the key itself.
            If Language.ContainsKey("legamiordini") Then
                windowordini.Title = Language("legamiordini")
            Else
                windowordini.Title = "legamiordini"
            End If
            windowordini.Width = 900
            windowordini.Height = 400
            GeneraWindowLegamiOrdini_Tabella(windowordini)

            ' On close, page 6 of the current app is reloaded into container1 so the caller
            ' reflects any links added or removed in the window.
            Dim url As String = "app=" & Request("app")
            url += "&page=6"
            url += "&azione=caricatabella"
            GeneraUrl(url, False, False, True)

            windowordini.OnCloseWindow = "DeActivateActionKeyList('windowordini');" &
                                       "DeActivateFunctionKeyList('toolwindowordini');" &
                                       "AjaxExecute('" & url & "','" & Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(windowordini)


            'gestore tasti funzione
            Dim KBM As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowordini")
            Me.Controls.Add(KBM)

            ' The add button in the toolbar renders its response into the control's Container4
            ' div, so that div must be on the page.
            Dim DivA As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivA.ID = "Container4"
            Me.Controls.Add(DivA)
            DivA = New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivA.ID = "Container5"
            Me.Controls.Add(DivA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens one ODBC connection for the whole build, and every order lookup and customer-name
    ''' lookup in the loop reuses it. Finally closes the connection even when an exception escapes.
    ''' </summary>
    Private Sub GeneraWindowLegamiOrdini_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            ' This instance is replaced on each pass of the loop; only its type matters before the
            ' first pass.
            Dim TestataOrdine As New FunzioniOrdiniVendita.TestataOrdineVendita

            'Recupera il testata della fattura
            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(CType(Request("chiavefattura"), Integer))
            ' A non-positive key means the invoice from chiavefattura was not found. In that case
            ' nothing is added to the window.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_TestataFattura_" & Request("chiavefattura"))

            'Assegna il ToolBar
            GeneraWindowLegamiOrdini_Tabella_ToolBar(Window)

            'Assegna le informazioni evadibili
            GeneraWindowLegamiOrdini_Tabella_Intestazione(Window, TestataFattura)

            'Assegna la tabella principale
            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "CoolGrid"
            Dim Row As Web.UI.WebControls.TableRow
            Dim Cella As Web.UI.WebControls.TableCell
            Dim Cella2 As Web.UI.WebControls.TableHeaderCell
            Tabella.CellSpacing = 5
            Tabella.CellPadding = 0
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)

            Row = New Web.UI.WebControls.TableRow
            Row.CssClass = "HeaderRow"

            ' Header widths 10+10+35+25+15+5 add up to 100%. "valore" spans two columns because
            ' each data row splits it into currency (4%) and total (11%), which is 15%.
            Cella2 = New Web.UI.WebControls.TableHeaderCell
            Cella2.Width = Web.UI.WebControls.Unit.Percentage(10)
            If Language.ContainsKey("nordine") Then
                Cella2.Text = Language("nordine")
            Else
                Cella2.Text = "nordine" : End If
            If Language.ContainsKey("numeroordine") Then
                Cella2.ToolTip = Language("numeroordine")
            Else
                Cella2.ToolTip = "numeroordine" : End If
            Row.Cells.Add(Cella2)

            Cella2 = New Web.UI.WebControls.TableHeaderCell
            If Language.ContainsKey("dataordine") Then
                Cella2.Text = Language("dataordine")
            Else
                Cella2.Text = "dataordine" : End If
            Cella2.Width = Web.UI.WebControls.Unit.Percentage(10)
            Row.Cells.Add(Cella2)

            Cella2 = New Web.UI.WebControls.TableHeaderCell
            If Language.ContainsKey("descrizione") Then
                Cella2.Text = Language("descrizione")
            Else
                Cella2.Text = "descrizione" : End If
            Cella2.Width = Web.UI.WebControls.Unit.Percentage(35)
            Row.Cells.Add(Cella2)

            Cella2 = New Web.UI.WebControls.TableHeaderCell
            Cella2.Width = Web.UI.WebControls.Unit.Percentage(25)
            If Language.ContainsKey("intestatario") Then
                Cella2.Text = Language("intestatario")
            Else
                Cella2.Text = "intestatario" : End If
            Row.Cells.Add(Cella2)

            Cella2 = New Web.UI.WebControls.TableHeaderCell
            Cella2.Width = Web.UI.WebControls.Unit.Percentage(15)
            Cella2.ColumnSpan = 2
            If Language.ContainsKey("valore") Then
                Cella2.Text = Language("valore")
            Else
                Cella2.Text = "valore" : End If
            Row.Cells.Add(Cella2)

            Cella2 = New Web.UI.WebControls.TableHeaderCell
            Cella2.Width = Web.UI.WebControls.Unit.Percentage(5)
            Row.Cells.Add(Cella2)

            Tabella.Rows.Add(Row)

            For Each ChiaveOrdine As Integer In TestataFattura.ListaOrdini
                'Recupera il testata dell'ordine
                TestataOrdine = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBAzienda, ChiaveOrdine)
                ' A single order that cannot be loaded throws and drops the whole table, not just
                ' that row.
                If TestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)

                Row = New Web.UI.WebControls.TableRow
                ' Double-clicking a row opens the order in view mode on page 6 of
                ' GestioneOrdiniVendita through a tab-change script.
                Row.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneOrdiniVendita&page=6&chiaveordine=" & TestataOrdine.Chiave & "&modalitascheda=visualizza"))

                Cella = New Web.UI.WebControls.TableCell
                Cella.CssClass = "LinkCell"
                Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                Cella.Text = TestataOrdine.NumeroOrdine
                Cella.ToolTip = TestataOrdine.NumeroOrdine
                Row.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                ' A stored order date in yyyyMMdd form is shown as dd/MM/yyyy; a value that fails
                ' Utility.IsDate leaves the cell empty.
                If Utility.IsDate(TestataOrdine.DataOrdine) Then
                    Cella.Text = Date.ParseExact(TestataOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
                Row.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.Text = TestataOrdine.Descrizione
                Row.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                Cella.CssClass = "textTruncate"
                ' Shows the original holder's code followed by its RAGIONE from an_enti, looked up
                ' by CODICE on the open connection. ToolTip repeats the text because the cell
                ' truncates it.
                Cella.Text = TestataOrdine.IntestatarioOriginale & " - " & Utility.GetCodeValue(DBAzienda, "an_enti", TestataOrdine.IntestatarioOriginale, "CODICE", "RAGIONE", True)
                Cella.ToolTip = Cella.Text
                Row.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.Width = Web.UI.WebControls.Unit.Percentage(4)
                Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                Cella.Text = TestataOrdine.Valuta
                Row.Cells.Add(Cella)

                Cella = New Web.UI.WebControls.TableCell
                Cella.Width = Web.UI.WebControls.Unit.Percentage(11)
                Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                ' N2 formats the total with two decimals and group separators, following the
                ' current culture.
                Cella.Text = TestataOrdine.TotaleOrdine.ToString("N2")
                Row.Cells.Add(Cella)


                Cella = New Web.UI.WebControls.TableCell
                Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

                Dim ButtonDelete As New Web.UI.HtmlControls.HtmlInputButton
                ButtonDelete.Attributes.Add("class", "ButtonDelete")
                ' The delete button posts eliminalegameordine with this order's key to the current
                ' app and page. It loads the response into container2, the container this window
                ' was rendered into.
                Dim url As String = "app=" & Request("app")
                url += "&page=" & Request("page")
                url += "&azione=eliminalegameordine"
                url += "&chiaveordine=" & TestataOrdine.Chiave
                GeneraUrl(url, False, False, True)
                ButtonDelete.Attributes.Add("onclick", "AjaxExecute('" & url & "','" & Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")


                Cella.Controls.Add(ButtonDelete)
                Row.Cells.Add(Cella)

                Tabella.Rows.Add(Row)
            Next

            Window.Controls.Add(Tabella)
            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the toolbar "toolwindowordini", whose function keys are deactivated when the window
    ''' closes. Its single add button posts inseriscilegameordine and loads the answer into the
    ''' control's Container4.
    ''' </summary>
    Private Sub GeneraWindowLegamiOrdini_Tabella_ToolBar(ByRef Window As WebWindow.WebWindow)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolwindowordini", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)

            Dim descrizioneBottone As String = "" : Dim url As String
            url = "app=" & Request("app")
            url += "&page=" & Request("page")
            url += "&azione=inseriscilegameordine"
            GeneraUrl(url, False, False, True)

            If Language.ContainsKey("inseriscilegameordine") Then
                descrizioneBottone = Language("inseriscilegameordine")
            Else
                descrizioneBottone = "inseriscilegameordine"
            End If
            ToolBar.AddButton("AjaxExecute('" & url & "','" & Me.ClientID & "_Container4','POST');", "ButtonAdd", descrizioneBottone)

            Window.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the header band: an 80px cell holding the invoice icon and a blue cell with the
    ''' translated explanation.
    ''' </summary>
    Private Sub GeneraWindowLegamiOrdini_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim Tabella As New Web.UI.WebControls.Table
            Dim Cella As Web.UI.WebControls.TableCell
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Dim Row As New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(80)
            Dim Icona As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Icona)
            Row.Cells.Add(Cella)
            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("legameordine_spiegazione") Then
                Cella.Text = Language("legameordine_spiegazione")
            Else
                Cella.Text = "legameordine_spiegazione"
            End If
            Row.Cells.Add(Cella)
            Tabella.Rows.Add(Row)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Renders the 600x180 add-order window into Container4. Its close handler only deactivates the
    ''' key lists and reloads nothing.
    ''' </summary>
    Private Sub GeneraWindowInserisciLegameOrdine()
        Try

            Dim WindowInserisciLegameOrdine As New WebWindow.WebWindow(Login, "windowinseriscilegameordine", True, Me.ClientID & "_Container4")
            If Language.ContainsKey("inserisciordine") Then
                WindowInserisciLegameOrdine.Title = Language("inserisciordine")
            Else
                WindowInserisciLegameOrdine.Title = "inserisciordine"
            End If
            WindowInserisciLegameOrdine.Width = 600
            WindowInserisciLegameOrdine.Height = 180

            GeneraWindowInserisciLegameOrdine_Tabella(WindowInserisciLegameOrdine)

            WindowInserisciLegameOrdine.OnCloseWindow = "DeActivateActionKeyList('windowinseriscilegameordine');DeActivateFunctionKeyList('toolwindowinseriscilegameordine');"

            Me.Controls.Add(WindowInserisciLegameOrdine)

            Dim KBM As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowinseriscilegameordine")
            Me.Controls.Add(KBM)

            ' Container6 and Container7 are the two targets given to the order search popup in
            ' GeneraWindowInserisciLegameOrdine_Tabella.
            Dim DivA As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivA.ID = "Container6"
            Me.Controls.Add(DivA)
            DivA = New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivA.ID = "Container7"
            Me.Controls.Add(DivA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a form with one order search popup and a confirm button. The form is wrapped in an
    ''' outer padded table.
    ''' </summary>
    Private Sub GeneraWindowInserisciLegameOrdine_Tabella(ByRef Window As WebWindow.WebWindow)
        Try

            'Recupera il testata della fattura
            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(CType(Request("chiavefattura"), Integer))
            ' Without a valid invoice nothing is added to the window, because the filter below
            ' depends on its order keys and billing customer.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            'Assegna le informazioni evadibili
            GeneraWindowInserisciLegameOrdine_Tabella_Intestazione(Window, TestataFattura)

            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "PadTable"
            Dim Row As Web.UI.WebControls.TableRow
            Dim Cella As Web.UI.WebControls.TableCell

            Row = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "PadCell"

            Dim Tabella2 As New Web.UI.WebControls.Table
            Tabella2.CssClass = "WhiteTable"
            Tabella2.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella2.CellSpacing = 5
            Tabella2.CellPadding = 0
            Dim Row2 As Web.UI.WebControls.TableRow
            Dim Cella2 As Web.UI.WebControls.TableCell


            Row2 = New Web.UI.WebControls.TableRow

            Cella2 = New Web.UI.WebControls.TableCell
            Cella2.Width = Web.UI.WebControls.Unit.Percentage(40)
            If Language.ContainsKey("numeroordine") Then
                Cella2.Text = Language("numeroordine")
            Else
                Cella2.Text = "numeroordine" : End If
            Row2.Cells.Add(Cella2)

            Cella2 = New Web.UI.WebControls.TableCell
            Cella2.Width = Web.UI.WebControls.Unit.Percentage(60)

            Dim CercaOrdine As New PopUpRicerca.PopupRicerca(Login, "RicercaOrdine", "dt_ordven_head", Me.ClientID & "_Container6", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container7")
            CercaOrdine.Width = Web.UI.WebControls.Unit.Percentage(90)
            ' Lists only orders not yet linked, with AVANZAMENTOFATTURAZIONE 'N' and the same
            ' billing customer as the invoice. The comma-separated keys become an SQL list:
            ' "12,15" gives CHIAVE NOT IN ('12','15'). Quotes are doubled so that a quote in a
            ' value cannot end the literal.
            CercaOrdine.Filter = "CHIAVE NOT IN ('" & TestataFattura.StrChiaviOrdine.Replace("'", "''").Replace(",", "','") & "') AND " &
                "AVANZAMENTOFATTURAZIONE = 'N' AND CLIENTEFATTURAZIONE = '" & If(TestataFattura.ClienteFatturazione, "").Replace("'", "''") & "'"
            CercaOrdine.CodeField = "CHIAVE"
            ' Each entry is shown as "<order number> del <formatted order date>"; the stored value
            ' is the order's CHIAVE.
            CercaOrdine.DescriptionField = "CONCAT(NUMEROORDINE,' del '," & Utility.SQL_DateFormat("DATAORDINE") & ")"
            CercaOrdine.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            CercaOrdine.HighLight = True
            ' A chiaveordine in the request preselects that order, for example when the form is
            ' rendered again.
            If (Request("chiaveordine") Is Nothing OrElse Request("chiaveordine").Trim = "") = False Then CercaOrdine.Value = Request("chiaveordine")
            Cella2.Controls.Add(CercaOrdine)
            Row2.Cells.Add(Cella2)

            'Aggiunge una linea vuota
            Tabella2.Rows.Add(Row2)
            Row2 = New Web.UI.WebControls.TableRow
            Cella2 = New Web.UI.WebControls.TableCell
            Cella2.ColumnSpan = 2
            Cella2.Text = "&nbsp;"
            Row2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Row2)

            'Pulsante di conferma
            Row2 = New Web.UI.WebControls.TableRow
            Cella2 = New Web.UI.WebControls.TableCell
            Cella2.ColumnSpan = 2
            Cella2.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            Dim ButtonAvvia As New Web.UI.HtmlControls.HtmlInputButton
            If Language.ContainsKey("conferma") Then
                ButtonAvvia.Value = Language("conferma")
            Else
                ButtonAvvia.Value = "conferma" : End If
            ButtonAvvia.Attributes.Add("class", "ButtonBlue")
            ' The request's app, page and azione are reused, so the confirm button posts back to
            ' the same action with confermato=true.
            Dim url As String = "app=" & Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            url += "&page=" & Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            url += "&azione=" & Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' This piece closes the JavaScript string and concatenates the popup's hidden field,
            ' so the selected order key is read in the browser at click time.
            url += "&chiaveordine='+ $('" & Me.ClientID & "_RicercaOrdine_Hidden').value +'"
            url += "&confermato=true"
            GeneraUrl(url, False, False, True)
            ' The click handler deactivates this window's key lists before posting into
            ' Container4. The last AjaxExecute argument names the window.
            url = "DeActivateActionKeyList('windowinseriscilegameordine');DeActivateFunctionKeyList('toolwindowinseriscilegameordine');AjaxExecute('" & url & "','" & Me.ClientID & "_Container4','POST','windowinseriscilegameordine')"
            ButtonAvvia.Attributes.Add("onclick", url)

            Cella2.Controls.Add(ButtonAvvia)
            Row2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Row2)

            Cella.Controls.Add(Tabella2)
            Row.Controls.Add(Cella)
            Tabella.Controls.Add(Row)

            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header band of the add window: an 80px icon cell and a blue cell with the
    ''' translated explanation for adding an order link.
    ''' </summary>
    Private Sub GeneraWindowInserisciLegameOrdine_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal TestataFattura As FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim Tabella As New Web.UI.WebControls.Table
            Dim Cella As Web.UI.WebControls.TableCell
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Dim Row As New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.RowSpan = 4
            Cella.Width = Web.UI.WebControls.Unit.Pixel(80)

            Dim Icona As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Icona)
            Row.Cells.Add(Cella)
            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("inseriscilegameordine_spiegazione") Then
                Cella.Text = Language("inseriscilegameordine_spiegazione")
            Else
                Cella.Text = "inseriscilegameordine_spiegazione"
            End If
            Row.Cells.Add(Cella)
            Tabella.Rows.Add(Row)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
End Class
