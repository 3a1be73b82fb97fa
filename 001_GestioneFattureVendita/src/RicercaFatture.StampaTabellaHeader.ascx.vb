' Builds the header of the invoice search grid as a Web Forms table with two rows. The first row
' holds localized column titles, with sort controls on the main columns and icon cells for the
' status columns. The second row holds the search fields: text boxes, date pickers, lookup popups
' and filter dropdowns, each prefilled from the matching find request value. Which columns exist,
' and how wide they are, depends on the sezione request value, the authorized document types, the
' scadenziari module list, the VISUALIZZACLIEFAT parameter and ModVisualizza. Each condition adds
' a cell to both rows, so every filter stays under its heading. Any exception is logged and
' Nothing is returned.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TipiDocumenti
Imports EqtDocumenti
Imports QueryExecute
Imports System.Linq
Imports System.Web

Partial Public Class RicercaFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Both rows are built through the single tr variable, with cells added left to right. The
    ''' heading row goes into the table before tr is replaced by the search row, so every search
    ''' cell takes the position of the heading added in the same place.
    ''' </summary>
    Private Function StampaTabella_Header() As Table
        Try
            ' This stays empty unless the authorized-only function is on and the login has a
            ' linked element. Later it is spliced into the customer popups' IN clause by turning
            ' each comma into ',' so a value like C1,C2 becomes 'C1','C2' between the outer
            ' quotes.
            Dim F_CodiceElemento As String = ""

            ' Appending an empty string turns Nothing into text before Trim. Any value other than
            ' True or False makes Boolean.Parse throw, which ends in the Catch and gives a Nothing
            ' result for the whole header.
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni.Item("VISUALIZZASOLOAUTORIZZATI") & "").Trim()) = True Then
                If Login.ElementoCollegato <> "" Then
                    F_CodiceElemento = FunzioniElementi.RecuperaElementiAutorizzati(Login.ElementoCollegato)
                End If
            End If

            Dim Tabella_DropInvioMail As String = ""
            If (ListaTipiDocAutorizzati.IndexOf("FATTURAVENDITA") <> -1) Then
                Tabella_DropInvioMail = ClientID & "_DropInvioMail"
            End If

            ' The cell widths set below are percentages of this full-width table, with padding and
            ' spacing at zero.
            Dim risultato As New Table

            risultato.Width = Unit.Percentage(100)
            risultato.CellPadding = 0
            risultato.CellSpacing = 0
            risultato.CssClass = "TableGenerica"

            Dim hc As TableHeaderCell

            Dim tr As New TableRow
            tr.CssClass = "HeaderRow"

            'numero fattura vendita
            hc = New TableHeaderCell
            ' This untitled 2% cell at the left edge is paired with the empty first cell of the
            ' search row.
            hc.Width = Unit.Percentage(2.0)
            tr.Cells.Add(hc)

            hc = New TableHeaderCell
            hc.Width = Unit.Percentage(6.0)
            hc.VerticalAlign = VerticalAlign.Middle
            Dim Button_Label As New Label
            Button_Label.CssClass = "LabelBlueBold"
            ' When Language lacks the key, the key itself is shown as the title. The trailing
            ' non-breaking space keeps the label apart from the control added after it.
            If Language.ContainsKey("nfattura") Then
                Button_Label.Text = Language.Item("nfattura")
            Else
                Button_Label.Text = "nfattura"
            End If
            Button_Label.Text &= "&nbsp;"
            hc.Controls.Add(Button_Label)
            ' The column key passed here is the name the control returned for this heading is
            ' built with. Every sortable heading passes its own key in the same way.
            hc.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("NUMEROFATTURA"))
            tr.Cells.Add(hc)

            hc = New TableHeaderCell
            hc.Width = Unit.Percentage(10.0)
            hc.VerticalAlign = VerticalAlign.Middle
            Button_Label = New Label
            Button_Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("causale") Then
                Button_Label.Text = Language.Item("causale")
            Else
                Button_Label.Text = "causale"
            End If
            Button_Label.Text &= "&nbsp;"
            hc.Controls.Add(Button_Label)
            hc.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("CAUSALE"))
            tr.Cells.Add(hc)

            'datafattura
            hc = New TableHeaderCell
            hc.Width = Unit.Percentage(10.0)
            hc.VerticalAlign = VerticalAlign.Middle
            Button_Label = New Label
            Button_Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("datafattura") Then
                Button_Label.Text = Language.Item("datafattura")
            Else
                Button_Label.Text = "datafattura"
            End If
            Button_Label.Text &= "&nbsp;"
            hc.Controls.Add(Button_Label)
            hc.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("DATAFATTURA"))
            tr.Cells.Add(hc)


            hc = New TableHeaderCell
            ' The customer name column gives up width to the optional columns. Outside prefatture,
            ' with FATTURAVENDITA authorized and SCADENZIARIOCLIENTI on, it is 22 - 2 - 4 = 16%.
            ' The 2 pays for the mail column and the 4 pays for the S and P columns. With
            ' VISUALIZZACLIEFAT also on, it becomes 16 - 5 = 11%. Outside prefatture, the widths
            ' then add to 100% in every combination.
            Dim Intestatario As Integer = 22
            Dim ClieFattureSped As Integer = 14
            ' The mail and S/P columns are shown only outside prefatture, so their widths are
            ' subtracted only there.
            If (Request.Item("sezione") & "").Trim() <> "prefatture" Then
                If (ListaTipiDocAutorizzati.IndexOf("FATTURAVENDITA") <> -1) Then
                    Intestatario -= 2
                End If
                If ListaModuliScadenziari.ContainsKey("SCADENZIARIOCLIENTI") AndAlso Boolean.Parse(ListaModuliScadenziari.Item("SCADENZIARIOCLIENTI")) Then
                    Intestatario -= 4
                End If
            End If

            ' The billing customer column is 11% wide. Its width comes from 5 taken from the
            ' customer name column and 3 each from the shipping customer and shipping address
            ' columns, which drop from 14% to 11%.
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri.Item("VISUALIZZACLIEFAT")) Then
                Intestatario -= 5
                ClieFattureSped = 11
            End If

            hc.Width = Unit.Percentage(Intestatario)
            hc.VerticalAlign = VerticalAlign.Middle
            Button_Label = New Label
            Button_Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("intestatario") Then
                Button_Label.Text = Language.Item("intestatario") & "&nbsp;"
            Else
                Button_Label.Text = "intestatario&nbsp;"
            End If
            hc.Controls.Add(Button_Label)
            hc.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("INTESTATARIO"))
            tr.Cells.Add(hc)

            ' This is the same test as the width adjustment above, so the billing column appears
            ' exactly when the space for it has been freed.
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri.Item("VISUALIZZACLIEFAT")) Then
                hc = New TableHeaderCell
                hc.Width = Unit.Percentage(ClieFattureSped)
                hc.VerticalAlign = VerticalAlign.Middle
                Button_Label = New Label
                Button_Label.CssClass = "LabelBlueBold"
                If Language.ContainsKey("clientefatt") Then
                    Button_Label.Text = Language.Item("clientefatt") & "&nbsp;"
                Else
                    Button_Label.Text = "clientefatt&nbsp;"
                End If
                hc.Controls.Add(Button_Label)
                hc.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("CLIENTEFATTURAZIONE"))
                tr.Cells.Add(hc)
            End If

            hc = New TableHeaderCell
            ' The shipping customer and shipping address headings both use ClieFattureSped, so
            ' they shrink together.
            hc.Width = Unit.Percentage(ClieFattureSped)
            hc.VerticalAlign = VerticalAlign.Middle
            Button_Label = New Label
            Button_Label.CssClass = "LabelBlueBold"
            If Language.ContainsKey("clientesped") Then
                Button_Label.Text = Language.Item("clientesped") & "&nbsp;"
            Else
                Button_Label.Text = "clientesped&nbsp;"
            End If
            hc.Controls.Add(Button_Label)
            hc.Controls.Add(StampaTabella_HerderRow_ButtonOrdinamento("RIFCLIESPED"))
            tr.Cells.Add(hc)


            hc = New TableHeaderCell
            hc.Width = Unit.Percentage(ClieFattureSped)
            hc.VerticalAlign = VerticalAlign.Middle
            Button_Label = New Label
            Button_Label.CssClass = "LabelBlueBold"
            ' This heading has no sort control, so the address can be filtered through its text
            ' box but not sorted.
            If Language.ContainsKey("indirizzosped") Then
                Button_Label.Text = Language.Item("indirizzosped") & "&nbsp;"
            Else
                Button_Label.Text = "indirizzosped&nbsp;"
            End If
            hc.Controls.Add(Button_Label)
            tr.Cells.Add(hc)

            'totale imponibile
            hc = New TableHeaderCell
            ' Unlike the other headings, the two totals titles are read from Language with no
            ' literal fallback. No filter is placed under them.
            hc.Width = Unit.Percentage(8.0)
            hc.VerticalAlign = VerticalAlign.Middle
            hc.Text = Language.Item("totaleimp")
            hc.ToolTip = Language.Item("totaleimponibile")
            tr.Cells.Add(hc)

            hc = New TableHeaderCell
            hc.Width = Unit.Percentage(8.0)
            hc.Text = Language.Item("totale")
            tr.Cells.Add(hc)

            ' Outside the prefatture section the status columns follow. Inside it, a single blank
            ' 2% cell takes their place, as in the search row.
            If (Request.Item("sezione") & "").Trim() <> "prefatture" Then


                If ListaModuliScadenziari.ContainsKey("SCADENZIARIOCLIENTI") AndAlso Boolean.Parse(ListaModuliScadenziari.Item("SCADENZIARIOCLIENTI")) Then
                    hc = New TableHeaderCell
                    ' S and P are literal letters, and their tooltips are the only explanation
                    ' shown to the user. Both cells exist only with the SCADENZIARIOCLIENTI module
                    ' on.
                    hc.Width = Unit.Percentage(2.0)
                    hc.VerticalAlign = VerticalAlign.Middle
                    hc.HorizontalAlign = HorizontalAlign.Center
                    hc.Text = "S"
                    hc.ToolTip = "Emissione scadenze"
                    tr.Cells.Add(hc)

                    hc = New TableHeaderCell
                    hc.Width = Unit.Percentage(2.0)
                    hc.VerticalAlign = VerticalAlign.Middle
                    hc.HorizontalAlign = HorizontalAlign.Center
                    hc.Text = "P"
                    hc.ToolTip = "Pagamento"
                    tr.Cells.Add(hc)
                End If

                hc = New TableHeaderCell
                hc.Width = Unit.Percentage(2.0)
                hc.VerticalAlign = VerticalAlign.Middle
                hc.HorizontalAlign = HorizontalAlign.Center

                ' The icon is an empty DIV styled by the ButtonFolder class, and the tooltip is
                ' set on the surrounding cell.
                Dim ButtonFolder As New HtmlGenericControl("DIV")
                ButtonFolder.Attributes.Add("class", "ButtonFolder")
                hc.Controls.Add(ButtonFolder)
                If Language.ContainsKey("statoarchiviodoc") Then
                    hc.ToolTip = Language.Item("statoarchiviodoc")
                Else
                    hc.ToolTip = "statoarchiviodoc"
                End If
                tr.Cells.Add(hc)

                'colonna invio email
                If (ListaTipiDocAutorizzati.IndexOf("FATTURAVENDITA") <> -1) Then
                    ' The mail status column appears only when FATTURAVENDITA is among the
                    ' authorized document types. The same test gives its filter dropdown in the
                    ' search row.
                    hc = New TableHeaderCell
                    hc.Width = Unit.Percentage(2.0)
                    hc.VerticalAlign = VerticalAlign.Middle
                    hc.HorizontalAlign = HorizontalAlign.Center
                    Dim ButtonMail As New HtmlGenericControl("DIV")
                    ButtonMail.Attributes.Add("class", "ButtonMail")
                    hc.Controls.Add(ButtonMail)
                    If Language.ContainsKey("statoinviodoc") Then
                        hc.ToolTip = Language.Item("statoinviodoc")
                    Else
                        hc.ToolTip = "statoinviodoc"
                    End If
                    tr.Cells.Add(hc)
                End If

                'colonna elettronica
                hc = New TableHeaderCell
                hc.Width = Unit.Percentage(2.0)
                hc.VerticalAlign = VerticalAlign.Middle
                hc.HorizontalAlign = HorizontalAlign.Center

                Dim ButtonStatoEle As New HtmlGenericControl("DIV")


                ' When ModVisualizza is empty, normale or fatturazioneelettronica, the cell shows
                ' the electronic invoicing icon. When it is contabilita, the cell shows the
                ' accounting icon. Any other value leaves the cell empty but still adds it, so the
                ' columns stay aligned with the search row, which follows the same three-way test.
                If (ModVisualizza & "").Trim = "" OrElse (ModVisualizza & "").Trim = "normale" OrElse (ModVisualizza & "").Trim = "fatturazioneelettronica" Then
                    ButtonStatoEle.Attributes.Add("class", "ButtonFEBlack")
                    hc.Controls.Add(ButtonStatoEle)

                    If Language.ContainsKey("statofattele") Then
                        hc.ToolTip = Language.Item("statofattele")
                    Else
                        hc.ToolTip = "statofattele"
                    End If

                ElseIf (ModVisualizza & "").Trim = "contabilita" Then
                    ButtonStatoEle.Attributes.Add("class", "ButtonCoinsDisable")
                    hc.Controls.Add(ButtonStatoEle)

                    If Language.ContainsKey("statocont") Then
                        hc.ToolTip = Language.Item("statocont")
                    Else
                        hc.ToolTip = "statocont"
                    End If
                End If

                tr.Cells.Add(hc)
            Else
                ' This single blank cell stands in for all the status columns in the prefatture
                ' section.
                hc = New TableHeaderCell
                hc.Width = Unit.Percentage(2.0)
                hc.Text = ""
                tr.Cells.Add(hc)

                risultato.Rows.Add(tr)
            End If

            hc = New TableHeaderCell
            ' This trailing 2% cell sits above the cell that holds the search button.
            hc.Width = Unit.Percentage(2.0)
            hc.Text = ""
            tr.Cells.Add(hc)


            'SEARCH
            risultato.Rows.Add(tr)

            ' The search row repeats the heading order: one cell per heading, with blanks where no
            ' filter exists.
            tr = New TableRow
            tr.CssClass = "TrSearch"


            'numero fattura vendita
            Dim td As New TableCell
            ' This is the empty cell under the untitled leading heading.
            tr.Cells.Add(td)

            td = New TableCell
            td.VerticalAlign = VerticalAlign.Top

            Dim Dettaglio_TextBox As New TextBox
            Dettaglio_TextBox.Width = Unit.Percentage(96)
            ' The field is refilled from findnumerofattura, so the previous search stays visible
            ' after the table is rebuilt.
            Dettaglio_TextBox.Text = Request.Item("findnumerofattura")
            Dettaglio_TextBox.CssClass = "FieldSearch"
            Dettaglio_TextBox.ID = "SEARCHNUMEROFATTURA"
            td.Controls.Add(Dettaglio_TextBox)
            tr.Cells.Add(td)

            td = New TableCell
            td.VerticalAlign = VerticalAlign.Top


            ' The causale lookup draws from an_causaliven. Its filter limits it to the login's
            ' company and an empty STATO, it is ordered by DESCRIZIONE, and it autocompletes from
            ' the first typed character. Its suggestion list is capped by
            ' NumeroRigheAutocompletamento, like the other popups.
            Dim Casuale_PopUp As New PopUpRicerca.PopupRicerca(Login, "SEARCHCAUSALE", "an_causaliven", Request.Item("container2") & "", Login.DBAziendaString, Application, Request.Item("container3") & "", False, Nothing)
            Casuale_PopUp.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            Casuale_PopUp.DescriptionField = "DESCRIZIONE"
            Casuale_PopUp.Filter = "DITTA='" & Login.Azienda & "' AND STATO =''"
            Casuale_PopUp.orderBy = "DESCRIZIONE"
            Casuale_PopUp.Width = Unit.Percentage(98)
            Casuale_PopUp.NumeroMinimoCaratteriXAutocompletamentoValue = 1

            Casuale_PopUp.SelectionMode = CType(2, PopUpRicerca.PopupRicerca.SelectionType)
            Casuale_PopUp.Value = Request.Item("findcausale")

            td.Controls.Add(Casuale_PopUp)

            tr.Cells.Add(td)


            td = New TableCell
            td.VerticalAlign = VerticalAlign.Top
            Button_Label = New Label
            Button_Label.CssClass = "labelblue"
            Button_Label.Width = Unit.Percentage(15)
            ' Each Da/a label takes 15% and each date picker 85%, so every pair fills one line of
            ' the cell and the two dates stack vertically.
            Button_Label.Text = "<font size=-4>Da</font>"
            td.Controls.Add(Button_Label)

            Dim DataInizioCreazione As New SelezionaData.SelezionaData(Login, "SEARCHDATACREAZIONEINIZIO", Request.Item("container3") & "", False)
            DataInizioCreazione.Width = Unit.Percentage(85)
            ' When the request value is absent, the empty string from the concatenation is passed
            ' to Parse instead of Nothing.
            DataInizioCreazione.Parse((Request.Item("finddatacreazioneinizio") & ""))
            td.Controls.Add(DataInizioCreazione)

            Button_Label = New Label
            Button_Label.Width = Unit.Percentage(15)
            Button_Label.CssClass = "labelblue"
            Button_Label.Text = "<font size=-4>a&nbsp;</font>"
            td.Controls.Add(Button_Label)

            Dim DataFineCreazione As New SelezionaData.SelezionaData(Login, "SEARCHDATACREAZIONEFINE", Request.Item("container3") & "", False)
            DataFineCreazione.Width = Unit.Percentage(85)
            DataFineCreazione.Parse((Request.Item("finddatacreazionefine") & ""))

            td.Controls.Add(DataFineCreazione)
            tr.Cells.Add(td)


            'intestatario fattura vendita
            td = New TableCell
            ' The customer lookup reads vl_enti_indi and shows RAGIONE. Its starting value comes
            ' from findclieint.
            td.VerticalAlign = VerticalAlign.Top
            Dim CLIENTE_PopUp As New PopUpRicerca.PopupRicerca(Login, "RicercaClieInt", "vl_enti_indi", Request.Item("container2") & "", Login.DBAziendaString, Application, Request.Item("container3") & "", False, Nothing)
            CLIENTE_PopUp.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            CLIENTE_PopUp.WidthWindow = 900
            CLIENTE_PopUp.Width = Unit.Percentage(98)
            CLIENTE_PopUp.DescriptionField = "RAGIONE"
            CLIENTE_PopUp.Value = (Request.Item("findclieint") & "")
            CLIENTE_PopUp.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]

            ' There are three outcomes. With authorized-only on and codes C1,C2, the filter asks
            ' for CODICE IN('C1','C2'). With the function on but no linked element, it asks for an
            ' empty code and the popup is disabled. With the function off, every client and agent
            ' of the company whose STATO is not A is allowed. F_CodiceElemento is non-empty only
            ' on the first path.
            If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni.Item("VISUALIZZASOLOAUTORIZZATI") & "").Trim()) = True Then
                If Login.ElementoCollegato <> "" Then
                    CLIENTE_PopUp.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE IN('" & F_CodiceElemento.Replace(",", "','") & "') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
                Else
                    CLIENTE_PopUp.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE='' AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
                    CLIENTE_PopUp.Enable = False
                End If
            Else
                CLIENTE_PopUp.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
            End If
            ' Every branch above ends with this same clause appended, so it always takes part in
            ' the filter.
            CLIENTE_PopUp.Filter &= " AND CODICE=ELEMENTO"
            td.Controls.Add(CLIENTE_PopUp)
            tr.Cells.Add(td)


            'clientefatturazione
            If ListaParametri.ContainsKey("VISUALIZZACLIEFAT") AndAlso Boolean.Parse(ListaParametri.Item("VISUALIZZACLIEFAT")) Then
                ' This cell exists only under the same VISUALIZZACLIEFAT test as its heading, so
                ' the column count matches.
                td = New TableCell
                td.VerticalAlign = VerticalAlign.Top
                Dim CLIEFATT_PopUp As New PopUpRicerca.PopupRicerca(Login, "RicercaClieFatt", "vl_enti_indi", Request.Item("container2") & "", Login.DBAziendaString, Application, Request.Item("container3") & "", False, Nothing)
                CLIEFATT_PopUp.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                CLIEFATT_PopUp.WidthWindow = 900
                CLIEFATT_PopUp.Width = Unit.Percentage(98)
                CLIEFATT_PopUp.DescriptionField = "RAGIONE"
                ' This first filter is always overwritten by one of the branches below. Those
                ' branches give the billing popup the same authorization rules as the customer
                ' popup, and it ends with the same CODICE=ELEMENTO clause.
                CLIEFATT_PopUp.Filter = "CODICE=ELEMENTO"
                CLIEFATT_PopUp.Value = (Request.Item("findcliefatt") & "")
                CLIEFATT_PopUp.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]

                If ListaFunzioni.ContainsKey("VISUALIZZASOLOAUTORIZZATI") AndAlso Boolean.Parse((ListaFunzioni.Item("VISUALIZZASOLOAUTORIZZATI") & "").Trim()) = True Then
                    If Login.ElementoCollegato <> "" Then
                        CLIEFATT_PopUp.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE IN('" & F_CodiceElemento.Replace(",", "','") & "') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
                    Else
                        CLIEFATT_PopUp.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND  CODICE='' AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
                        CLIEFATT_PopUp.Enable = False
                    End If
                Else
                    CLIEFATT_PopUp.Filter = " (TIPO='CLIENTE' OR TIPO='AGENTE') AND STATO <> 'A' AND DITTA='" & Login.Azienda & "'"
                End If
                CLIEFATT_PopUp.Filter &= " AND CODICE=ELEMENTO"
                td.Controls.Add(CLIEFATT_PopUp)
                tr.Cells.Add(td)
            End If

            'clienteconsegna
            td = New TableCell
            ' The shipping customer lookup uses the same source and display field as the other
            ' customer popups. Its value comes from findcliesped.
            td.VerticalAlign = VerticalAlign.Top
            Dim CLIESPED_PopUp As New PopUpRicerca.PopupRicerca(Login, "RicercaClieSped", "vl_enti_indi", Request.Item("container2") & "", Login.DBAziendaString, Application, Request.Item("container3") & "", False, Nothing)
            CLIESPED_PopUp.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            CLIESPED_PopUp.WidthWindow = 900
            CLIESPED_PopUp.Width = Unit.Percentage(98)
            CLIESPED_PopUp.DescriptionField = "RAGIONE"
            CLIESPED_PopUp.Value = (Request.Item("findcliesped") & "")
            CLIESPED_PopUp.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            td.Controls.Add(CLIESPED_PopUp)
            tr.Cells.Add(td)


            'INDIRIZZO SPEDIZIONI
            td = New TableCell
            ' The address box is prefilled from findindirizzospedizione. The later CssClass and
            ' Text assignments set the same kind of values again, so the last ones, FieldSearch
            ' and the request text, are what render.
            td.VerticalAlign = VerticalAlign.Top

            Dim IndirizzoSpedizione_TextBox As New TextBox
            IndirizzoSpedizione_TextBox.CssClass = "InputPage"
            IndirizzoSpedizione_TextBox.Width = Unit.Percentage(96)
            IndirizzoSpedizione_TextBox.Text = Request.Item("findindirizzospedizione")
            IndirizzoSpedizione_TextBox.CssClass = "FieldSearch"
            IndirizzoSpedizione_TextBox.ID = "SEARCHINDIRIZZOSPED"

            If (Request.Item("findindirizzospedizione") & "").Trim <> "" Then
                IndirizzoSpedizione_TextBox.Text = Request.Item("findindirizzospedizione")
            End If
            td.Controls.Add(IndirizzoSpedizione_TextBox)
            tr.Cells.Add(td)

            'totale imponibile
            td = New TableCell
            ' The two totals columns get non-breaking-space placeholders, so the cells keep their
            ' height and the later cells stay aligned.
            td.Text = "&nbsp;"
            tr.Cells.Add(td)

            td = New TableCell
            td.Text = "&nbsp;"
            tr.Cells.Add(td)


            ' The query string carries app and page from the current request plus
            ' azione=showtable. For example, it reads app=X&page=Y&azione=showtable before it is
            ' passed to GeneraUrl and embedded in the script below.
            Dim HREF As String = "app=" & Request.Item("app")
            HREF &= "&page=" & Request.Item("page")
            HREF &= "&azione=showtable"

            GeneraUrl(HREF, True, True, False, False, True)
            ' One script is shared by every filter dropdown and the search button. It posts the
            ' showtable action into the container named by container1; the URL sits as it is in the
            ' single-quoted literal, where its GeneraUrl fragments run. Text boxes and pickers have no
            ' handler, so their values apply only through the search button.
            Dim AjaxScript As String = "AjaxExecute('" & HREF & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1") & "") & "','POST');"
            ' The dropdowns below follow the same sezione, module, document-type and ModVisualizza
            ' tests as the status headings, cell for cell.
            If (Request.Item("sezione") & "").Trim() <> "prefatture" Then
                If ListaModuliScadenziari.ContainsKey("SCADENZIARIOCLIENTI") AndAlso Boolean.Parse(ListaModuliScadenziari.Item("SCADENZIARIOCLIENTI")) Then
                    'StatoPagamento 
                    td = New TableCell
                    td.VerticalAlign = VerticalAlign.Top
                    td.HorizontalAlign = HorizontalAlign.Center
                    Dim DropStatoPagamento As New DropDownList
                    DropStatoPagamento.Width = Unit.Percentage(90)
                    DropStatoPagamento.CssClass = "FieldSearch"
                    DropStatoPagamento.ID = "DropStatoPagamento"

                    ' Each dropdown starts with an empty item meaning no filter. A previous choice
                    ' is restored only when its request value is not blank, so a blank request
                    ' leaves the empty item selected.
                    DropStatoPagamento.Items.Add(New ListItem("", ""))
                    DropStatoPagamento.Items.Add(New ListItem("V", "I"))
                    DropStatoPagamento.Items.Add(New ListItem("X", "N"))
                    If (Request.Item("findstatopagamento") & "").Trim <> "" Then
                        DropStatoPagamento.SelectedValue = (Request.Item("findstatopagamento") & "")
                    End If
                    DropStatoPagamento.Attributes.Add("OnChange", AjaxScript)

                    td.Controls.Add(DropStatoPagamento)
                    tr.Cells.Add(td)

                    'EsitoPagamento filtro per coloro cha hanno lo stato  di pagamento=P
                    td = New TableCell
                    ' Here the symbols V, P and X are also the values sent. This filter sits under
                    ' the P heading.
                    td.VerticalAlign = VerticalAlign.Top
                    td.HorizontalAlign = HorizontalAlign.Center
                    Dim DropEsitoPagamento As New DropDownList
                    DropEsitoPagamento.Width = Unit.Percentage(90)
                    DropEsitoPagamento.CssClass = "FieldSearch"
                    DropEsitoPagamento.ID = "DropEsitoPagamento"

                    DropEsitoPagamento.Items.Add(New ListItem("", ""))
                    DropEsitoPagamento.Items.Add(New ListItem("V", "V"))
                    DropEsitoPagamento.Items.Add(New ListItem("P", "P"))
                    DropEsitoPagamento.Items.Add(New ListItem("X", "X"))
                    If (Request.Item("findesitopagamento") & "").Trim <> "" Then
                        DropEsitoPagamento.SelectedValue = (Request.Item("findesitopagamento") & "")
                    End If
                    DropEsitoPagamento.Attributes.Add("OnChange", AjaxScript)

                    td.Controls.Add(DropEsitoPagamento)
                    tr.Cells.Add(td)
                End If

                td = New TableCell
                td.VerticalAlign = VerticalAlign.Top
                td.HorizontalAlign = HorizontalAlign.Center
                Dim DropDocArchiviato As New DropDownList
                DropDocArchiviato.Width = Unit.Percentage(90)
                DropDocArchiviato.CssClass = "FieldSearch"
                DropDocArchiviato.ID = "DropDocArchiviato"
                DropDocArchiviato.Width = Unit.Percentage(95)

                DropDocArchiviato.Items.Add(New ListItem("", ""))
                ' The archived filter sends the strings true and false, not symbols.
                DropDocArchiviato.Items.Add(New ListItem("V", "true"))
                DropDocArchiviato.Items.Add(New ListItem("X", "false"))
                If (Request.Item("finddocarchiviato") & "").Trim <> "" Then
                    DropDocArchiviato.SelectedValue = (Request.Item("finddocarchiviato") & "")
                End If
                DropDocArchiviato.Attributes.Add("OnChange", AjaxScript)

                td.Controls.Add(DropDocArchiviato)
                tr.Cells.Add(td)

                If (ListaTipiDocAutorizzati.IndexOf("FATTURAVENDITA") <> -1) Then

                    td = New TableCell
                    td.VerticalAlign = VerticalAlign.Top
                    td.HorizontalAlign = HorizontalAlign.Center
                    Dim DropInvioMail As New DropDownList
                    DropInvioMail.Width = Unit.Percentage(90)
                    DropInvioMail.CssClass = "FieldSearch"
                    DropInvioMail.ID = "DropInvioMail"
                    DropInvioMail.Width = Unit.Percentage(95)

                    DropInvioMail.Items.Add(New ListItem("", ""))
                    DropInvioMail.Items.Add(New ListItem("V", "I"))
                    DropInvioMail.Items.Add(New ListItem("[]", "T"))
                    DropInvioMail.Items.Add(New ListItem("X", "N"))
                    If (Request.Item("findinviomail") & "").Trim <> "" Then
                        DropInvioMail.SelectedValue = (Request.Item("findinviomail") & "")
                    End If
                    DropInvioMail.Attributes.Add("OnChange", AjaxScript)

                    td.Controls.Add(DropInvioMail)
                    tr.Cells.Add(td)
                End If

                td = New TableCell
                td.VerticalAlign = VerticalAlign.Top
                td.HorizontalAlign = HorizontalAlign.Center
                ' This is the same three-way test on ModVisualizza as in the heading row. Any
                ' other value adds an empty cell.
                If (ModVisualizza & "").Trim = "" OrElse (ModVisualizza & "").Trim = "normale" OrElse (ModVisualizza & "").Trim = "fatturazioneelettronica" Then
                    Dim DropFattEle As New DropDownList
                    DropFattEle.Width = Unit.Percentage(90)
                    DropFattEle.CssClass = "FieldSearch"
                    DropFattEle.ID = "DropStatoFattEle"


                    ' Each status item takes its text from Language when the key exists, and
                    ' otherwise shows the key.
                    DropFattEle.Items.Add(New ListItem("", ""))
                    Dim I As New ListItem()
                    If Language.ContainsKey("nessuno") Then
                        I.Text = Language("nessuno")
                    Else
                        I.Text = "nessuno"
                    End If
                    ' Assigning an enum member to the string Value stores its underlying number as
                    ' text. findstatofattele must therefore hold that number, not the member name,
                    ' to restore the selection.
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.Nessuno
                    DropFattEle.Items.Add(I)
                    I = New ListItem()
                    If Language.ContainsKey("incoda") Then
                        I.Text = Language("incoda")
                    Else
                        I.Text = "incoda"
                    End If
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.InCoda
                    DropFattEle.Items.Add(I)
                    I = New ListItem()
                    If Language.ContainsKey("intransitoversosdi") Then
                        I.Text = Language("intransitoversosdi")
                    Else
                        I.Text = "intransitoversosdi"
                    End If
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.InTransitoVersoSDI
                    DropFattEle.Items.Add(I)
                    I = New ListItem()
                    If Language.ContainsKey("inviato") Then
                        I.Text = Language("inviato")
                    Else
                        I.Text = "inviato"
                    End If
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.Inviato
                    DropFattEle.Items.Add(I)
                    I = New ListItem()
                    If Language.ContainsKey("inviatosdi") Then
                        I.Text = Language("inviatosdi")
                    Else
                        I.Text = "inviatosdi"
                    End If
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.InviatoSdi
                    DropFattEle.Items.Add(I)
                    I = New ListItem()
                    If Language.ContainsKey("anomalia") Then
                        I.Text = Language("anomalia")
                    Else
                        I.Text = "anomalia"
                    End If
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.Anomalia
                    DropFattEle.Items.Add(I)
                    I = New ListItem()
                    If Language.ContainsKey("scartata") Then
                        I.Text = Language("scartata")
                    Else
                        I.Text = "scartata"
                    End If
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.Scartata
                    DropFattEle.Items.Add(I)
                    I = New ListItem()
                    If Language.ContainsKey("confermata") Then
                        I.Text = Language("confermata")
                    Else
                        I.Text = "confermata"
                    End If
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.Confermata
                    DropFattEle.Items.Add(I)
                    I = New ListItem()
                    If Language.ContainsKey("esclusa") Then
                        I.Text = Language("esclusa")
                    Else
                        I.Text = "esclusa"
                    End If
                    I.Value = FunzioniFattureVendita.StatoFatturazioneElettronica.Esclusa
                    DropFattEle.Items.Add(I)

                    If (Request.Item("findstatofattele") & "").Trim <> "" Then
                        DropFattEle.SelectedValue = (Request.Item("findstatofattele") & "")
                    End If
                    DropFattEle.Attributes.Add("OnChange", AjaxScript)

                    td.Controls.Add(DropFattEle)
                ElseIf (ModVisualizza & "").Trim() = "contabilita" Then
                    Dim DropStatoCont As New DropDownList
                    DropStatoCont.Width = Unit.Percentage(90)
                    DropStatoCont.CssClass = "FieldSearch"
                    DropStatoCont.ID = "DropStatoCont"

                    ' Accounting status uses the fixed values 0 for not posted and 1 for posted.
                    DropStatoCont.Items.Add(New ListItem("", ""))

                    Dim I As New ListItem()
                    If Language.ContainsKey("noncontabilizzata") Then
                        I.Text = Language("noncontabilizzata")
                    Else
                        I.Text = "noncontabilizzata"
                    End If
                    I.Value = "0"
                    DropStatoCont.Items.Add(I)

                    I = New ListItem()
                    If Language.ContainsKey("contabilizzata") Then
                        I.Text = Language("contabilizzata")
                    Else
                        I.Text = "contabilizzata"
                    End If
                    I.Value = "1"
                    DropStatoCont.Items.Add(I)

                    If (Request.Item("findstatocont") & "").Trim <> "" Then
                        DropStatoCont.SelectedValue = (Request.Item("findstatocont") & "")
                    End If
                    DropStatoCont.Attributes.Add("OnChange", AjaxScript)

                    td.Controls.Add(DropStatoCont)
                End If
                tr.Cells.Add(td)
            Else
                ' In prefatture, one empty cell matches the single blank heading cell.
                td = New TableCell
                tr.Cells.Add(td)
            End If

            td = New TableCell
            ' The search button cell is right-aligned under the trailing 2% heading.
            td.VerticalAlign = VerticalAlign.Top
            td.HorizontalAlign = HorizontalAlign.Right
            Dim Button_Search As New HtmlControls.HtmlInputButton
            Button_Search.ID = "ButtonCerca"
            Button_Search.Attributes.Add("Class", "ButtonSearch")
            If Language.ContainsKey("search") Then
                Button_Search.Attributes.Add("Title", Language.Item("search"))
            Else
                Button_Search.Attributes.Add("Title", "search")
            End If
            ' Clicking the button runs the same AjaxScript as the dropdowns.
            Button_Search.Attributes.Add("OnClick", AjaxScript)
            td.Controls.Add(Button_Search)

            tr.Cells.Add(td)

            ' The search row is added last, so the table always has the heading row above the
            ' search row.
            risultato.Rows.Add(tr)

            Return risultato
        Catch ex As Exception
            ' The error is logged with the current user. Callers must expect Nothing, not a
            ' partial table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
