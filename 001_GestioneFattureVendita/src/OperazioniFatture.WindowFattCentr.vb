' Builds the selection windows for centralized and mass invoicing as ASP.NET server tables, and
' checks the parameters the centralized window sends back. GeneraWindowFattCentr_Tabella
' repopulates every filter control from the current request. It also builds one query-string
' fragment whose client-side pieces are evaluated in the browser, and the radio button, the
' drop-down and the confirm button all post it through AjaxExecute into container2.
' ControllaDatiFattCentr re-reads the same parameters and returns an empty string or a message
' key. GeneraWindowFattDiMassa adds its window, keyboard managers and the Container4/Container5
' DIVs to this control. Every method logs exceptions through Utility.LogRecord instead of
' rethrowing them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports ControlliGrafici.KeyboardManager
Imports PopUpRicerca.PopupRicerca
Imports PWKernel
Imports WebWindow

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Funzioni centralizzate"

    ''' <summary>
    ''' Fills the centralized-invoicing window with its filter form, adding a header first. The ODBC
    ''' connection is opened only to read the print configuration and the sale causal codes; it is
    ''' closed at the end of Try and again in Finally if still open. If any step throws, the
    ''' exception is logged and the content table is never added to Window, because the add happens
    ''' only at the very end.
    ''' </summary>
    Private Sub GeneraWindowFattCentr_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Connessione As New Odbc.OdbcConnection

        Try
            Connessione.ConnectionString = Me.Login.DBAziendaString
            Connessione.Open()
            Me.GeneraWindowFattCentr_Tabella_Intestazione(Window)

            ' A result of zero or less is what enables the archive checkbox: both the
            ' ifstampafatture URL piece and the checkbox row are produced only under that same
            ' condition, so the client script never looks up a checkbox that was not rendered.
            Dim stampaincludivariante As Integer = Me.FunzioniStampe.VerificaPresenzaConfigurazione(Connessione, FunzioniStampe.Tipologia.documenti, Me.Login.Utente)
            ' The causals come back comma-separated and may end with a comma. TrimEnd removes
            ' trailing commas so the IN list built later has no empty entry: "V1,V2," becomes
            ' "V1,V2" and then CODICE IN('V1','V2') rather than CODICE IN('V1','V2','').
            Dim causali_str As String = Me.FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(Connessione, FunzioniAnagrafiche.TipoCausaleVendita.Vendita)
            If causali_str.EndsWith(",") Then
                causali_str = causali_str.TrimEnd(","c)
            End If
            ' Defaults to "consorzio" unless the request carries a non-blank value. The result
            ' decides both the radio state and whether the element search is limited to
            ' TIPO='CONSORZIO'.
            Dim tipoelemento As String = "consorzio"
            If (Me.Request("tipoelemento") & "").Trim <> "" Then
                tipoelemento = Me.Request("tipoelemento")
            End If

            ' url_param is placed inside a single-quoted JavaScript literal, AjaxExecute('...').
            ' Server values are JavaScript-encoded so they cannot break that literal. The client
            ' pieces close it with ' + expression + ', so the browser reads the field values at
            ' click time rather than at render time.
            Dim url_param As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("app"))
            url_param &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("page"))
            url_param &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("azione"))
            ' Hands the RowFattCentr row and 'value' to CheckedDataToString, so tipoelemento
            ' follows the radio input in that row. The row ID set below must keep this name.
            url_param &= "&tipoelemento='+ CheckedDataToString('" & Me.ClientID & "_RowFattCentr','value')+'"
            ' Each date is sent as year padded to 4 digits followed by month and day padded to 2,
            ' so month "3" and day "7" give "0307" at the end. This fixed-width form is what lets
            ' ControllaDatiFattCentr compare dates as plain strings.
            url_param &= "&datada='+ PadLeftNumber($('" & Me.ClientID & "_SelDataDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataDa_Giorno').value, 2) +'"
            url_param &= "&dataa='+ PadLeftNumber($('" & Me.ClientID & "_SelDataA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataA_Giorno').value, 2) +'"
            url_param &= "&dataspedda='+ PadLeftNumber($('" & Me.ClientID & "_SelDataSpedDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataSpedDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataSpedDa_Giorno').value, 2) +'"
            url_param &= "&dataspeda='+ PadLeftNumber($('" & Me.ClientID & "_SelDataSpedA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataSpedA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataSpedA_Giorno').value, 2) +'"
            ' Nation and causal come from the hidden fields of the popup search controls and are
            ' URI-encoded. itaest is sent as is, because the drop-down only holds the values 0 to
            ' 4.
            url_param &= "&nazione='+encodeURIComponent($('" & Me.ClientID & "_RicercaNazione_Hidden').value)+'"
            url_param &= "&causale='+encodeURIComponent($('" & Me.ClientID & "_RicercaCausale_Hidden').value)+'"
            url_param &= "&itaest='+ $('" & Me.ClientID & "_DropItaEst').value +'"
            If stampaincludivariante <= 0 Then
                url_param &= "&ifstampafatture='+$('" & Me.ClientID & "_CheckStampaFatture').checked+'"
            End If

            Me.GeneraUrl(url_param, True, False, False)

            ' The outer PadTable has a single padded cell that wraps the WhiteTable holding all
            ' rows. Most rows span 4 columns, while label rows pair one cell with a 5-column cell.
            Dim tabella_window As New Table
            tabella_window.CssClass = "PadTable"
            tabella_window.Width = Unit.Percentage(100)

            Dim riga_window As TableRow
            Dim colonna_window As TableCell

            Dim tabella_contenuto As Table
            Dim riga_contenuto As TableRow
            Dim colonna_contenuto As TableCell

            riga_window = New TableRow
            colonna_window = New TableCell
            colonna_window.CssClass = "PadCell"
            tabella_contenuto = New Table
            tabella_contenuto.CssClass = "WhiteTable"
            tabella_contenuto.Width = Unit.Percentage(100)
            tabella_contenuto.CellPadding = 1
            tabella_contenuto.CellSpacing = 0
            riga_contenuto = New TableRow
            ' The ID must stay "RowFattCentr", because the client expression reads the checked
            ' value from ClientID_RowFattCentr.
            riga_contenuto.ID = "RowFattCentr"
            colonna_contenuto = New TableCell
            colonna_contenuto.CssClass = "BlueCell"
            colonna_contenuto.Width = Unit.Percentage(50)
            colonna_contenuto.ColumnSpan = 2
            colonna_contenuto.HorizontalAlign = HorizontalAlign.Center
            colonna_contenuto.VerticalAlign = VerticalAlign.Middle

            ' Only one radio is rendered, with value "consorzio". It is checked when the current
            ' tipoelemento is "consorzio".
            Dim radio_button As New HtmlControls.HtmlInputRadioButton
            radio_button.Name = "RadioFattCent"
            radio_button.ID = "RadioConsorzio"
            radio_button.Value = "consorzio"
            If tipoelemento = "consorzio" Then
                radio_button.Checked = True
            Else
                radio_button.Checked = False
            End If
            ' Clicking deactivates the window's key lists and re-posts the current values, so the
            ' window is rebuilt with the element filter matching the selection. This URL does not
            ' yet carry elemento, so a chosen element is not restored after this reload.
            radio_button.Attributes.Add("onclick", "DeActivateActionKeyList('windowfattcentr');DeActivateFunctionKeyList('toolwindowfattcentr');AjaxExecute('" & url_param & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("container2")) & "','POST','windowfattcentr');")
            colonna_contenuto.Controls.Add(radio_button)

            Dim etichetta_radio As New Label
            ' Every label follows this pattern: the translation from Language if the key exists,
            ' otherwise the key itself as text.
            If Me.Language.ContainsKey("consorzio") Then
                etichetta_radio.Text = Me.Language("consorzio")
            Else
                etichetta_radio.Text = "consorzio"
            End If
            colonna_contenuto.Controls.Add(etichetta_radio)

            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.CssClass = "BlueCell"
            colonna_contenuto.Width = Unit.Percentage(50)
            colonna_contenuto.ColumnSpan = 2
            colonna_contenuto.Text = " "
            colonna_contenuto.HorizontalAlign = HorizontalAlign.Center
            colonna_contenuto.VerticalAlign = VerticalAlign.Middle
            riga_contenuto.Cells.Add(colonna_contenuto)

            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.ColumnSpan = 2

            ' Element search over vl_enti_indi, with option lists placed in the
            ' ClientID_Container4 and ClientID_Container5 elements. The hidden field read by the
            ' confirm button is ClientID_RicercaElemento_Hidden.
            Dim RicercaElemento As New PopUpRicerca.PopupRicerca(Me.Login, "RicercaElemento", "vl_enti_indi", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
            RicercaElemento.LimiteDiRigheContainerOpzioni = Me.NumeroRigheAutocompletamento
            RicercaElemento.WidthWindow = 900
            RicercaElemento.Width = Unit.Percentage(98)
            RicercaElemento.DescriptionField = "RAGIONE"
            ' Only records with a blank or null STATO are offered, restricted to the login's
            ' company or to records without a company.
            RicercaElemento.Filter = "(STATO='' OR STATO IS NULL) AND (DITTA='" & Me.Login.Azienda & "' OR DITTA='' OR DITTA IS NULL)"

            ' When the type is not "consorzio", the empty Else branch leaves the filter without a
            ' TIPO restriction.
            If tipoelemento = "consorzio" Then
                RicercaElemento.Filter &= " AND TIPO='CONSORZIO'"
            Else

            End If

            ' Restores the previously chosen element, but only when the request contains one; the
            ' confirm button is the only handler that sends it.
            If (Me.Request("elemento") & "").Trim <> "" Then
                RicercaElemento.Value = Me.Request("elemento")
            End If

            colonna_contenuto.Controls.Add(RicercaElemento)
            riga_contenuto.Cells.Add(colonna_contenuto)

            ' The extra 2-column cell is added only for "consorzio", so that row is wider in that
            ' case than otherwise.
            If tipoelemento = "consorzio" Then
                colonna_contenuto = New TableCell
                colonna_contenuto.ColumnSpan = 2
                riga_contenuto.Cells.Add(colonna_contenuto)
            End If
            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.ColumnSpan = 4
            colonna_contenuto.Text = "&nbsp;"
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.CssClass = "BlueCell"
            colonna_contenuto.ColumnSpan = 4
            If Me.Language.ContainsKey("rangedate") Then
                colonna_contenuto.Text = Me.Language("rangedate")
            Else
                colonna_contenuto.Text = "rangedate"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.Width = Unit.Percentage(20)
            If Me.Language.ContainsKey("da") Then
                colonna_contenuto.Text = Me.Language("da")
            Else
                colonna_contenuto.Text = "da"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.Width = Unit.Percentage(30)

            ' The IDs SelDataDa, SelDataA, SelDataSpedDa and SelDataSpedA must match the
            ' _Anno/_Mese/_Giorno selectors in url_param. A request value is parsed only when it
            ' is non-blank and passes Utility.IsDate; otherwise the picker keeps its own initial
            ' value.
            Dim SelettoreData As New SelezionaData.SelezionaData(Me.Login, "SelDataDa", Me.ClientID & "_Container5", False)
            SelettoreData.HighLight = True
            If (Me.Request("datada") & "").Trim <> "" AndAlso Me.Utility.IsDate(Me.Request("datada")) Then
                SelettoreData.Parse(Me.Request("datada"))
            End If
            colonna_contenuto.Controls.Add(SelettoreData)
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.Width = Unit.Percentage(20)
            colonna_contenuto.HorizontalAlign = HorizontalAlign.Center
            If Me.Language.ContainsKey("a") Then
                colonna_contenuto.Text = Me.Language("a")
            Else
                colonna_contenuto.Text = "a"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.Width = Unit.Percentage(30)

            SelettoreData = New SelezionaData.SelezionaData(Me.Login, "SelDataA", Me.ClientID & "_Container5", False)
            SelettoreData.HighLight = True
            If (Me.Request("dataa") & "").Trim <> "" AndAlso Me.Utility.IsDate(Me.Request("dataa")) Then
                SelettoreData.Parse(Me.Request("dataa"))
            End If
            colonna_contenuto.Controls.Add(SelettoreData)
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.CssClass = "BlueCell"
            colonna_contenuto.ColumnSpan = 4
            If Me.Language.ContainsKey("datasped") Then
                colonna_contenuto.Text = Me.Language("datasped")
            Else
                colonna_contenuto.Text = "datasped"
            End If
            If Me.Language.ContainsKey("dataspedizione") Then
                colonna_contenuto.ToolTip = Me.Language("dataspedizione")
            Else
                colonna_contenuto.ToolTip = "dataspedizione"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.Width = Unit.Percentage(20)
            If Me.Language.ContainsKey("da") Then
                colonna_contenuto.Text = Me.Language("da")
            Else
                colonna_contenuto.Text = "da"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.Width = Unit.Percentage(30)

            ' The shipping-date pickers do not set HighLight, unlike the invoice-date pickers.
            ' Their range is optional in ControllaDatiFattCentr.
            SelettoreData = New SelezionaData.SelezionaData(Me.Login, "SelDataSpedDa", Me.ClientID & "_Container5", False)
            If (Me.Request("dataspedda") & "").Trim <> "" AndAlso Me.Utility.IsDate(Me.Request("dataspedda")) Then
                SelettoreData.Parse(Me.Request("dataspedda"))
            End If
            colonna_contenuto.Controls.Add(SelettoreData)
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.Width = Unit.Percentage(20)
            colonna_contenuto.HorizontalAlign = HorizontalAlign.Center
            If Me.Language.ContainsKey("a") Then
                colonna_contenuto.Text = Me.Language("a")
            Else
                colonna_contenuto.Text = "a"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.Width = Unit.Percentage(30)

            SelettoreData = New SelezionaData.SelezionaData(Me.Login, "SelDataSpedA", Me.ClientID & "_Container5", False)
            If (Me.Request("dataspeda") & "").Trim <> "" AndAlso Me.Utility.IsDate(Me.Request("dataspeda")) Then
                SelettoreData.Parse(Me.Request("dataspeda"))
            End If
            colonna_contenuto.Controls.Add(SelettoreData)
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)


            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.CssClass = "BlueCell"
            If Me.Language.ContainsKey("locaest") Then
                colonna_contenuto.Text = Me.Language("locaest")
            Else
                colonna_contenuto.Text = "locaest"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.ColumnSpan = 5

            ' Item values are 0 for blank, 1 for locale, 2 for estero, 3 for cee and 4 for
            ' extracee. These numbers are what the nation filter below switches on, and they are
            ' why itaest needs no URI encoding.
            Dim dropItaEst As New DropDownList
            dropItaEst.Width = Unit.Pixel(200)
            dropItaEst.ID = "DropItaEst"
            Dim voceitaest As New ListItem("", 0)
            dropItaEst.Items.Add(voceitaest)
            voceitaest = New ListItem
            voceitaest.Value = 1
            If Me.Language.ContainsKey("locale") Then
                voceitaest.Text = Me.Language("locale")
            Else
                voceitaest.Text = "locale"
            End If
            dropItaEst.Items.Add(voceitaest)
            voceitaest = New ListItem
            voceitaest.Value = 2
            If Me.Language.ContainsKey("estero") Then
                voceitaest.Text = Me.Language("estero")
            Else
                voceitaest.Text = "estero"
            End If
            dropItaEst.Items.Add(voceitaest)
            voceitaest = New ListItem
            voceitaest.Value = 3
            If Me.Language.ContainsKey("cee") Then
                voceitaest.Text = Me.Language("cee")
            Else
                voceitaest.Text = "cee"
            End If
            dropItaEst.Items.Add(voceitaest)
            voceitaest = New ListItem
            voceitaest.Value = 4
            If Me.Language.ContainsKey("extracee") Then
                voceitaest.Text = Me.Language("extracee")
            Else
                voceitaest.Text = "extracee"
            End If
            dropItaEst.Items.Add(voceitaest)
            If (Me.Request("itaest") & "").Trim <> "" Then
                dropItaEst.SelectedValue = Me.Request("itaest")
            End If
            ' Changing the selection re-posts the form, so the nation search is rebuilt with the
            ' filter for the new itaest value.
            dropItaEst.Attributes.Add("onchange", "DeActivateActionKeyList('windowfattcentr');DeActivateFunctionKeyList('toolwindowfattcentr');AjaxExecute('" & url_param & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("container2")) & "','POST','windowfattcentr');")
            colonna_contenuto.Controls.Add(dropItaEst)

            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)


            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.CssClass = "BlueCell"
            If Me.Language.ContainsKey("nazione") Then
                colonna_contenuto.Text = Me.Language("nazione")
            Else
                colonna_contenuto.Text = "nazione"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.ColumnSpan = 5
            RicercaElemento = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaNazione", "an_nazioni", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
            RicercaElemento.Width = Unit.Pixel(200)
            RicercaElemento.CodeField = "CODICE"
            RicercaElemento.DescriptionField = "DESCRIZIONE"
            ' Appends to the nation filter based on itaest, comparing the trimmed string with
            ' integers through VB conversion. 1 keeps only the company's nation, 2 excludes it, 3
            ' excludes it and requires UE=1, and 4 excludes it and requires UE=0. For example,
            ' itaest=3 appends " CODICE<>" & NazioneAzienda & " AND UE=1". A blank or 0 adds
            ' nothing.
            If (Me.Request("itaest") & "").Trim <> "" Then
                If (Me.Request("itaest") & "").Trim = 1 Then
                    RicercaElemento.Filter &= " CODICE=" & Me.Login.NazioneAzienda
                ElseIf (Me.Request("itaest") & "").Trim = 2 Then
                    RicercaElemento.Filter &= " CODICE<>" & Me.Login.NazioneAzienda
                ElseIf (Me.Request("itaest") & "").Trim = 3 Then
                    RicercaElemento.Filter &= " CODICE<>" & Me.Login.NazioneAzienda & " AND UE=1"
                ElseIf (Me.Request("itaest") & "").Trim = 4 Then
                    RicercaElemento.Filter &= " CODICE<>" & Me.Login.NazioneAzienda & " AND UE=0"
                End If
            End If

            ' Nations are not limited by company, and the field shows the nation code rather than
            ' its description.
            RicercaElemento.FiltraDitta = False
            RicercaElemento.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
            If (Me.Request("nazione") & "").Trim <> "" Then
                RicercaElemento.Value = Me.Request("nazione") & ""
            End If
            colonna_contenuto.Controls.Add(RicercaElemento)
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.CssClass = "BlueCell"
            If Me.Language.ContainsKey("causale") Then
                colonna_contenuto.Text = Me.Language("causale")
            Else
                colonna_contenuto.Text = "causale"
            End If
            riga_contenuto.Cells.Add(colonna_contenuto)

            colonna_contenuto = New TableCell
            colonna_contenuto.ColumnSpan = 5
            ' The causal search lists only the sale causal codes read at the start of this method.
            RicercaElemento = New PopUpRicerca.PopupRicerca(Me.Login, "RicercaCausale", "an_causaliven", Me.ClientID & "_Container4", Me.Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5")
            RicercaElemento.LimiteDiRigheContainerOpzioni = Me.NumeroRigheAutocompletamento
            RicercaElemento.Filter = "CODICE IN('" & causali_str.Replace(",", "','") & "')"
            RicercaElemento.Width = Unit.Pixel(200)
            If (Me.Request("causale") & "").Trim <> "" Then
                RicercaElemento.Value = Me.Request("causale")
            End If
            colonna_contenuto.Controls.Add(RicercaElemento)
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.ColumnSpan = 4
            colonna_contenuto.Text = "&nbsp;"
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)

            'archivia e invia in conservazione
            If stampaincludivariante <= 0 Then
                ' When prefattura is "true", the checkbox is forced unchecked and disabled.
                ' Otherwise its state is restored with Boolean.Parse, which accepts "true" or
                ' "false" as produced by the client's .checked.
                riga_contenuto = New TableRow
                colonna_contenuto = New TableCell
                colonna_contenuto.ColumnSpan = 4


                Dim etichetta_check_box As New Label
                etichetta_check_box.CssClass = "BlueCell"
                If Me.Language.ContainsKey("archiviaedinviafatture") Then
                    etichetta_check_box.Text = Me.Language("archiviaedinviafatture")
                Else
                    etichetta_check_box.Text = "archiviaedinviafatture"
                End If
                colonna_contenuto.Controls.Add(etichetta_check_box)
                Dim Check_box As New HtmlControls.HtmlInputCheckBox
                Check_box.ID = "CheckStampaFatture"
                If (Me.Request("prefattura") & "").Trim = "true" Then
                    Check_box.Checked = False
                    Check_box.Disabled = True
                Else
                    If (Me.Request("ifstampafatture") & "").Trim <> "" Then
                        Check_box.Checked = Boolean.Parse(Me.Request("ifstampafatture"))
                    End If
                End If
                colonna_contenuto.Controls.Add(Check_box)
                riga_contenuto.Cells.Add(colonna_contenuto)
                tabella_contenuto.Rows.Add(riga_contenuto)
            End If

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.ColumnSpan = 4
            colonna_contenuto.Text = "&nbsp;"
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)

            riga_contenuto = New TableRow
            colonna_contenuto = New TableCell
            colonna_contenuto.ColumnSpan = 4
            colonna_contenuto.HorizontalAlign = HorizontalAlign.Right
            Dim Button As New HtmlControls.HtmlInputButton
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonBlue")
            ' Only the confirm button adds confermato=windowelenco and the chosen element. These
            ' are appended after the radio and drop-down handlers were built, so those handlers do
            ' not include them.
            url_param &= "&confermato=windowelenco"
            url_param &= "&elemento='+encodeURIComponent($('" & Me.ClientID & "_RicercaElemento_Hidden').value)+'"
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowfattcentr');DeActivateFunctionKeyList('toolwindowfattcentr');AjaxExecute('" & url_param & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Me.Request("container2")) & "','POST','windowfattcentr');")
            If Me.Language.ContainsKey("conferma") Then
                Button.Value = Me.Language("conferma")
            Else
                Button.Value = "conferma"
            End If

            colonna_contenuto.Controls.Add(Button)
            riga_contenuto.Cells.Add(colonna_contenuto)
            tabella_contenuto.Rows.Add(riga_contenuto)
            colonna_window.Controls.Add(tabella_contenuto)
            riga_window.Cells.Add(colonna_window)
            tabella_window.Rows.Add(riga_window)
            Window.Controls.Add(tabella_window)

            Connessione.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        Finally
            ' ConnectionState.Closed is 0, so any other state converts to True and triggers Close.
            If Connessione.State Then Connessione.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Checks the request parameters of the centralized window. It returns "" when they are
    ''' acceptable and an "at_" key for a rule the user must correct. It returns
    ''' "er_ControllaDatiFattCentr" when anything throws, including a missing record or a shipping
    ''' date that Integer.Parse cannot read.
    ''' </summary>
    Private Function ControllaDatiFattCentr() As String
        Dim Connessione As New Odbc.OdbcConnection

        Try
            Connessione.ConnectionString = Me.Login.DBAziendaString
            Connessione.Open()

            ' Both invoice dates are required and must pass Utility.IsDate.
            If (Me.Request("datada") & "").Trim = "" OrElse Not Me.Utility.IsDate(Me.Request("datada")) Then Return "at_rangedate"
            If (Me.Request("dataa") & "").Trim = "" OrElse Not Me.Utility.IsDate(Me.Request("dataa")) Then Return "at_rangedate"
            ' The dates arrive as fixed-width year-month-day digit strings, so string comparison
            ' follows date order.
            If (Me.Request("datada")) > (Me.Request("dataa")) Then Return "at_rangedate"
            ' Shipping dates are optional. A blank value, or one parsing to zero or less, is
            ' accepted without a date check, while a positive value must be a valid date.
            If (Me.Request("dataspedda") & "").Trim <> "" AndAlso Integer.Parse((Me.Request("dataspedda") & "").Trim) > 0 AndAlso Not Me.Utility.IsDate(Me.Request("dataspedda")) Then Return "at_rangedate"
            If (Me.Request("dataspeda") & "").Trim <> "" AndAlso Integer.Parse((Me.Request("dataspeda") & "").Trim) > 0 AndAlso Not Me.Utility.IsDate(Me.Request("dataspeda")) Then Return "at_rangedate"
            ' This comparison is made as plain strings even when a value is blank. A non-blank
            ' start with a blank end compares greater, so it returns at_rangedate.
            If (Me.Request("dataspedda")) > (Me.Request("dataspeda")) Then Return "at_rangedate"

            ' The element is optional. With no element, only the date rules apply.
            Dim ElementoCorrente As String = (Me.Request("elemento") & "").Trim

            If ElementoCorrente <> "" Then

                Dim DatiElemento As FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(Connessione, ElementoCorrente)

                ' A code that resolves to no record throws. The Catch below turns this into the
                ' er_ key rather than an at_ message.
                If DatiElemento.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ElementoCorrente)

                'controllo tipologia fatturazione centralizzata
                If DatiElemento.AttributiFinanziari.FattCentr <> FunzioniElementi.FattCentralizzata.Si Then
                    Return "at_fattcentr"
                End If

                'controllo clientefatturazione usato se la fatturazione e centralizzata
                If DatiElemento.ClienteFatturazione = "" Then
                    Return "at_cliefatt"
                End If
                Dim DatiElementoClienteFatt As FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(Connessione, DatiElemento.ClienteFatturazione)
                If DatiElementoClienteFatt.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & DatiElemento.ClienteFatturazione)

            End If

            Connessione.Close()
            Return ""

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return "er_ControllaDatiFattCentr"
        Finally
            If Connessione.State Then Connessione.Close()
        End Try

    End Function

#End Region

#Region "Fattura in Massa"

    ''' <summary>
    ''' Creates the 460x320 mass-invoicing window in the request's container2 and fills it through
    ''' GeneraWindowFattDiMassa_Tabella. It then registers keyboard handling and the popup
    ''' containers. The names "windowfattdimassa" and "toolwindowfattdimassa" are shared by the
    ''' window, its OnCloseWindow script and both KeyboardManager instances, so the close script
    ''' deactivates exactly these key lists.
    ''' </summary>
    Private Sub GeneraWindowFattDiMassa()

        Try
            Dim Window As New WebWindow.WebWindow(Me.Login, "windowfattdimassa", True, Me.Request("container2"))
            If Me.Language.ContainsKey("fatturazionedimassa") Then
                Window.Title = Me.Language("fatturazionedimassa")
            Else
                Window.Title = "fatturazionedimassa"
            End If
            Window.Width = 460
            Window.Height = 320

            Me.GeneraWindowFattDiMassa_Tabella(Window)

            Window.OnCloseWindow = "DeActivateActionKeyList('windowfattdimassa');DeActivateFunctionKeyList('toolwindowfattdimassa');"
            Me.Controls.Add(Window)

            ' The Enter key is mapped to ClientID_ButtonConferma, the ID the confirm button gets
            ' inside this control.
            Dim ActionKeyList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ActionKeyList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManagerKey As New ControlliGrafici.KeyboardManager(Me.Login, ActionKeyList, "windowfattdimassa")
            Me.Controls.Add(KeyboardManagerKey)

            ' The function-key manager gets a new, unconfigured button list.
            Dim KeyboardManagerFunction As New ControlliGrafici.KeyboardManager(Me.Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowfattdimassa")
            Me.Controls.Add(KeyboardManagerFunction)

            ' Because these DIVs are children of this user control, they render as
            ' ClientID_Container4 and ClientID_Container5. These are the same target IDs passed to
            ' PopupRicerca and SelezionaData.
            Dim container As New HtmlControls.HtmlGenericControl("DIV")
            container.ID = "Container4"
            Me.Controls.Add(container)

            container = New HtmlControls.HtmlGenericControl("DIV")
            container.ID = "Container5"
            Me.Controls.Add(container)


        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

#Region "Intestazione finestra di selezione"

    ''' <summary>
    ''' Adds a header row with a 60-pixel icon cell, styled "IconDiv FattureVendita", and the
    ''' localized introduction text. If building it throws, the error is logged and nothing is added
    ''' to Window.
    ''' </summary>
    Private Sub GeneraWindowFattDiMassa_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            Dim MainTable As New Table
            MainTable.CssClass = "WhiteTable"
            MainTable.Width = Unit.Percentage(100)
            MainTable.CellPadding = 3
            MainTable.CellSpacing = 3
            Dim RigaMain As TableRow
            Dim ColonnaMain As TableCell

            RigaMain = New TableRow
            ColonnaMain = New TableCell
            ColonnaMain.Width = Unit.Pixel(60)
            Dim icon As New HtmlControls.HtmlGenericControl("DIV")
            icon.Attributes.Add("Class", "IconDiv FattureVendita")
            ColonnaMain.Controls.Add(icon)
            RigaMain.Cells.Add(ColonnaMain)

            ColonnaMain = New TableCell
            If Me.Language.ContainsKey("intestazionefattdimassa") Then
                ColonnaMain.Text = Me.Language("intestazionefattdimassa")
            Else
                ColonnaMain.Text = "intestazionefattdimassa"
            End If
            RigaMain.Cells.Add(ColonnaMain)
            MainTable.Rows.Add(RigaMain)

            Window.Controls.Add(MainTable)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

#End Region

#End Region

End Class
