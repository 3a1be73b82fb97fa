' Builds two parts of a production-order detail view as ASP.NET server controls: a two-row header
' table that sums up the current order, and the tab strip used to move between its sections. Both
' methods read the order and user state held by the enclosing partial class (Ordine, Language,
' Login, Request), together with the module and parameter flags in the fields below. Both also
' query the database through the ODBC connection they are given. Every caption is looked up in the
' Language dictionary and falls back to the lookup key itself when no translation exists. On any
' exception each method logs the error against the current user and returns Nothing, so callers
' must handle a missing table or tab list.
Imports System
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniSecurity
Imports PWKernel.FunzioniPagamenti
Imports PWKernel.FunzioniLogistica
Imports PWKernel.FunzioniStoricizzazione
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.IO
Imports System.Web.UI.HtmlControls
Imports ControlliGrafici
Imports PWReport.PWReport
Imports Siberix.ReportWriter

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Named settings whose values are parsed with Boolean.Parse; here only the ABILITATABSERIALI
    ''' key is read, to decide whether the serials tab is shown. A value other than "True" or
    ''' "False" makes Boolean.Parse throw, and the tab builder then returns Nothing.
    ''' </summary>
    Dim ListaParametri As Dictionary(Of String, String)
    ''' <summary>
    ''' Used by the header table to ask whether the order has missing components; it must be set
    ''' before the header is built.
    ''' </summary>
    Dim FunzioniLogistica As PWKernel.FunzioniLogistica
    ''' <summary>
    ''' Module switches keyed by module name, read the same way as ListaParametri; each one that
    ''' parses to True adds its tab to the strip.
    ''' </summary>
    Dim ListaModuli As Dictionary(Of String, String)
    ''' <summary>
    ''' Commessa cells appear in the header only when this flag and MostraCommessa are both True; if
    ''' either is False the product cell widens to cover their place.
    ''' </summary>
    Dim ModalitaCommessa As Boolean
    Dim MostraCommessa As Boolean


    ''' <summary>
    ''' Returns a full-width table with two rows. The first row holds the order number, date and
    ''' status, and the status cell can also carry warning icons. The second row holds the product,
    ''' then the commessa when it is enabled, then the production line. Labels in the BlueCell class
    ''' take 10% of the width each. The two lookups into the database use DBData, which must be
    ''' open.
    ''' </summary>
    Private Function StampaTabella_Intestazione_DatiOrdine(ByRef DBData As OdbcConnection) As System.Web.UI.WebControls.Table
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim Riga As TableRow
            Dim Cella As TableCell
            Dim Ctrl As System.Web.UI.WebControls.Label = Nothing
            Dim InputButtonCtrl As System.Web.UI.HtmlControls.HtmlInputButton = Nothing

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(10)
            ' Each caption uses the same pattern: the translated text if the key exists, otherwise
            ' the raw key, so a missing translation still shows something readable instead of
            ' throwing.
            If Language.ContainsKey("numeroordine") Then
                Cella.Text = Language.Item("numeroordine")
            Else
                Cella.Text = "numeroordine"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(20)
            ' The order number goes straight into the cell's Text, so the cell renders it as it is
            ' stored.
            Cella.Text = Ordine.NumeroOrdine
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("dataordine") Then
                Cella.Text = Language.Item("dataordine")
            Else
                Cella.Text = "dataordine"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(20)
            ' DataOrdine must be an eight-digit year-month-day string; it is reordered into
            ' day/month/year. An empty or malformed value makes ParseExact throw, and the whole
            ' header is then lost to the Catch.
            Cella.Text = DateTime.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("statoordine") Then
                Cella.Text = Language.Item("statoordine")
            Else
                Cella.Text = "statoordine"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(30)

            ' Each status gets an icon button, chosen by its CSS class and titled with the status
            ' text, plus a label with that same text. Any value not listed below is shown as
            ' cancelled.
            Select Case Ordine.StatoOrdine
                Case StatoOrdineProduzione.Nonconfermato
                    InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                    InputButtonCtrl.Attributes.Add("class", "ButtonHelp")
                    If Language.ContainsKey("nonconfermato") Then
                        InputButtonCtrl.Attributes.Add("title", Language.Item("nonconfermato"))
                    Else
                        InputButtonCtrl.Attributes.Add("title", "nonconfermato")
                    End If
                    Cella.Controls.Add(InputButtonCtrl)
                    Ctrl = New System.Web.UI.WebControls.Label
                    ' The leading space keeps the label text apart from the icon button placed
                    ' before it in the same cell.
                    Ctrl.Text = " "
                    If Language.ContainsKey("nonconfermato") Then
                        Ctrl.Text += Language.Item("nonconfermato")
                    Else
                        Ctrl.Text += "nonconfermato"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
                ' Confirmed orders show only the label, with no icon button in front of it.
                Case StatoOrdineProduzione.Confermato
                    Ctrl = New System.Web.UI.WebControls.Label
                    Ctrl.Text = " "
                    If Language.ContainsKey("confermato") Then
                        Ctrl.Text += Language.Item("confermato")
                    Else
                        Ctrl.Text += "confermato"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
                Case StatoOrdineProduzione.Rilasciato
                    InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                    InputButtonCtrl.Attributes.Add("class", "ButtonLoadingGreen")
                    If Language.ContainsKey("rilasciato") Then
                        InputButtonCtrl.Attributes.Add("title", Language.Item("rilasciato"))
                    Else
                        InputButtonCtrl.Attributes.Add("title", "rilasciato")
                    End If
                    Cella.Controls.Add(InputButtonCtrl)
                    Ctrl = New System.Web.UI.WebControls.Label
                    Ctrl.Text = " "
                    If Language.ContainsKey("rilasciato") Then
                        Ctrl.Text += Language.Item("rilasciato")
                    Else
                        Ctrl.Text += "rilasciato"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
                Case StatoOrdineProduzione.Inlavorazione
                    InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                    InputButtonCtrl.Attributes.Add("class", "ButtonLoading")
                    If Language.ContainsKey("incorso") Then
                        InputButtonCtrl.Attributes.Add("title", Language.Item("incorso"))
                    Else
                        InputButtonCtrl.Attributes.Add("title", "incorso")
                    End If
                    Cella.Controls.Add(InputButtonCtrl)
                    Ctrl = New System.Web.UI.WebControls.Label
                    Ctrl.Text = " "
                    If Language.ContainsKey("incorso") Then
                        Ctrl.Text += Language.Item("incorso")
                    Else
                        Ctrl.Text += "incorso"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
                Case StatoOrdineProduzione.Inpausa
                    InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                    InputButtonCtrl.Attributes.Add("class", "ButtonPause")
                    If Language.ContainsKey("inpausa") Then
                        InputButtonCtrl.Attributes.Add("title", Language.Item("inpausa"))
                    Else
                        InputButtonCtrl.Attributes.Add("title", "inpausa")
                    End If
                    Cella.Controls.Add(InputButtonCtrl)
                    Ctrl = New System.Web.UI.WebControls.Label
                    Ctrl.Text = " "
                    If Language.ContainsKey("inpausa") Then
                        Ctrl.Text += Language.Item("inpausa")
                    Else
                        Ctrl.Text += "inpausa"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
                Case StatoOrdineProduzione.Inproduzione
                    InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                    InputButtonCtrl.Attributes.Add("class", "ButtonLoadingRed")
                    If Language.ContainsKey("inproduzione") Then
                        InputButtonCtrl.Attributes.Add("title", Language.Item("inproduzione"))
                    Else
                        InputButtonCtrl.Attributes.Add("title", "inproduzione")
                    End If
                    Cella.Controls.Add(InputButtonCtrl)
                    Ctrl = New System.Web.UI.WebControls.Label
                    Ctrl.Text = " "
                    If Language.ContainsKey("inproduzione") Then
                        Ctrl.Text += Language.Item("inproduzione")
                    Else
                        Ctrl.Text += "inproduzione"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
                Case StatoOrdineProduzione.Infaseprodprincipale
                    InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                    InputButtonCtrl.Attributes.Add("class", "ButtonLoadingBlue")
                    If Language.ContainsKey("infaseprodprincipale") Then
                        InputButtonCtrl.Attributes.Add("title", Language.Item("infaseprodprincipale"))
                    Else
                        InputButtonCtrl.Attributes.Add("title", "infaseprodprincipale")
                    End If
                    Cella.Controls.Add(InputButtonCtrl)
                    Ctrl = New System.Web.UI.WebControls.Label
                    Ctrl.Text = " "
                    If Language.ContainsKey("infaseprodprincipale") Then
                        Ctrl.Text += Language.Item("infaseprodprincipale")
                    Else
                        Ctrl.Text += "infaseprodprincipale"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
                ' Settled orders are the only status whose label also gets the GreenCell class.
                Case StatoOrdineProduzione.Saldato
                    InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                    InputButtonCtrl.Attributes.Add("class", "ButtonTick")
                    If Language.ContainsKey("saldato") Then
                        InputButtonCtrl.Attributes.Add("title", Language.Item("saldato"))
                    Else
                        InputButtonCtrl.Attributes.Add("title", "saldato")
                    End If
                    Cella.Controls.Add(InputButtonCtrl)
                    Ctrl = New System.Web.UI.WebControls.Label
                    Ctrl.CssClass = "GreenCell"
                    Ctrl.Text = " "
                    If Language.ContainsKey("saldato") Then
                        Ctrl.Text += Language.Item("saldato")
                    Else
                        Ctrl.Text += "saldato"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
                ' Any value not matched above, not just an explicit cancelled status, gets the
                ' close icon and the "annullato" caption.
                Case Else
                    InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                    InputButtonCtrl.Attributes.Add("class", "ButtonClose")
                    If Language.ContainsKey("annullato") Then
                        InputButtonCtrl.Attributes.Add("title", Language.Item("annullato"))
                    Else
                        InputButtonCtrl.Attributes.Add("title", "annullato")
                    End If
                    Cella.Controls.Add(InputButtonCtrl)
                    Ctrl = New System.Web.UI.WebControls.Label
                    Ctrl.Text = " "
                    If Language.ContainsKey("annullato") Then
                        Ctrl.Text += Language.Item("annullato")
                    Else
                        Ctrl.Text += "annullato"
                    End If
                    Ctrl.Style.Add("vertical-align", "bottom")
                    Cella.Controls.Add(Ctrl)
            End Select

            ' Asks about missing components for this production order by its key, passing 0 for
            ' the other argument. The result adds at most one asterisk to the status cell: red
            ' when the order itself lacks components, orange when its sub-orders do, and nothing
            ' for any other result.
            Dim PresenzaComponentiMancanti As PresenzaMancanti = FunzioniLogistica.RecuperaPresenzaMancanti(DBData, TipoOrdine.OrdineProduzione, 0, Ordine.Chiave)
            If PresenzaComponentiMancanti = PresenzaMancanti.Mancanti Then
                InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                InputButtonCtrl.Attributes.Add("class", "ButtonRedAsteriskBlink")
                If Language.ContainsKey("at_componentimancantisuord") Then
                    InputButtonCtrl.Attributes.Add("title", Language.Item("at_componentimancantisuord"))
                Else
                    InputButtonCtrl.Attributes.Add("title", "at_componentimancantisuord")
                End If
                Cella.Controls.Add(InputButtonCtrl)
            ElseIf PresenzaComponentiMancanti = PresenzaMancanti.MancantiSubOrdini Then
                InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                InputButtonCtrl.Attributes.Add("class", "ButtonOrangeAsteriskBlink")
                If Language.ContainsKey("at_componentimancantisusett") Then
                    InputButtonCtrl.Attributes.Add("title", Language.Item("at_componentimancantisusett"))
                Else
                    InputButtonCtrl.Attributes.Add("title", "at_componentimancantisusett")
                End If
                Cella.Controls.Add(InputButtonCtrl)
            End If


            ' Compares the net good quantity with what has already been posted. For example, 100
            ' produced, 5 scrapped and 2 recovered gives 97; if 90 has been posted, the blue
            ' asterisk appears, and if 97 has been posted it does not.
            If CDec(Ordine.QuantitaProdotta - Ordine.QuantitaScarti + Ordine.QuantitaRecuperata) > Ordine.QuantitaVersata Then
                InputButtonCtrl = New System.Web.UI.HtmlControls.HtmlInputButton
                InputButtonCtrl.Attributes.Add("class", "ButtonBlueAsteriskBlink")
                If Language.ContainsKey("versamentononeffettuato") Then
                    InputButtonCtrl.Attributes.Add("title", Language.Item("versamentononeffettuato"))
                Else
                    InputButtonCtrl.Attributes.Add("title", "versamentononeffettuato")
                End If
                Cella.Controls.Add(InputButtonCtrl)
            End If


            Riga.Cells.Add(Cella)

            ' The status cell is added only after the optional asterisks, so they sit after the
            ' status label in the same cell.
            Tabella.Rows.Add(Riga)

            Riga = New TableRow

            ' Second row: product label, product, optional commessa label and value, then
            ' production line label and value.
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("prodotto") Then
                Cella.Text = Language.Item("prodotto")
            Else
                Cella.Text = "prodotto"
            End If
            Riga.Cells.Add(Cella)


            Cella = New TableCell
            ' Row one has six cells whose widths total 100% (10+20+10+20+10+30). When the two
            ' commessa flags are not both set, the product spans 3 columns so this row still fills six
            ' columns with no commessa cells.
            If Not (ModalitaCommessa AndAlso MostraCommessa) Then
                Cella.ColumnSpan = 3
            End If
            Cella.CssClass = "LinkCell textTruncate"
            ' The cell's CSS class truncates long text, so the full code and description are
            ' copied into the tooltip as well.
            Cella.Text = Ordine.CodiceProdotto & " - " & Ordine.DescProd
            Cella.ToolTip = Cella.Text
            ' Double-clicking the product opens its card, read-only, in the product management app
            ' through the tab-switch script built by Utility.
            Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & Ordine.CodiceProdotto & "&modalitascheda=visualizza", ""))
            Riga.Cells.Add(Cella)
            ' With commessa shown, the row has six cells like the first: 10% label, product, 10%
            ' plus 30% for the commessa, and 10% plus 30% for the line.
            If ModalitaCommessa AndAlso MostraCommessa Then
                Cella = New TableCell
                Cella.CssClass = "BlueCell"
                Cella.Width = Unit.Percentage(10)
                If Language.ContainsKey("commessa") Then
                    Cella.Text = Language.Item("commessa")
                Else
                    Cella.Text = "commessa"
                End If
                Riga.Cells.Add(Cella)
                Cella = New TableCell
                Cella.Width = Unit.Percentage(30)
                Cella.CssClass = "textTruncate"
                ' A Nothing commessa code is treated as an empty string, and the code is trimmed
                ' before display and before the checks below.
                Cella.Text = If(Ordine.CodiceCommessa, "").Trim
                ' Only a non-blank code gets the link style, the description lookup and the
                ' double-click handler; a blank one leaves an empty, inert cell.
                If If(Ordine.CodiceCommessa, "").Trim <> "" Then
                    Cella.CssClass += " LinkCell"
                    ' Looks up DESCRIZIONE in dt_commes where CODICE matches the code, and appends
                    ' it after a dash. Concatenating with "" makes a Nothing result render as
                    ' empty text.
                    Cella.Text += " - " & Utility.GetCodeValue(DBData, "dt_commes", If(Ordine.CodiceCommessa, "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                    Cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneCommessa&page=3&commessa=" & Utility.ValidateString(If(Ordine.CodiceCommessa, "").Trim, TelnoVan.TelnoVan.MatchType.Exact), ""))
                End If
                ' The tooltip is set after the description has been appended, so it holds the full
                ' text that the truncating class may cut off.
                Cella.ToolTip = Cella.Text
                Riga.Cells.Add(Cella)
            End If

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("lineaproduzione") Then
                Cella.Text = Language.Item("lineaproduzione")
            Else
                Cella.Text = "lineaproduzione"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(30)
            ' Same code-plus-description pattern as the commessa, with the line's description read
            ' from an_prz_linee.
            Cella.Text = Ordine.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", Ordine.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            ' The caller gets the finished table; rows and cells are not attached to any page
            ' here.
            Return Tabella
        Catch ex As Exception
            ' The error is logged here; the tab builder further down also logs and returns
            ' Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the tab strip for the order sheet, in a fixed order: header, details, bill of
    ''' materials, then tabs that depend on flags or data. Each tab's action is an AjaxExecute call
    ''' that posts back to the same app and page with a different tab value, into the container
    ''' named in the request. Exactly one tab, the one matching the request's tab value, is marked
    ''' selected.
    ''' </summary>
    Private Function StampaTabella_Tabs(ByRef DBData As OdbcConnection) As Tabs
        Try
            ' The tabs appear in the order they are added below, so moving an Add call moves that
            ' tab on screen.
            Dim ListaTab As New Tabs(Login)

            Dim NomeTab As String = ""
            Dim TabSelezionata As Boolean = False
            ' Only app, page and modalitavisualizza are carried into each tab's URL; the tab value
            ' is appended separately for each entry.
            Dim ParametriRequest As String = "app=" & Request("app")
            ParametriRequest += "&page=" & Request("page")
            ParametriRequest += "&modalitavisualizza=" & Request("modalitavisualizza")

            ' The query goes as it is into each AjaxExecute's quoted literal, where its GeneraUrl fragments run.
            Me.GeneraUrl(ParametriRequest, True, True, False, True)
            ' The container name from the request goes into a quoted literal too, so it is encoded.
            Dim Contenitore As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container1"))

            If Language.ContainsKey("tabtestata") Then     'Dati Ordine
                NomeTab = Language.Item("tabtestata")
            Else
                NomeTab = "tabtestata"
            End If
            ' The header tab is the default: it is selected when the tab parameter is missing,
            ' empty or equal to "testata".
            If Request("tab") Is Nothing OrElse Request("tab").ToString = "" OrElse Request("tab") = "testata" Then
                TabSelezionata = True
            Else
                TabSelezionata = False
            End If
            ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=testata','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)

            If Language.ContainsKey("tabdettagli") Then
                NomeTab = Language.Item("tabdettagli")
            Else
                NomeTab = "tabdettagli"
            End If
            ' For the remaining tabs a missing tab parameter compares as an empty string in Visual
            ' Basic, so the comparison is simply False and nothing throws.
            If Request("tab") = "dettagli" Then
                TabSelezionata = True
            Else
                TabSelezionata = False
            End If
            ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=dettagli','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)


            If Language.ContainsKey("tabdistinta") Then     'Dati distinta
                NomeTab = Language.Item("tabdistinta")
            Else
                NomeTab = "tabdistinta"
            End If
            If Request("tab") = "distinta" Then
                TabSelezionata = True
            Else
                TabSelezionata = False
            End If
            ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=distinta','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)

            ' The serials tab exists only when the parameter key is present and parses to True; if
            ' the key is absent, the tab is skipped and nothing is parsed.
            If ListaParametri.ContainsKey("ABILITATABSERIALI") AndAlso Boolean.Parse(ListaParametri.Item("ABILITATABSERIALI")) Then
                If Language.ContainsKey("tabseriali") Then     'Dati Seriali Caratteristiche
                    NomeTab = Language.Item("tabseriali")
                Else
                    NomeTab = "tabseriali"
                End If
                If Request("tab") = "seriali" Then
                    TabSelezionata = True
                Else
                    TabSelezionata = False
                End If
                ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=seriali','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)
            End If


            If Language.ContainsKey("tabimballi") Then     'Dati Imballi
                NomeTab = Language.Item("tabimballi")
            Else
                NomeTab = "tabimballi"
            End If
            If Request("tab") = "imballi" Then
                TabSelezionata = True
            Else
                TabSelezionata = False
            End If
            ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=imballi','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)

            ' MyColl stays Nothing for the attachments count, so that lookup adds no extra
            ' condition.
            Dim MyColl As StringCollection = Nothing
            Dim NumeroAllegati As Integer = 0
            If Language.ContainsKey("taballegati") Then     'Dati Allegati
                NomeTab = Language.Item("taballegati")
            Else
                NomeTab = "taballegati"
            End If
            If Request("tab") = "allegati" Then
                TabSelezionata = True
            Else
                TabSelezionata = False
            End If
            ' Counts the attachment rows whose CHIAVEORDINE equals this order's key, using the
            ' company connection string in Login instead of DBData; the result is stored as an
            ' Integer.
            NumeroAllegati = Utility.GetCodeValue(Login.DBAziendaString, "dt_ordprz_all", Ordine.Chiave, "CHIAVEORDINE", "COUNT(CHIAVE)", True, MyColl, "")
            ' The last argument is True when at least one attachment exists, so the tab can show
            ' that it has content.
            ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=allegati','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", (NumeroAllegati > 0))


            If Language.ContainsKey("tabnote") Then     'Dati Note
                NomeTab = Language.Item("tabnote")
            Else
                NomeTab = "tabnote"
            End If
            If Request("tab") = "note" Then
                TabSelezionata = True
            Else
                TabSelezionata = False
            End If
            MyColl = New StringCollection
            ' Notes whose type is the processing-note type are excluded, so only the other notes
            ' make the notes tab report content.
            MyColl.Add("TIPONOTA <> " & TipoNotaOrdineProduzione.NOTA_LAVORAZIONE)
            ' NumeroAllegati is reused here to hold the notes count.
            NumeroAllegati = Utility.GetCodeValue(Login.DBAziendaString, "dt_ordprz_note", Ordine.Chiave, "CHIAVEORDINE", "COUNT(CHIAVE)", True, MyColl, "")
            ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=note','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", (NumeroAllegati > 0))

            Dim FaseProdStampaggio As FasediProduzione
            If ListaModuli.ContainsKey("VISUALIZZASTAMPIPRESSEMESCOLE") AndAlso Boolean.Parse(ListaModuli.Item("VISUALIZZASTAMPIPRESSEMESCOLE")) Then
                ' The moulding phase is found from the chiaveordine request parameter, not from
                ' Ordine. CInt throws when that parameter is missing or not numeric, and the
                ' method then returns Nothing.
                FaseProdStampaggio = FunzioniOrdiniProduzione.RecuperaFasediProduzioneStampaggioDaChiaveOrdine(DBData, CInt(Request("chiaveordine")))
                ' A key of zero or less means the order has no moulding phase, so the moulds tab
                ' is left out.
                If FaseProdStampaggio.Chiave > 0 Then
                    If Language.ContainsKey("stampipressemescole") Then     'Stampi Presse per Mescola
                        NomeTab = Language.Item("stampipressemescole")
                    Else
                        NomeTab = "stampipressemescole"
                    End If
                    If Request("tab") = "stampipressemescole" Then
                        TabSelezionata = True
                    Else
                        TabSelezionata = False
                    End If
                    ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=stampipressemescole','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)
                End If
            End If


            ' The quality control tab depends only on its module switch.
            If ListaModuli.ContainsKey("CONTROLLOQUALITA") AndAlso Boolean.Parse(ListaModuli.Item("CONTROLLOQUALITA")) Then
                If Language.ContainsKey("tabcontrolloqualita") Then     'Controllo Prima / Ultime/ Successive Pezze
                    NomeTab = Language.Item("tabcontrolloqualita")
                Else
                    NomeTab = "tabcontrolloqualita"
                End If
                If Request("tab") = "controlloqualita" Then
                    TabSelezionata = True
                Else
                    TabSelezionata = False
                End If
                ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=controlloqualita','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)
            End If


            ' The order report tab appears if either of the two print modules is enabled; OrElse
            ' skips the second check once the first is True.
            If (ListaModuli.ContainsKey("GESTIONESTAMPEHTP") AndAlso Boolean.Parse(ListaModuli.Item("GESTIONESTAMPEHTP"))) OrElse (ListaModuli.ContainsKey("GESTIONESTAMPELOMB") AndAlso Boolean.Parse(ListaModuli.Item("GESTIONESTAMPELOMB"))) Then
                If Language.ContainsKey("reportordine") Then
                    NomeTab = Language.Item("reportordine")
                Else
                    NomeTab = "reportordine"
                End If
                If Request("tab") = "reportordine" Then
                    TabSelezionata = True
                Else
                    TabSelezionata = False
                End If
                ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=reportordine','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)
            End If

            If ListaModuli.ContainsKey("GESTIONEETICHETTE") AndAlso Boolean.Parse(ListaModuli.Item("GESTIONEETICHETTE")) Then
                Dim MostraAsterisco = False
                ' The labels tab is flagged only for settled orders; for any other status it is
                ' added with no asterisk and no query runs.
                If Ordine.StatoOrdine = StatoOrdineProduzione.Saldato Then
                    ' Sums the quantities on labels of the internal production type that refer to
                    ' this order's key.
                    Dim qStr As String = "SELECT SUM(QUANTITA) as QUANTITA FROM dt_label WHERE TIPORIFERIMENTO=" & PWKernel.FunzioniEtichette.TipoRiferimento.ProduzioneInterna & " AND CHIAVETESTATARIFERIMENTO=" & Ordine.Chiave
                    Dim RisultatoQuery As Object
                    Using DbComm = New OdbcCommand(qStr, DBData)
                        RisultatoQuery = DbComm.ExecuteScalar()
                    End Using
                    Dim QuantitaEtichette As Decimal = 0
                    ' SUM returns NULL when no label rows match, so both Nothing and DBNull leave
                    ' the quantity at zero.
                    If RisultatoQuery IsNot Nothing AndAlso Not RisultatoQuery Is DBNull.Value Then
                        QuantitaEtichette = RisultatoQuery
                    End If

                    ' The asterisk shows when no labels exist or their total is not a whole
                    ' multiple of the posted quantity. For example, with 50 posted, 120 on labels
                    ' leaves 20 and is flagged, while 100 leaves 0 and is not. With a posted
                    ' quantity of zero and a non-zero total, Decimal Mod throws and the method
                    ' returns Nothing.
                    If QuantitaEtichette = 0 OrElse QuantitaEtichette Mod Ordine.QuantitaVersata <> 0 Then
                        MostraAsterisco = True
                    End If
                End If
                If Language.ContainsKey("tabetichette") Then  'Etichetta
                    NomeTab = Language.Item("tabetichette")
                Else
                    NomeTab = "tabetichette"
                End If
                If Request("tab") = "etichette" Then
                    TabSelezionata = True
                Else
                    TabSelezionata = False
                End If
                ' The fourth argument carries the blinking red asterisk class when the label check
                ' failed, and an empty string otherwise.
                ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=etichette','" & Contenitore & "','POST');", NomeTab, TabSelezionata, If(MostraAsterisco, "ButtonRedAsteriskBlink", ""), "", False)
            End If

            'Parametri Aggiuntivi
            If ListaModuli.ContainsKey("PARAMETRIAGG") AndAlso Boolean.Parse(ListaModuli.Item("PARAMETRIAGG")) Then
                If Language.ContainsKey("tabparametriagg") Then
                    NomeTab = Language.Item("tabparametriagg")
                Else
                    NomeTab = "tabparametriagg"
                End If
                If Request("tab") = "parametriagg" Then
                    TabSelezionata = True
                Else
                    TabSelezionata = False
                End If
                ' The additional parameters tab is added last, so it always appears at the end of
                ' the strip when its module is enabled.
                ListaTab.Add("AjaxExecute('" & ParametriRequest & "&tab=parametriagg','" & Contenitore & "','POST');", NomeTab, TabSelezionata, "", "", False)
            End If

            ' The list is returned unrendered; the caller decides where the tab strip goes.
            Return ListaTab
        Catch ex As Exception
            ' Any failure, from flag parsing to the database queries, ends here and is logged.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
