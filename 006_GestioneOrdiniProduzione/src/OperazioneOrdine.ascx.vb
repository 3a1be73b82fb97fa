' Builds the server-side pieces of the manual production-entry window inside this user control: a
' header table for choosing the plant and product, a data table for the reading period,
' quantities, weight, workers and machines, and a framed section for the list of pauses. Every
' value is prefilled from the current request, so when the client re-posts the window after a
' selection change, the entered values come back. Labels come from the Language dictionary and
' fall back to the key itself when no translation exists. Each builder catches its own exceptions
' and logs them with Utility.LogRecord, so a failure leaves a part of the window empty instead of
' stopping the page.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports PopUpRicerca
Imports SelezionaData
Imports PWReport.PWReport
Imports Siberix.ReportWriter

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "windowversamentomanuale"
    ''' <summary>
    ''' Escapes a request value before it is embedded in a single-quoted filter literal. Backslashes
    ''' are doubled first and single quotes second, so O'Neil\a becomes O''Neil\\a.
    ''' </summary>
    Private Function EscapeFiltro(ByVal Valore As String) As String
        Return Replace(Replace(Valore, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Returns the two-row header table (plant picker, then product picker), or Nothing if anything
    ''' throws, so callers must check for Nothing before adding the result. ImpiantoSel is only read
    ''' here and presets the plant popup when it is not blank.
    ''' </summary>
    Private Function GeneraWindowVersamentoManuale_Tabella_Intestazione_Dati(ByRef ImpiantoSel As String) As Table
        Try
            Dim TabPrincipale As New Table
            TabPrincipale.CssClass = "WhiteTable"
            TabPrincipale.Width = Unit.Percentage(100)
            TabPrincipale.CellPadding = 3
            TabPrincipale.CellSpacing = 0

            Dim Riga As New TableRow
            Dim Cella As TableCell

            '--label impianto
            Cella = New TableCell
            If Language.ContainsKey("impianto") Then
                Cella.Text = Language.Item("impianto")
            Else
                Cella.Text = "impianto"
            End If
            Riga.Cells.Add(Cella)

            '--dati impianto
            Cella = New TableCell
            ' Both popups open their result lists in the control's _Container4 and _Container5
            ' elements. The client script below reads the hidden fields of these popups by the IDs
            ' RicercaImpianto and RicercaProdotto, so those names must stay in step with it.
            Dim PopupImpianto As PopUpRicerca.PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaImpianto", "an_prz_impianti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopupImpianto.CodeField = "CODICE"
            PopupImpianto.DescriptionField = "DESCRIZIONE"
            ' The line is matched with a LIKE pattern wrapped in %, so every plant whose
            ' production line contains the requested text is listed. A request value of "A" would
            ' match lines "A1" and "BA" alike.
            PopupImpianto.Filter = "LINEAPRODUZIONE LIKE'%" & EscapeFiltro(Request("cercalineaproduzione")) & "%'"
            PopupImpianto.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
            If (ImpiantoSel Is Nothing OrElse ImpiantoSel.Trim = "") = False Then
                PopupImpianto.Value = ImpiantoSel
            End If
            ' The fixed part of the reload query string is JavaScript-encoded because it ends up
            ' inside a single-quoted JavaScript string in OnChangeValue. GeneraUrl is called on
            ' this partial string before the client-evaluated parameters are appended.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            GeneraUrl(Url, True, True, False)
            ' These two fragments close the JavaScript literal, concatenate the current
            ' hidden-field values at click time, and reopen the literal. The reload therefore
            ' carries the newly chosen plant and product, not the values present when the page was
            ' rendered.
            Url &= "&Impianto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaImpianto_Hidden').value)+'"
            Url &= "&codiceprodotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaProdotto_Hidden').value)+'"
            ' When the plant changes, the window's action and function keys are disabled, then the
            ' window is re-requested by POST into the container named by the container2 request
            ' value. This rebuilds the whole window with the new plant.
            PopupImpianto.OnChangeValue = "DeActivateActionKeyList('windowversamentomanuale');DeActivateFunctionKeyList('toolwindowversamentomanuale');AjaxExecute('" & Url & "&','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowversamentomanuale');"
            Cella.Controls.Add(PopupImpianto)
            Riga.Cells.Add(Cella)
            TabPrincipale.Rows.Add(Riga)

            Riga = New TableRow
            '--label prodotto
            Cella = New TableCell
            If Language.ContainsKey("prodotto") Then
                Cella.Text = Language.Item("prodotto")
            Else
                Cella.Text = "prodotto"
            End If
            Riga.Cells.Add(Cella)

            '--dati prodotto
            Cella = New TableCell
            Dim PopupProdotto As PopUpRicerca.PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "dt_ordprz", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopupProdotto.CodeField = "CODICEPRODOTTO"
            PopupProdotto.DescriptionField = "CODICEPRODOTTO"
            ' Unlike the plant filter, the product filter needs an exact match on the production
            ' line, and it lists only orders whose STATOORDINE is C, V or R. Both code and
            ' description show CODICEPRODOTTO.
            PopupProdotto.Filter = "LINEAPRODUZIONE='" & EscapeFiltro(Request("cercalineaproduzione")) & "' AND STATOORDINE IN('C','V','R')"
            PopupProdotto.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
            If (Request("codiceprodotto") Is Nothing OrElse Request("codiceprodotto").Trim = "") = False Then
                PopupProdotto.Value = Request("codiceprodotto")
            End If
            Cella.Controls.Add(PopupProdotto)
            Riga.Cells.Add(Cella)
            TabPrincipale.Rows.Add(Riga)

            Return TabPrincipale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends the main data table to CellPrincipale. DBData is used to load the product, and
    ''' Impianto decides whether the controlled-quantity field is shown and supplies the default
    ''' worker and machine counts. On any exception the error is logged and no table is added.
    ''' </summary>
    Private Sub GeneraWindowVersamentoManuale_Tabella_Dati(ByRef DBData As OdbcConnection, ByRef CellPrincipale As TableCell, ByVal Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione)
        Dim DBOrdProd As New OdbcConnection
        Try
            ' A second connection is opened on Login.DBString and is closed on both the normal and
            ' the error path.
            DBOrdProd.ConnectionString = Login.DBString
            DBOrdProd.Open()

            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto
            Prodotto = Nothing
            ' A product code in the request must resolve to a product with a non-blank Codice.
            ' Otherwise an exception with the key er_PrelevaProdotto_ plus the code is thrown,
            ' logged by the outer handler, and the table is not produced.
            If (Request("codiceprodotto") Is Nothing OrElse Request("codiceprodotto").Trim = "") = False Then
                Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Request("codiceprodotto"), False, False)
                If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then
                    Throw New Exception("er_PrelevaProdotto_" & Request("codiceprodotto"))
                End If
            End If

            Dim TabPrincipale As New Table
            TabPrincipale.Width = Unit.Percentage(100)
            Dim Riga As TableRow

            'label rilevazione dati periodo
            Riga = New TableRow
            Dim Cella As TableCell
            Cella = New TableCell
            Cella.CssClass = "BoldBlueCell"
            Cella.Width = Unit.Pixel(120)
            Cella.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("rilevazione") Then
                Cella.Text = Language.Item("rilevazione")
            Else
                Cella.Text = "rilevazione"
            End If
            Riga.Cells.Add(Cella)
            'label inizio
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Pixel(50)
            If Language.ContainsKey("inizio") Then
                Cella.Text = Language.Item("inizio")
            Else
                Cella.Text = "inizio"
            End If
            Riga.Cells.Add(Cella)
            'data rilevazione inizio
            Cella = New TableCell
            Cella.Width = Unit.Pixel(120)
            Dim SelectData As New SelezionaData.SelezionaData(Login, "SelDataRilevazioneIni", Me.ClientID & "_Container5", False)
            SelectData.Width = Unit.Percentage(90)
            SelectData.HighLight = True
            ' A reading date taken from the request is used only if Utility.IsDate accepts it; a
            ' missing value is checked as an empty string. Otherwise today's date is passed in
            ' yyyyMMdd form.
            If Utility.IsDate(If(Request("datarilevazioneini"), "")) Then
                SelectData.Parse(Request("datarilevazioneini"))
            Else
                SelectData.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            Cella.Controls.Add(SelectData)
            Riga.Cells.Add(Cella)
            'label ora
            Cella = New TableCell
            Cella.Width = Unit.Pixel(30)
            Cella.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("ora") Then
                Cella.Text = Language.Item("ora")
            Else
                Cella.Text = "ora"
            End If
            Riga.Cells.Add(Cella)
            'ora rilevazione inizio
            Cella = New TableCell
            Cella.Width = Unit.Pixel(65)
            'ora
            Dim SetValue As TextBox = New TextBox
            ' Each input's ID is suffixed to the control's ClientID by client-side code, and the
            ' IDs are spelled exactly as shown. Any code that reads these fields back must use the
            ' same spelling.
            SetValue.ID = "TextOraRilevazioneIni"
            SetValue.CssClass = "InputRed"
            ' The second argument to CheckTextBoxValue selects the kind of check made on each key
            ' press: hour and minute here, decimal for quantities, workers and weight, and number
            ' for machines.
            SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            SetValue.Width = Unit.Pixel(20)
            If (Request("orarilevazioneini") Is Nothing OrElse Request("orarilevazioneini").Trim = "") = False Then
                SetValue.Text = Request("orarilevazioneini")
            End If
            Cella.Controls.Add(SetValue)
            'separatore
            Dim Label As New Label
            Label.Text = " : "
            Cella.Controls.Add(Label)
            'minuti
            SetValue = New TextBox
            SetValue.ID = "TextMinutiRilevazioniIni"
            SetValue.CssClass = "InputRed"
            SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            SetValue.Width = Unit.Pixel(20)
            If (Request("minutirilevazioneini") Is Nothing OrElse Request("minutirilevazioneini").Trim = "") = False Then
                SetValue.Text = Request("minutirilevazioneini")
            End If
            Cella.Controls.Add(SetValue)
            Riga.Cells.Add(Cella)
            'empty cell
            Cella = New TableCell
            Cella.Width = Unit.Pixel(30)
            Cella.Text = ""
            Riga.Cells.Add(Cella)
            'label fine
            Cella = New TableCell
            Cella.Width = Unit.Pixel(50)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("fine") Then
                Cella.Text = Language.Item("fine")
            Else
                Cella.Text = "fine"
            End If
            Riga.Cells.Add(Cella)
            'data rilevazione fine
            Cella = New TableCell
            Cella.Width = Unit.Pixel(120)
            SelectData = New SelezionaData.SelezionaData(Login, "SelDataRilevazioneFine", Me.ClientID & "_Container5", False)
            SelectData.Width = Unit.Percentage(90)
            SelectData.HighLight = True
            If Utility.IsDate(If(Request("datarilevazionefine"), "")) Then
                SelectData.Parse(Request("datarilevazionefine"))
            Else
                SelectData.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            Cella.Controls.Add(SelectData)
            Riga.Cells.Add(Cella)
            'label ora
            Cella = New TableCell
            Cella.Width = Unit.Pixel(30)
            Cella.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("ora") Then
                Cella.Text = Language.Item("ora")
            Else
                Cella.Text = "ora"
            End If
            Riga.Cells.Add(Cella)
            'ora rilevazione fine
            Cella = New TableCell
            Cella.Width = Unit.Pixel(65)
            'ora
            SetValue = New TextBox
            SetValue.ID = "TextOraRilevazioneFine"
            SetValue.CssClass = "InputRed"
            SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            SetValue.Width = Unit.Pixel(20)
            If (Request("orarilevazionefine") Is Nothing OrElse Request("orarilevazionefine").Trim = "") = False Then
                SetValue.Text = Request("orarilevazionefine")
            End If
            Cella.Controls.Add(SetValue)
            'separatore
            Label = New Label
            Label.Text = " : "
            Cella.Controls.Add(Label)
            'minuti
            SetValue = New TextBox
            SetValue.ID = "TextMinutiRilevazioneFine"
            SetValue.CssClass = "InputRed"
            SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            SetValue.Width = Unit.Pixel(20)
            If (Request("minutirilevazionefine") Is Nothing OrElse Request("minutirilevazionefine").Trim = "") = False Then
                SetValue.Text = Request("minutirilevazionefine")
            End If
            Cella.Controls.Add(SetValue)
            Riga.Cells.Add(Cella)
            '--empty cell
            Cella = New TableCell
            Cella.Width = Unit.Pixel(30)
            Cella.Text = ""
            Riga.Cells.Add(Cella)
            'label quantita' prodotta
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Pixel(140)
            If Language.ContainsKey("quantitaprodotta") Then
                Cella.Text = Language("quantitaprodotta")
            Else
                Cella.Text = "quantitaprodotta"
            End If
            Riga.Cells.Add(Cella)
            'quantita' prodotta
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Pixel(80)
            SetValue = New TextBox
            SetValue.ID = "TextQuantita"
            SetValue.CssClass = "InputRedRight"
            SetValue.Width = Unit.Percentage(90)
            SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            If (Request("quantita") Is Nothing OrElse Request("quantita").Trim = "") = False Then
                SetValue.Text = Request("quantita")
            End If
            ' On change, the client recomputes the weight field from the quantity, using the
            ' product's unit weight converted by Utility.ConversionePesoProdotti. The IDs passed
            ' are ClientID_TextQuantita and ClientID_TextPeso, and the trailing 2 is passed as is.
            SetValue.Attributes.Add("onchange", "CalcoloPesoTeoricoOrdProd('" & Utility.ConversionePesoProdotti(Prodotto.UnitaMisuraPeso, Prodotto.Peso) & "','" & Me.ClientID & "_TextQuantita', '" & Me.ClientID & "_TextPeso', 2);")
            Cella.Controls.Add(SetValue)
            Riga.Cells.Add(Cella)
            ' Plants with Controllo set get a controlled-quantity label and field. Other plants
            ' get two empty cells with the same widths and style, so the row still fills the
            ' 15-column grid.
            If Impianto.Controllo Then
                'label quantita' controllata
                Cella = New TableCell
                Cella.Width = Unit.Pixel(140)
                Cella.CssClass = "BlueCell"
                If Language.ContainsKey("quantitacontrollata") Then
                    Cella.Text = Language("quantitacontrollata")
                Else
                    Cella.Text = "quantitacontrollata"
                End If
                Riga.Cells.Add(Cella)
                'quantita' controllata
                Cella = New TableCell
                Cella.Width = Unit.Pixel(80)
                SetValue = New TextBox
                SetValue.ID = "TextQuantitaControllata"
                SetValue.CssClass = "InputRedRight"
                SetValue.Width = Unit.Percentage(90)
                SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                If (Request("quantitacontrollata") Is Nothing OrElse Request("quantitacontrollata").Trim = "") = False Then
                    SetValue.Text = Request("quantitacontrollata")
                End If
                Cella.Controls.Add(SetValue)
                Riga.Cells.Add(Cella)
            Else
                '--empty cell
                Cella = New TableCell
                Cella.CssClass = "BlueCell"
                Cella.Width = Unit.Pixel(140)
                Riga.Cells.Add(Cella)
                '--empty cell
                Cella = New TableCell
                Cella.Width = Unit.Pixel(80)
                Riga.Cells.Add(Cella)
            End If
            TabPrincipale.Rows.Add(Riga)

            ' The row is created again straight away, so only the following instance is added to
            ' the table.
            Riga = New TableRow

            'riga peso
            Riga = New TableRow
            ' The weight row is always rendered so that TextPeso exists for the client-side
            ' calculation. It is hidden unless the USAPESO parameter is present, non-blank and
            ' parses as True. Boolean.Parse accepts only true or false text in any case, so a
            ' value such as 1 throws, and the whole table is skipped after logging.
            If (ListaParametri.ContainsKey("USAPESO") AndAlso (ListaParametri("USAPESO") Is Nothing OrElse ListaParametri("USAPESO").Trim = "") = False) Then
                If Boolean.Parse(ListaParametri("USAPESO").Trim) = False Then
                    Riga.Style.Add("display", "none")
                End If
            Else
                Riga.Style.Add("display", "none")
            End If
            'cella vuota
            Cella = New TableCell
            Cella.CssClass = "BoldBlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Center
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)
            'label peso
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("peso") Then
                Cella.Text = Language("peso")
            Else
                Cella.Text = "peso"
            End If
            Riga.Cells.Add(Cella)
            'peso
            Cella = New TableCell
            SetValue = New TextBox
            SetValue.ID = "TextPeso"
            SetValue.CssClass = "InputRedRight"
            SetValue.Width = Unit.Percentage(90)
            SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Dim V As Decimal = 0
            If (Request("peso") Is Nothing OrElse Request("peso").Trim = "") = False Then
                ' The request text is converted implicitly to Decimal. Text that cannot be
                ' converted throws and ends the table build through the outer handler.
                V = Request("peso")
            End If
            ' A missing weight shows as 0. Math.Round on a Decimal rounds half to even, so with
            ' two decimals 2.345 shows as 2.34.
            SetValue.Text = Math.Round(V, NumeroDecimali)
            Cella.Controls.Add(SetValue)
            Riga.Cells.Add(Cella)
            'pezzi unita' di misura 
            Cella = New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Left
            Cella.ColumnSpan = 3
            If Language.ContainsKey("punit") Then
                Cella.Text = Language("punit")
            Else
                Cella.Text = "punit"
            End If
            If Language.ContainsKey("pesoteoricosingolo") Then
                Cella.ToolTip = Language("pesoteoricosingolo")
            Else
                Cella.ToolTip = "pesoteoricosingolo"
            End If
            ' The tooltip explains that this cell shows the product's single theoretical weight.
            ' That weight is rounded to NumeroDecimaliQuantita places and always labelled Kg after
            ' conversion.
            Cella.Text &= ": " & Math.Round(Utility.ConversionePesoProdotti(Prodotto.UnitaMisuraPeso, Prodotto.Peso), NumeroDecimaliQuantita) & " Kg"
            Riga.Cells.Add(Cella)
            'empty cell
            Cella = New TableCell
            Cella.ColumnSpan = 9
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)
            TabPrincipale.Rows.Add(Riga)

            'riga dipendenti
            Riga = New TableRow
            'empty cell
            Cella = New TableCell
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)
            'label numdipendenti
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.ColumnSpan = 2
            If Language.ContainsKey("numdipendenti") Then
                Cella.Text = Language("numdipendenti")
            Else
                Cella.Text = "numdipendenti"
            End If
            Riga.Cells.Add(Cella)

            'numdipendenti
            Cella = New TableCell
            Cella.ColumnSpan = 2
            SetValue = New TextBox
            SetValue.ID = "TextNumDipendenti"
            SetValue.CssClass = "InputRedRight"
            SetValue.Width = Unit.Percentage(90)
            SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' A worker count sent back by the client wins. Otherwise the plant's NumeroOperai,
            ' rounded to two decimals, is shown.
            If (Request("numerodipendenti") Is Nothing OrElse Request("numerodipendenti").Trim = "") = False Then
                SetValue.Text = Request("numerodipendenti")
            Else
                SetValue.Text = Math.Round(Impianto.NumeroOperai, 2)
            End If
            Cella.Controls.Add(SetValue)
            Riga.Cells.Add(Cella)
            'empty cell
            Cella = New TableCell
            Riga.Cells.Add(Cella)
            'label dipendenti
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.ColumnSpan = 2
            If Language.ContainsKey("seldipendenti") Then
                Cella.Text = Language("seldipendenti")
            Else
                Cella.Text = "seldipendenti"
            End If
            Riga.Cells.Add(Cella)
            'popup dipendenti
            Cella = New TableCell
            Cella.ColumnSpan = 4
            ' The worker picker allows multiple selection and shows NOME and COGNOME joined by a
            ' space as its description.
            Dim Popup As PopUpRicerca.PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaDipendenti", "an_hr_dipendenti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Popup.CodeField = "CODICE"
            Popup.DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
            ' The plant's list of authorised workers is required. If it is Nothing, an exception
            ' keyed er_RecuperaListaDipendentiAutorizzatiImpianto_ plus the plant code stops the
            ' table build.
            Dim ListaFiltro As List(Of String) = FunzioniAnagrafiche.RecuperaListaDipendentiAutorizzatiImpianto(Impianto.Codice)
            If ListaFiltro Is Nothing Then
                Throw New Exception("er_RecuperaListaDipendentiAutorizzatiImpianto_" & Impianto.Codice)
            End If
            ' The list {A1, B2} yields CODICE IN('A1','B2') OR REPARTOPROD = ''. This means
            ' workers with an empty department are also offered, and an empty list leaves only
            ' those workers.
            Popup.Filter = "CODICE IN('" & String.Join("','", ListaFiltro.ToArray) & "') OR REPARTOPROD = ''"
            Popup.Width = Unit.Pixel(210)
            Popup.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            If (Request("dipendenti") Is Nothing OrElse Request("dipendenti").Trim = "") = False Then
                Popup.Value = Request("dipendenti")
            End If
            ' The worker picker is highlighted when the plant requires workers to be specified.
            Popup.HighLight = Impianto.SpecificaDipendenti
            Cella.Controls.Add(Popup)
            Riga.Cells.Add(Cella)
            'empty cell
            Cella = New TableCell
            Riga.Cells.Add(Cella)
            'label macchine
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("nummacchine") Then
                Cella.Text = Language("nummacchine")
            Else
                Cella.Text = "nummacchine"
            End If
            Riga.Cells.Add(Cella)

            'numero macchine
            Cella = New TableCell
            SetValue = New TextBox
            SetValue.ID = "TextNumMacchine"
            SetValue.CssClass = "InputRedRight"
            SetValue.Width = Unit.Percentage(90)
            SetValue.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            ' As with workers, a machine count sent back by the client takes precedence over the
            ' plant's NumeroMacchine.
            If (Request("numeromacchine") Is Nothing OrElse Request("numeromacchine").Trim = "") = False Then
                SetValue.Text = Request("numeromacchine")
            Else
                SetValue.Text = Impianto.NumeroMacchine
            End If
            Cella.Controls.Add(SetValue)
            Riga.Cells.Add(Cella)
            TabPrincipale.Rows.Add(Riga)

            CellPrincipale.Controls.Add(TabPrincipale)

            ' The connection is closed here on success. The Finally block closes it if an
            ' exception left it open.
            DBOrdProd.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBOrdProd.State <> ConnectionState.Closed Then DBOrdProd.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the pause list in a 725-pixel, three-column frame (20, 685 and 20 pixels) and appends
    ''' it to CellPrincipale. The frame has two spacer rows, a title row, the pause row and a
    ''' closing spacer row. Errors are logged and the frame is then not added.
    ''' </summary>
    Private Sub GeneraWindowVersamentoManuale_Tabella_Pause(ByRef DBData As OdbcConnection, ByRef CellPrincipale As TableCell, ByVal NumNuovePause As Integer, ByRef Url As String)
        Dim TabPrincipale As TableRow
        Try
            Dim Tab As New Table
            Tab.Width = Unit.Pixel(725)
            Tab.CssClass = "InTable"
            '--empty rows
            TabPrincipale = New TableRow
            Dim Cella As New TableCell
            Cella.ColumnSpan = 3
            Cella.Text = "&nbsp;"
            ' Spacer rows are added through Controls.Add and content rows through Rows.Add. Both
            ' put rows into the same table in call order, which fixes the order of the rows.
            TabPrincipale.Controls.Add(Cella)
            Tab.Controls.Add(TabPrincipale)
            TabPrincipale = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.Text = "&nbsp;"
            TabPrincipale.Controls.Add(Cella)
            Tab.Controls.Add(TabPrincipale)

            'label titolo
            TabPrincipale = New TableRow
            'empty cell
            Cella = New TableCell
            Cella.Width = Unit.Pixel(20)
            Cella.Text = "&nbsp;"
            TabPrincipale.Controls.Add(Cella)
            'label
            Cella = New TableCell
            Cella.Width = Unit.Pixel(685)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("elencopause") Then
                Cella.Text = Language.Item("elencopause")
            Else
                Cella.Text = "elencopause"
            End If
            TabPrincipale.Controls.Add(Cella)
            'empty cell
            Cella = New TableCell
            Cella.Width = Unit.Pixel(20)
            Cella.Text = "&nbsp;"
            TabPrincipale.Controls.Add(Cella)
            Tab.Rows.Add(TabPrincipale)

            'pause
            TabPrincipale = New TableRow
            'empty cell
            Cella = New TableCell
            Cella.Width = Unit.Pixel(20)
            Cella.Text = "&nbsp;"
            TabPrincipale.Controls.Add(Cella)
            'tabella pause
            Cella = New TableCell
            Cella.Width = Unit.Pixel(685)
            ' The pause detail is built by GeneraWindowVersamentoManuale_Tabella_Pause_Dati into
            ' the middle 685-pixel cell. DBData, the number of new pauses and Url are passed
            ' straight through, and Url is passed ByRef to that method.
            GeneraWindowVersamentoManuale_Tabella_Pause_Dati(DBData, Cella, NumNuovePause, Url)
            TabPrincipale.Controls.Add(Cella)
            'empty cell
            Cella = New TableCell
            Cella.Width = Unit.Pixel(20)
            Cella.Text = "&nbsp;"
            TabPrincipale.Controls.Add(Cella)
            Tab.Rows.Add(TabPrincipale)

            '--empty rows
            TabPrincipale = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.Text = "&nbsp;"
            TabPrincipale.Controls.Add(Cella)
            Tab.Controls.Add(TabPrincipale)

            ' The frame is added only after all rows are built, so an exception part way through
            ' leaves CellPrincipale without a partial table.
            CellPrincipale.Controls.Add(Tab)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
