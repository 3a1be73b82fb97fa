' Builds the "insert promotion" window for a customer and validates what it posts back. The header
' method adds a title row with the customer, a requested-delivery-date picker and a warehouse
' lookup to the window. The data method lists every promotional campaign detail available to the
' customer on a given date, grouped under campaign rows, each with an editable quantity and an add
' button. At click time the add button reads the quantity box, the date picker and the warehouse
' lookup from the browser by their client IDs and posts them back. The check function then
' validates those posted values.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns a six-column table with one row per campaign detail, preceded by a campaign row
    ''' whenever the campaign changes; on any failure it returns Nothing instead of a partial table.
    ''' The add buttons it builds rely on the client IDs of the controls made by the header method,
    ''' so both must be rendered into the same control.
    ''' </summary>
    Private Function GeneraWindowInserisciPromozione_Tabella_Dati(ByRef DBData As OdbcConnection, ByVal ObjCliente As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal Causale As String, ByVal Data As Integer) As Table
        ' Every exception, including the ones thrown on purpose below for missing lookups, is
        ' logged with the current user and turns into a Nothing result, so callers must handle
        ' Nothing.
        Try
            Dim Er As String = ""
            ' Products and campaigns are cached in these dictionaries for the length of one call,
            ' so a product or campaign shared by several details is loaded from the database only
            ' once.
            Dim Prodotti As New Generic.Dictionary(Of String, PWKernel.FunzioniProdotti.Prodotto)

            Dim TableRowDati As New TableRow
            Dim TableCellDati As New TableCell
            Dim InputButtonCarrello As HtmlInputButton

            Dim Scaglioni As ArrayList

            Dim SubWindowParameters As String = ""

            Dim TableDati As New Table
            TableDati.CssClass = "CoolGridSmall"
            TableDati.Width = Unit.Percentage(100)
            TableDati.CellSpacing = 0
            TableDati.CellPadding = 2

            Dim Campagne As New Generic.Dictionary(Of String, PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale)
            Dim Promo As PWKernel.FunzioniProdotti.Prodotto
            Dim Campagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale
            Dim ListaProdotti As List(Of PWKernel.FunzioniCampagnePromozionali.DettaglioCampagna)

            ' A Nothing list means the lookup failed; it is turned into an exception whose message
            ' carries the customer code and date, which ends up in the log through the Catch
            ' below.
            ListaProdotti = FunzioniCampagnePromozionali.RecuperaPromozioniDisponibiliDettagli(DBData, ObjCliente, Data, True)
            If ListaProdotti Is Nothing Then
                Throw New Exception("er_RecuperaPromozioniDisponibiliDettagli_" & ObjCliente.Codice & "_" & Data)
            End If

            ' Key of the campaign whose header row was emitted last; it starts at 0 so the first
            ' detail always gets a header unless its campaign key is 0.
            Dim RigaCampagna As Integer = 0
            For Each Prodotto As PWKernel.FunzioniCampagnePromozionali.DettaglioCampagna In ListaProdotti

                Promo = Nothing
                Campagna = Nothing
                ' A product whose loaded record has an empty Codice counts as not found and aborts
                ' the whole table.
                If Not Prodotti.TryGetValue(Prodotto.CodiceProdotto, Promo) Then
                    Promo = FunzioniProdotti.PrelevaProdotto(DBData, Prodotto.CodiceProdotto, False, False)
                    If Promo.Codice = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & Prodotto.CodiceProdotto)
                    End If

                    Prodotti.Add(Promo.Codice, Promo)
                End If

                If Not Campagne.TryGetValue(Prodotto.ChiaveCampagna, Campagna) Then
                    Campagna = FunzioniCampagnePromozionali.RecuperaCampagnaPromozionale(DBData, Prodotto.ChiaveCampagna, False)
                    ' A campaign key of zero or less means the campaign could not be loaded.
                    If Campagna.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaCampagnaPromozionale_" & Prodotto.ChiaveCampagna)
                    End If

                    Campagne.Add(Prodotto.ChiaveCampagna, Campagna)
                End If

                ' A header row is added each time the key differs from the previous detail's, so
                ' details of one campaign sit under a single header only if the list delivers them
                ' consecutively; an interleaved order repeats the header.
                If RigaCampagna <> Prodotto.ChiaveCampagna Then

                    TableRowDati = New TableRow
                    TableRowDati.CssClass = "OrangeRow"

                    TableCellDati = New TableCell
                    ' Spans five columns so that, together with the 5% info-button cell, the
                    ' header lines up with the six cells of each detail row (25+10+10+25+25+5 =
                    ' 100%).
                    TableCellDati.ColumnSpan = 5
                    TableCellDati.Width = Unit.Percentage(95)
                    TableCellDati.Text = Campagna.Codice & " - " & Campagna.Descrizione
                    TableCellDati.ToolTip = TableCellDati.Text
                    TableRowDati.Cells.Add(TableCellDati)

                    TableCellDati = New TableCell
                    TableCellDati.Width = Unit.Percentage(5)
                    TableCellDati.HorizontalAlign = HorizontalAlign.Center

                    InputButtonCarrello = New HtmlInputButton
                    InputButtonCarrello.ID = "ButtonInfoPromo_" & Campagna.Chiave
                    InputButtonCarrello.Attributes.Add("class", "ButtonInfo")
                    ' The info button switches tab to the campaign management page showing this
                    ' campaign in view mode, keyed by Campagna.Chiave.
                    InputButtonCarrello.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneCampagnePromozionali&page=3&chiavecampagna=" & Campagna.Chiave & "&modalitascheda=visualizza", ""))

                    TableCellDati.Controls.Add(InputButtonCarrello)
                    TableRowDati.Cells.Add(TableCellDati)

                    TableDati.Rows.Add(TableRowDati)

                    RigaCampagna = Prodotto.ChiaveCampagna

                End If

                TableRowDati = New TableRow

                TableCellDati = New TableCell
                TableCellDati.Width = Unit.Percentage(25)
                TableCellDati.CssClass = "textTruncate"
                TableCellDati.Text = Promo.Codice & " - " & Promo.Descrizione
                TableCellDati.ToolTip = Promo.Codice & " - " & Promo.Descrizione
                TableRowDati.Cells.Add(TableCellDati)

                TableCellDati = New TableCell
                TableCellDati.HorizontalAlign = HorizontalAlign.Right
                TableCellDati.Width = Unit.Percentage(10)
                ' The threshold quantity is shown with NumeroDecimaliQuantita decimals; for
                ' example, 12.5 with two decimals gives a format string of "N2" and prints as
                ' 12.50 with the current culture's separators.
                TableCellDati.Text = Prodotto.QuantitaScaglione.ToString("N" & NumeroDecimaliQuantita)
                TableRowDati.Cells.Add(TableCellDati)

                TableCellDati = New TableCell
                TableCellDati.Width = Unit.Percentage(10)
                TableCellDati.HorizontalAlign = HorizontalAlign.Center

                Dim TextBoxQuantita As New TextBox
                TextBoxQuantita.Width = Unit.Pixel(60)

                ' The ID embeds the detail key so that each row's textbox is unique; the add
                ' button below reads it back in the browser by the same name.
                TextBoxQuantita.ID = "TextQuantita_" & Prodotto.Chiave
                TextBoxQuantita.CssClass = "InputWhiteRight"
                TextBoxQuantita.Text = Request("quantita")
                ' Prefills the editable quantity with the tier threshold rounded to the quantity
                ' decimals, which is the value the check function compares against qtamin.
                TextBoxQuantita.Text = Math.Round(Prodotto.QuantitaScaglione, NumeroDecimaliQuantita)

                TextBoxQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")

                TableCellDati.Controls.Add(TextBoxQuantita)
                TableRowDati.Cells.Add(TableCellDati)

                TableCellDati = New TableCell
                TableCellDati.Width = Unit.Percentage(25)
                TableCellDati.CssClass = "textTruncate"

                ' With more than one tier, the cell holds a button that opens the tier list.
                ' Otherwise it holds a text summary of the single tier's price, discounts and
                ' commissions.
                Scaglioni = FunzioniCampagnePromozionali.RecuperaScaglioniDettaglioCampagna(DBData, Prodotto.Chiave)
                If Scaglioni.Count > 1 Then

                    Dim InputButtonScaglioni As HtmlInputButton
                    InputButtonScaglioni = New HtmlInputButton
                    InputButtonScaglioni.ID = "ButtonScaglioni_" & Prodotto.Chiave
                    InputButtonScaglioni.Attributes.Add("class", "ButtonError")

                    ' app and page are URL-escaped because they come from the request; the action
                    ' is fixed to the tier list rather than forwarding the current one.
                    SubWindowParameters = "&app=" & Uri.EscapeDataString(Request("app") & "")
                    SubWindowParameters &= "&page=" & Uri.EscapeDataString(Request("page") & "")
                    SubWindowParameters &= "&azione=" & "elencoscaglioni"
                    SubWindowParameters &= "&chiavedettaglio=" & Prodotto.Chiave

                    ' GeneraUrl is called with different flags for the two insert actions; any
                    ' other action value leaves the parameters as built above.
                    Select Case Request("azione")
                        Case "inseriscipromozione"
                            GeneraUrl(SubWindowParameters, True, False, True)
                        Case "inseriscipromozioneintransito"
                            GeneraUrl(SubWindowParameters, True, True, False)
                    End Select

                    ' The container name comes from the request and goes inside a single-quoted
                    ' JavaScript literal, so it is JavaScript-string-encoded; the result is posted
                    ' into container3.
                    InputButtonScaglioni.Attributes.Add("onclick", "AjaxExecute('" & SubWindowParameters & "','" & HttpUtility.JavaScriptStringEncode(Request("container3")) & "','POST')")

                    TableCellDati.Controls.Add(InputButtonScaglioni)

                    Dim LabelScaglioni As New Label
                    ' Localized strings are looked up by key, and the key itself is shown when no
                    ' translation exists; the same pattern is used for every label in this file.
                    If Language.ContainsKey("scaglionimultipli") Then
                        Er = Language("scaglionimultipli")
                    Else
                        Er = "scaglionimultipli"
                    End If
                    LabelScaglioni.Text = Er
                    TableCellDati.ToolTip = Er
                    TableCellDati.Controls.Add(LabelScaglioni)
                Else

                    Dim Testo As String = ""

                    ' Each part of the summary ends with "<BR>". The last one is trimmed further
                    ' down, so a summary with only a price reads, for example,
                    ' "nuovoprezzoprodotto: 3.00".
                    If Prodotto.PrezzoUnitario <> 0 Then
                        If Language.ContainsKey("nuovoprezzoprodotto") Then
                            Testo = Language("nuovoprezzoprodotto")
                        Else
                            Testo = "nuovoprezzoprodotto"
                        End If
                        Testo &= ": " & Prodotto.PrezzoUnitario.ToString("N" & NumeroDecimaliValori)
                        Testo &= "<BR>"
                    End If

                    ' Only non-zero discounts are listed, introduced by the replace or add wording
                    ' when AzioneSconti is one of those two values. For example, Sconto1 = 10 and
                    ' Sconto3 = 5 with Aggiungi and two decimals give "aggiungisconti sc1 10.00
                    ' sc3 5.00<BR>".
                    If Prodotto.Sconto1 <> 0 OrElse Prodotto.Sconto2 <> 0 OrElse Prodotto.Sconto3 <> 0 OrElse Prodotto.Sconto4 <> 0 OrElse Prodotto.Sconto5 <> 0 OrElse Prodotto.Sconto6 <> 0 OrElse Prodotto.Sconto7 <> 0 OrElse Prodotto.Sconto8 <> 0 OrElse Prodotto.Sconto9 <> 0 Then
                        If Prodotto.AzioneSconti = PWKernel.FunzioniCampagnePromozionali.AzionePerPrezzoDettaglioCampagna.Sostituisci Then
                            If Language.ContainsKey("sostituiscisconti") Then
                                Testo &= Language("sostituiscisconti")
                            Else
                                Testo &= "sostituiscisconti"
                            End If
                        ElseIf Prodotto.AzioneSconti = PWKernel.FunzioniCampagnePromozionali.AzionePerPrezzoDettaglioCampagna.Aggiungi Then
                            If Language.ContainsKey("aggiungisconti") Then
                                Testo &= Language("aggiungisconti")
                            Else
                                Testo &= "aggiungisconti"
                            End If
                        End If

                        If Prodotto.Sconto1 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc1") Then
                                Testo &= Language("sc1")
                            Else
                                Testo &= "sc1"
                            End If
                            Testo &= " " & Prodotto.Sconto1.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If Prodotto.Sconto2 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc2") Then
                                Testo &= Language("sc2")
                            Else
                                Testo &= "sc2"
                            End If
                            Testo &= " " & Prodotto.Sconto2.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If Prodotto.Sconto3 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc3") Then
                                Testo &= Language("sc3")
                            Else
                                Testo &= "sc3"
                            End If
                            Testo &= " " & Prodotto.Sconto3.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If Prodotto.Sconto4 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc4") Then
                                Testo &= Language("sc4")
                            Else
                                Testo &= "sc4"
                            End If
                            Testo &= " " & Prodotto.Sconto4.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If Prodotto.Sconto5 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc5") Then
                                Testo &= Language("sc5")
                            Else
                                Testo &= "sc5"
                            End If
                            Testo &= " " & Prodotto.Sconto5.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If Prodotto.Sconto6 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc6") Then
                                Testo &= Language("sc6")
                            Else
                                Testo &= "sc6"
                            End If
                            Testo &= " " & Prodotto.Sconto6.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If Prodotto.Sconto7 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc7") Then
                                Testo &= Language("sc7")
                            Else
                                Testo &= "sc7"
                            End If
                            Testo &= " " & Prodotto.Sconto7.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If Prodotto.Sconto8 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc8") Then
                                Testo &= Language("sc8")
                            Else
                                Testo &= "sc8"
                            End If
                            Testo &= " " & Prodotto.Sconto8.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If Prodotto.Sconto9 <> 0 Then
                            Testo &= " "
                            If Language.ContainsKey("sc9") Then
                                Testo &= Language("sc9")
                            Else
                                Testo &= "sc9"
                            End If
                            Testo &= " " & Prodotto.Sconto9.ToString("N" & NumeroDecimaliSconti)
                        End If

                        Testo &= "<BR>"
                    End If

                    ' Unlike the discounts, commissions are listed only when strictly positive, so
                    ' a negative commission never appears; they use the discount decimals.
                    If ((Prodotto.ProvvigioneAgente > 0 OrElse Prodotto.ProvvigioneCapozona > 0) OrElse Prodotto.ProvvigioneNegozio > 0) Then
                        If Prodotto.ProvvigioneAgente > 0 Then
                            Testo &= " pr.age. " & Prodotto.ProvvigioneAgente.ToString("N" & NumeroDecimaliSconti)
                        End If

                        If Prodotto.ProvvigioneCapozona > 0 Then
                            Testo &= " pr.cap. " & Prodotto.ProvvigioneCapozona.ToString("N" & NumeroDecimaliSconti)
                        End If

                        If Prodotto.ProvvigioneNegozio > 0 Then
                            Testo &= " pr.neg. " & Prodotto.ProvvigioneNegozio.ToString("N" & NumeroDecimaliSconti)
                        End If
                        Testo &= "<BR>"
                    End If

                    ' Removes only the final four-character "<BR>" so the cell does not end with
                    ' an empty line; the same text, markup included, is reused as tooltip.
                    If Testo.EndsWith("<BR>") Then
                        Testo = Testo.Remove(Testo.Length - 4, 4)
                    End If

                    TableCellDati.Text = Testo
                    TableCellDati.ToolTip = Testo

                End If
                TableRowDati.Cells.Add(TableCellDati)

                TableCellDati = New TableCell
                TableCellDati.Width = Unit.Percentage(25)
                TableCellDati.CssClass = "textTruncate"

                Dim GadgetOmaggio As PWKernel.FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna

                ' Each gadget with a non-blank code is loaded fresh, without the product cache,
                ' and appended as "quantity x code - description"; for example, 2 with two
                ' decimals gives "2.00 x " followed by the code and description. A missing gadget
                ' product aborts the whole table like a missing promotion product.
                For Each GadgetOmaggio In Prodotto.ListaGadgetInOmaggio
                    If GadgetOmaggio.CodiceProdotto.Trim <> "" Then
                        Promo = FunzioniProdotti.PrelevaProdotto(DBData, GadgetOmaggio.CodiceProdotto, False, False)
                        If Promo.Codice = "" Then
                            Throw New Exception("er_PrelevaProdotto_" & GadgetOmaggio.CodiceProdotto)
                        End If
                        Er = GadgetOmaggio.Quantita.ToString("N" & NumeroDecimaliQuantita) & " x " & Promo.Codice & " - " & Promo.Descrizione

                        TableCellDati.Text &= Er
                        TableCellDati.ToolTip &= Er

                        ' Because text was just appended, these checks are true after every
                        ' gadget, so each entry is followed by a line break.
                        If TableCellDati.Text <> "" Then
                            TableCellDati.Text &= "<br/>"
                        End If
                        If TableCellDati.ToolTip <> "" Then
                            TableCellDati.ToolTip &= Environment.NewLine
                        End If
                    End If
                Next

                TableRowDati.Cells.Add(TableCellDati)

                TableCellDati = New TableCell
                TableCellDati.Width = Unit.Percentage(5)
                TableCellDati.HorizontalAlign = HorizontalAlign.Center

                InputButtonCarrello = New HtmlInputButton
                InputButtonCarrello.ID = "ButtonInserisciPromozione_" & Prodotto.Chiave
                InputButtonCarrello.Attributes.Add("class", "ButtonAdd")

                ' Unlike the tier button, this one forwards the current action, so the post-back
                ' keeps the insert or insert-in-transit mode, together with the detail key and its
                ' threshold as qtamin.
                SubWindowParameters = "&app=" & Uri.EscapeDataString(Request("app") & "")
                SubWindowParameters &= "&page=" & Uri.EscapeDataString(Request("page") & "")
                SubWindowParameters &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
                SubWindowParameters &= "&chiavedettaglio=" & Prodotto.Chiave
                SubWindowParameters &= "&qtamin=" & Prodotto.QuantitaScaglione
                ' The string is later placed inside a single-quoted JavaScript literal, so the
                ' '+...+' fragments close the literal and read live browser values at click time.
                ' The quantity comes from this row's textbox, and the date is built as year padded
                ' to 4 digits plus month and day padded to 2, so month 3 and day 7 become "03" and
                ' "07". The warehouse comes from the header's lookup.
                SubWindowParameters &= "&quantita='+encodeURIComponent($('" & Me.ClientID & "_TextQuantita_" & Prodotto.Chiave & "').value)+'"
                ' These element IDs are built from Me.ClientID plus the names given to the
                ' header's date picker and warehouse lookup. Renaming either control in the header
                ' method breaks this request.
                SubWindowParameters &= "&dataconsegnarichiesta=' + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegnaRichiesta_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegnaRichiesta_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataConsegnaRichiesta_Giorno').value, 2) +'"
                SubWindowParameters &= "&magazzino='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzino_Hidden').value)+'"
                ' confermato=true marks this post as the confirmed insert, as opposed to the
                ' tier-list request built earlier.
                SubWindowParameters &= "&confermato=true"

                Select Case Request("azione")
                    Case "inseriscipromozione"
                        GeneraUrl(SubWindowParameters, True, False, True)
                    Case "inseriscipromozioneintransito"
                        GeneraUrl(SubWindowParameters, True, True, False)
                End Select

                ' Keyboard action and function key lists of the promotion window are deactivated
                ' before the post, whose result goes into container2 with the window name as last
                ' argument.
                InputButtonCarrello.Attributes.Add("onclick", "DeActivateActionKeyList('windowinseriscipromozione');DeActivateFunctionKeyList('toolwindowinseriscipromozione');AjaxExecute('" & SubWindowParameters & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowinseriscipromozione')")

                TableCellDati.Controls.Add(InputButtonCarrello)

                TableRowDati.Cells.Add(TableCellDati)

                TableDati.Rows.Add(TableRowDati)

            Next

            ' Every detail adds at least one row, so an empty table means the lookup returned no
            ' details; a single centred message row is shown instead.
            If TableDati.Rows.Count = 0 Then
                TableRowDati = New TableRow

                TableCellDati = New TableCell
                TableCellDati.Width = Unit.Percentage(100)
                TableCellDati.HorizontalAlign = HorizontalAlign.Center
                If Language.ContainsKey("nessunapromozionedisponibile") Then
                    TableCellDati.Text = Language("nessunapromozionedisponibile")
                Else
                    TableCellDati.Text = "nessunapromozionedisponibile"
                End If
                TableRowDati.Cells.Add(TableCellDati)

                TableDati.Rows.Add(TableRowDati)
            End If

            Return TableDati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends a one-row header table to Window with the promotion icon, the title with customer
    ''' code and business name, the requested-delivery-date picker and the warehouse lookup. Any
    ''' exception is only logged, and if it happens before the final Add the window gets no header
    ''' at all.
    ''' </summary>
    Private Sub GeneraWindowInserisciPromozione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal ObjCliente As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TableIntestazione As New Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 0

            Dim TableRowIntestazione As New TableRow
            Dim TableCellIntestazione As TableCell

            TableCellIntestazione = New TableCell
            TableCellIntestazione.Width = Unit.Pixel(60)
            Dim Div As New HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv Promo")
            TableCellIntestazione.Controls.Add(Div)
            TableRowIntestazione.Cells.Add(TableCellIntestazione)

            TableCellIntestazione = New TableCell
            TableCellIntestazione.Width = Unit.Percentage(55)
            TableCellIntestazione.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneinseriscipromozione") Then
                TableCellIntestazione.Text = Language("intestazioneinseriscipromozione")
            Else
                TableCellIntestazione.Text = "intestazioneinseriscipromozione"
            End If
            TableCellIntestazione.Text &= " " & ObjCliente.Codice & " - " & ObjCliente.RagioneSociale
            TableRowIntestazione.Cells.Add(TableCellIntestazione)

            TableCellIntestazione = New TableCell
            TableCellIntestazione.Width = Unit.Percentage(15)
            TableCellIntestazione.CssClass = "BlueCell"
            TableCellIntestazione.HorizontalAlign = HorizontalAlign.Right
            If Language.ContainsKey("dataconsrichiesta") Then
                TableCellIntestazione.Text = Language("dataconsrichiesta")
            Else
                TableCellIntestazione.Text = "dataconsrichiesta"
            End If
            TableRowIntestazione.Cells.Add(TableCellIntestazione)

            TableCellIntestazione = New TableCell
            TableCellIntestazione.Width = Unit.Percentage(10)
            ' The picker and the lookup are created with the names "SelDataConsegnaRichiesta" and
            ' "RicercaMagazzino" under Me.ClientID, which is what the add buttons read in the
            ' browser.
            Dim SelData As New SelezionaData.SelezionaData(Login, "SelDataConsegnaRichiesta", Me.ClientID & "_Container5", False)
            SelData.Width = Unit.Percentage(98)
            SelData.HighLight = True
            SelData.AlineamentoOrizzontale = TelnoVan.TelnoVan.DirezioneOrizzontale.Sinistra
            SelData.AlineamentoVerticale = TelnoVan.TelnoVan.DirezioneVerticale.Sopra
            ' A valid posted date wins. The suggested date is used only for the in-transit action;
            ' otherwise the picker is left at its default.
            If Utility.IsDate(Request("dataconsegnarichiesta") & "") Then
                SelData.Parse(Request("dataconsegnarichiesta"))
            ElseIf Request("azione") = "inseriscipromozioneintransito" AndAlso Utility.IsDate(Request("dataconsegnarichiestasuggerita") & "") Then
                SelData.Parse(Request("dataconsegnarichiestasuggerita"))
            End If
            TableCellIntestazione.Controls.Add(SelData)
            TableRowIntestazione.Cells.Add(TableCellIntestazione)

            TableCellIntestazione = New TableCell
            TableCellIntestazione.Width = Unit.Percentage(10)
            TableCellIntestazione.CssClass = "BlueCell"
            TableCellIntestazione.HorizontalAlign = HorizontalAlign.Right
            If Language.ContainsKey("magazzino") Then
                TableCellIntestazione.Text = Language("magazzino")
            Else
                TableCellIntestazione.Text = "magazzino"
            End If
            TableRowIntestazione.Cells.Add(TableCellIntestazione)

            TableCellIntestazione = New TableCell
            TableCellIntestazione.Width = Unit.Percentage(10)
            TableCellIntestazione.ColumnSpan = 2

            ' Warehouse lookup over an_magazzini, matched on CODICE and shown with DESCRIZIONE,
            ' limited to NumeroRigheAutocompletamento suggestions.
            Dim SearchMagazzini As New PopUpRicerca.PopupRicerca(Login, "RicercaMagazzino", "an_magazzini", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            SearchMagazzini.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            SearchMagazzini.Width = Unit.Percentage(90)
            SearchMagazzini.HighLight = True
            SearchMagazzini.CodeField = "CODICE"
            SearchMagazzini.DescriptionField = "DESCRIZIONE"
            ' A non-blank posted warehouse is kept across post-backs. Otherwise the company's
            ' MAGAZZINOPRINCIPALE parameter is used when present and non-blank; if neither applies
            ' the lookup starts empty.
            If (Request("magazzino") & "").Trim <> "" Then
                SearchMagazzini.Value = Request("magazzino") & ""
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE") & "").Trim <> "" Then
                SearchMagazzini.Value = Login.ParametriAziendali.Item("MAGAZZINOPRINCIPALE")
            End If
            TableCellIntestazione.Controls.Add(SearchMagazzini)
            TableRowIntestazione.Cells.Add(TableCellIntestazione)

            TableIntestazione.Rows.Add(TableRowIntestazione)

            Window.Controls.Add(TableIntestazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message key for the first failed check, or an empty string when the posted data is
    ''' valid. The checks run in order: delivery date, warehouse, then quantity against the minimum.
    ''' </summary>
    Private Function ControllaDatiInserisciPromozione() As String
        Try

            ' Because the date is checked first, a request missing both date and warehouse reports
            ' only the date key.
            If Not Utility.IsDate((Request("dataconsegnarichiesta") & "").Trim) Then
                Return "at_dataconsrichiesta"
            End If

            If (Request("magazzino") & "").Trim = "" Then
                Return "at_magazzino"
            End If

            ' A blank quantity or minimum counts as 0, so a blank quantity fails whenever the
            ' minimum is positive. Commas are turned into dots before parsing with
            ' FormatoDecimali, so "2,5" is read as 2.5.
            Dim Quantita As Decimal = 0D
            If (Request("quantita") & "").Trim <> "" Then
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If

            Dim quantitaMinima As Decimal = 0D
            If (Request("qtamin") & "").Trim <> "" Then
                quantitaMinima = Decimal.Parse(Request("qtamin").Replace(",", "."), FormatoDecimali)
            End If

            ' Example: quantita "2,5" and qtamin "3" give 2.5 < 3, so "at_qtaminpromo" is
            ' returned; a quantity equal to the minimum passes.
            If (Quantita < quantitaMinima) Then
                Return "at_qtaminpromo"
            End If

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiInserisciPromozione"
        End Try
    End Function

End Class
