' Builds and handles the form that adds a packaging component to a production order, or edits one
' already on it, inside the OperazioniOrdine user control. GeneraWindowComponenti_Tabella opens a
' connection and writes the header through GeneraWindowComponenti_Tabella_Intestazione. It then
' loads the order row, the product and, on edit, the stored component and its packaging group, and
' fills the window with the input grid and a confirm button that posts the entered values back by
' Ajax with confermato=true. ControllaDatiImballo checks the posted request and returns a message
' code, or an empty string when it passes. InserisciImballo reads the same request keys, computes
' the package count, writes a new row inside a transaction and reports the outcome through
' VaiSchedaOrdine.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    'oggetti globali di formattazione numeri
    'variabili globali numeri decimali

#Region "Imballo Ordine"
    ''' <summary>
    ''' Nothing is raised to the caller: any failure, including a missing order row, component or
    ''' group, is logged. The method then returns with whatever was already added to Window, so the
    ''' header can appear without the table.
    ''' </summary>
    Private Sub GeneraWindowComponenti_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim CDO As New Odbc.OdbcConnection
        Try
            'connessione db
            CDO.ConnectionString = Login.DBAziendaString
            CDO.Open()
            Call GeneraWindowComponenti_Tabella_Intestazione(Window)

            ' The Url is later embedded in a single-quoted JavaScript string in the confirm
            ' button's onclick. Values known on the server are URL-encoded here. Typed values are
            ' spliced in as script fragments that close the string, append encodeURIComponent of
            ' the input's current value and reopen it, so they are read at click time. For
            ' example, the quantity part renders as &quantita='+
            ' encodeURIComponent($('<ClientID>_TextQuantita').value) +'.
            Dim Url As String
            Url = "app=" & System.Web.HttpUtility.UrlEncode(Request("app"))
            Url = Url & "&page=" & System.Web.HttpUtility.UrlEncode(Request("page"))
            Url = Url & "&azione=" & System.Web.HttpUtility.UrlEncode(Request("azione"))
            Url = Url & "&chiavecomponente=" & System.Web.HttpUtility.UrlEncode(Request("chiavecomponente"))
            Url = Url & "&codicegruppo=" & System.Web.HttpUtility.UrlEncode(Request("codicegruppo"))
            ' When editing, the component is fixed and no search box is rendered, so no componente
            ' parameter is sent; ControllaDatiImballo also skips the component check for this
            ' action.
            If Request("azione") <> "modificacomponenteimballo" Then
                Url = Url & "&componente='+ encodeURIComponent($('" & Me.ClientID & "_RicercaComponente_Hidden').value) +'"
            End If
            Url = Url & "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita').value) +'"
            Url = Url & "&scarico='+ encodeURIComponent($('" & Me.ClientID & "_DropScarico').value) +'"
            Url = Url & "&multiploarr='+ encodeURIComponent($('" & Me.ClientID & "_TextMultiploArr').value) +'"
            Url = Url & "&tipocomponente='+ encodeURIComponent($('" & Me.ClientID & "_DropTipoComponente').value) +'"
            Url = Url & "&chiaveordine=" & System.Web.HttpUtility.UrlEncode(Request("chiaveordine"))
            GeneraUrl(Url, True, True, False)

            'recupero riga ordine produzione
            Dim RigaOrdine As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

            'recupero gruppo imballi
            Dim GruppoImballi As New PWKernel.FunzioniAnagrafiche.GruppoImballi

            'recupero componente
            Dim Componente As New PWKernel.FunzioniProdotti.Prodotto

            'recupero imballo componente
            Dim ImballoComponente As PWKernel.FunzioniOrdiniProduzione.ImballoOrdine

            ' On edit, the stored record decides both the product shown and the packaging group. A
            ' key that is not positive, or a blank code returned by a lookup, counts as not found
            ' and is thrown. A blank group code on the stored record skips the group lookup, so
            ' GruppoImballi stays empty.
            If Request("azione") = "modificacomponenteimballo" Then
                ImballoComponente = FunzioniOrdiniProduzione.RecuperaComponenteImballoOrdine(CDO, Request("chiavecomponente"))
                If Not ImballoComponente.Chiave > 0 Then
                    Throw New Exception("er_RecuperaComponenteImballoOrdine_" & Request("chiavecomponente"))
                End If
                If (ImballoComponente.CodiceGruppoImballi Is Nothing OrElse ImballoComponente.CodiceGruppoImballi.Trim = "") = False Then
                    GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(CDO, ImballoComponente.CodiceGruppoImballi)
                    If (GruppoImballi.Codice Is Nothing OrElse GruppoImballi.Codice.Trim = "") Then
                        Throw New Exception("er_RecuperaGruppoImballi_" & ImballoComponente.CodiceGruppoImballi)
                    End If
                End If
                ' On edit the product always comes from the stored CodiceComponente, never from a
                ' request value.
                Componente = FunzioniProdotti.PrelevaProdotto(CDO, ImballoComponente.CodiceComponente, False)
                If (Componente.Codice Is Nothing OrElse Componente.Codice.Trim = "") Then
                    Throw New Exception("er_PrelevaProdotto_" & ImballoComponente.CodiceComponente)
                End If
            ElseIf (Request("componente") Is Nothing OrElse Request("componente").Trim = "") = False Then
                Componente = FunzioniProdotti.PrelevaProdotto(CDO, Request("componente"), False)
                If (Componente.Codice Is Nothing OrElse Componente.Codice.Trim = "") Then
                    Throw New Exception("er_PrelevaProdotto_" & Request("componente"))
                End If
            End If
            ' The order row is required in both modes, because its Quantita is the reference for
            ' the client-side ratio on insert.
            RigaOrdine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(CDO, Request("chiaveordine"))
            If Not RigaOrdine.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request("chiaveordine"))
            End If

            ' The outer Tabella has one padded cell wrapping TabellaComponente, the four-column
            ' grid (label, value, label, value) that holds the inputs.
            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "PadCell"

            Dim TabellaComponente As New Table
            TabellaComponente.CssClass = "WhiteTable"
            TabellaComponente.CellSpacing = 0
            TabellaComponente.CellPadding = 3
            TabellaComponente.Width = Unit.Percentage(100)

            'componente selezionato
            Dim Riga7 As New TableRow
            Dim Cella7 As TableCell
            Cella7 = New TableCell
            Cella7.CssClass = "BlueCell"
            ' The caption is looked up in the Language dictionary and falls back to the key itself
            ' when no translation exists; every label, tooltip and list item below follows the
            ' same pattern.
            If Language.ContainsKey("componente") = True Then
                Cella7.Text = Language("componente")
            Else
                Cella7.Text = "componente"
            End If
            Riga7.Cells.Add(Cella7)

            Cella7 = New TableCell
            ' The value spans the three remaining columns because the component row has no second
            ' label/value pair.
            Cella7.ColumnSpan = 3
            If Request("azione") = "modificacomponenteimballo" Then
                Cella7.Text = Componente.Codice & " - " & Componente.Descrizione
            Else
                ' The name RicercaComponente matches the _RicercaComponente_Hidden element that
                ' the Url script reads, so the two must be changed together.
                Dim RicercaComponente As New PopUpRicerca.PopupRicerca(Login, "RicercaComponente", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False)
                If (Request("componente") Is Nothing OrElse Request("componente").Trim = "") = False Then
                    RicercaComponente.Value = Request("componente")
                End If
                RicercaComponente.Width = Unit.Percentage(90)
                Cella7.Controls.Add(RicercaComponente)
            End If
            Riga7.Cells.Add(Cella7)
            TabellaComponente.Rows.Add(Riga7)

            'quantita'
            Riga7 = New TableRow
            Cella7 = New TableCell
            Cella7.CssClass = "BlueCell"
            Cella7.Width = Unit.Percentage(20)
            If Language.ContainsKey("quantita") = True Then
                Cella7.Text = Language("quantita")
            Else
                Cella7.Text = "quantita"
            End If
            Riga7.Cells.Add(Cella7)

            Cella7 = New TableCell
            Cella7.Width = Unit.Percentage(30)
            Dim Text_Quantita As New TextBox
            ' The IDs TextQuantita, TextMultiploArr, DropScarico and DropTipoComponente match the
            ' names the Url fragments read, so renaming one without the other stops that value
            ' from being posted.
            Text_Quantita.ID = "TextQuantita"
            Text_Quantita.Width = Unit.Percentage(90)
            Text_Quantita.CssClass = "InputWhiteRight"
            Text_Quantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' Every input here picks its value in the same order: a non-blank request value first,
            ' then the stored component on edit, then a fixed default (none for quantity, "1" for
            ' the multiple, V for unloading, N for type).
            If (Request("quantita") Is Nothing OrElse Request("quantita").Trim = "") = False Then
                Text_Quantita.Text = Request("quantita")
            ElseIf Request("azione") = "modificacomponenteimballo" Then
                Text_Quantita.Text = ImballoComponente.QuantitaImballi
            End If
            ' CalcolaRapporto receives a reference number, the quantity box and capacity cell ids,
            ' and NumeroDecimaliQuantita. The reference is the group's Capacita when a group was
            ' loaded, which only happens on edit, otherwise the order row's Quantita on
            ' inserisciimballo. In any other case no onchange handler is attached.
            If (GruppoImballi.Codice Is Nothing OrElse GruppoImballi.Codice.Trim = "") = False Then
                Text_Quantita.Attributes.Add("onchange", "CalcolaRapporto('" & GruppoImballi.Capacita & "','" & Me.ClientID & "_TextQuantita', '" & Me.ClientID & "_CellCapacita', " & NumeroDecimaliQuantita & ");")
            ElseIf Trim(Request("azione")) = "inserisciimballo" Then
                Text_Quantita.Attributes.Add("onchange", "CalcolaRapporto('" & RigaOrdine.Quantita & "','" & Me.ClientID & "_TextQuantita', '" & Me.ClientID & "_CellCapacita', " & NumeroDecimaliQuantita & ");")
            End If
            Cella7.Controls.Add(Text_Quantita)
            Riga7.Cells.Add(Cella7)

            'capacita'
            Cella7 = New TableCell
            Cella7.CssClass = "BlueCell"
            Cella7.Width = Unit.Percentage(20)
            If Language.ContainsKey("capacita") = True Then
                Cella7.Text = Language("capacita")
            Else
                Cella7.Text = "capacita"
            End If
            Riga7.Cells.Add(Cella7)

            Cella7 = New TableCell
            Cella7 = New TableCell
            Cella7.Width = Unit.Percentage(30)
            ' CellCapacita is the id passed to CalcolaRapporto above, so the script can find this
            ' cell.
            Cella7.ID = "CellCapacita"
            ' Shows the stored CapacitaImballo for an existing component, otherwise 1, both
            ' formatted with NumeroDecimali decimals in the current culture; for example, "N2"
            ' turns 1 into 1.00, or 1,00 where the culture uses a decimal comma.
            If ImballoComponente.Chiave > 0 Then
                Cella7.Text = ImballoComponente.CapacitaImballo.ToString("N" & NumeroDecimali)
            Else
                Cella7.Text = 1.ToString("N" & NumeroDecimali)
            End If
            Riga7.Cells.Add(Cella7)
            TabellaComponente.Rows.Add(Riga7)

            'multiploarr
            Riga7 = New TableRow
            Cella7 = New TableCell
            Cella7.CssClass = "BlueCell"
            If Language.ContainsKey("multiploarr") = True Then
                Cella7.Text = Language("multiploarr")
            Else
                Cella7.Text = "multiploarr"
            End If
            If Language.ContainsKey("descmultiploarrotondamento") = True Then
                Cella7.ToolTip = Language("descmultiploarrotondamento")
            Else
                Cella7.ToolTip = "descmultiploarrotondamento"
            End If
            Riga7.Cells.Add(Cella7)

            Cella7 = New TableCell
            Dim Text_MultiploArr As New TextBox
            Text_MultiploArr.ID = "TextMultiploArr"
            Text_MultiploArr.Width = Unit.Percentage(90)
            Text_MultiploArr.CssClass = "InputWhiteRight"
            ' The multiple box is checked as 'number' on key up, unlike the 'decimal' quantity
            ' box, because InserisciImballo converts it to an Integer.
            Text_MultiploArr.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            If (Request("multiploarr") Is Nothing OrElse Request("multiploarr").Trim = "") = False Then
                Text_MultiploArr.Text = Request("multiploarr")
            ElseIf Request("azione") = "modificacomponenteimballo" Then
                Text_MultiploArr.Text = ImballoComponente.MultiploArrotondamento
            Else
                Text_MultiploArr.Text = "1"
            End If
            Cella7.Controls.Add(Text_MultiploArr)
            Riga7.Cells.Add(Cella7)
            TabellaComponente.Rows.Add(Riga7)

            ' Completes the multiple row with an empty cell spanning the last two columns, keeping
            ' the four-column layout.
            Cella7 = New TableCell
            Cella7.ColumnSpan = 2
            Cella7.Text = ""
            Riga7.Cells.Add(Cella7)
            TabellaComponente.Rows.Add(Riga7)

            'scarico
            Riga7 = New TableRow
            Cella7 = New TableCell
            Cella7.CssClass = "BlueCell"
            If Language.ContainsKey("scarico") = True Then
                Cella7.Text = Language("scarico")
            Else
                Cella7.Text = "scarico"
            End If
            If Language.ContainsKey("descscaricocomponente") = True Then
                Cella7.ToolTip = Language("descscaricocomponente")
            Else
                Cella7.ToolTip = "descscaricocomponente"
            End If
            Riga7.Cells.Add(Cella7)

            Cella7 = New TableCell
            Dim Drop_Scarico As New DropDownList
            Drop_Scarico.ID = "DropScarico"
            Drop_Scarico.CssClass = "InputWhite"
            Drop_Scarico.Width = Unit.Percentage(90)
            Dim Item As ListItem
            Item = New ListItem
            Item.Value = "N"
            If Language.ContainsKey("nongestito") = True Then
                Item.Text = Language("nongestito")
            Else
                Item.Text = "nongestito"
            End If
            Drop_Scarico.Items.Add(Item)
            ' The S option is added only when the edited component already has SPEDIZIONE, so a
            ' new component can be given only N or V, and S remains just to keep an existing value
            ' selectable.
            If Request("azione") = "modificacomponenteimballo" Then
                If ImballoComponente.ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.SPEDIZIONE Then
                    Item = New ListItem
                    Item.Value = "S"
                    If Language.ContainsKey("spedizione") = True Then
                        Item.Text = Language("spedizione")
                    Else
                        Item.Text = "spedizione"
                    End If
                    If Language.ContainsKey("descscaricospedizione") = True Then
                        Item.Attributes.Add("title", Language("descscaricospedizione"))
                    Else
                        Item.Attributes.Add("title", "descscaricospedizione")
                    End If
                    Drop_Scarico.Items.Add(Item)
                End If
            End If
            Item = New ListItem
            Item.Value = "V"
            If Language.ContainsKey("versamento") = True Then
                Item.Text = Language("versamento")
            Else
                Item.Text = "versamento"
            End If
            If Language.ContainsKey("descscaricoversamento") = True Then
                Item.Attributes.Add("title", Language("descscaricoversamento"))
            Else
                Item.Attributes.Add("title", "descscaricoversamento")
            End If
            Drop_Scarico.Items.Add(Item)
            ' A request value must be one of the listed item values; otherwise setting
            ' SelectedValue throws, and the catch drops the whole table.
            If (Request("scarico") Is Nothing OrElse Request("scarico").Trim = "") = False Then
                Drop_Scarico.SelectedValue = Request("scarico")
            ElseIf Request("azione") = "modificacomponenteimballo" Then
                ' An enum value not listed here leaves the first item, N, selected.
                Select Case ImballoComponente.ScaricoComponente
                    Case PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NONGESTITO
                        Drop_Scarico.SelectedValue = "N"
                    Case PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.SPEDIZIONE
                        Drop_Scarico.SelectedValue = "S"
                    Case PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.VERSAMENTO
                        Drop_Scarico.SelectedValue = "V"
                End Select
            Else
                Drop_Scarico.SelectedValue = "V"
            End If
            Cella7.Controls.Add(Drop_Scarico)
            Riga7.Cells.Add(Cella7)

            Cella7 = New TableCell
            Cella7.CssClass = "BlueCell"
            If Language.ContainsKey("tipocomp") = True Then
                Cella7.Text = Language("tipocomp")
            Else
                Cella7.Text = "tipocomp"
            End If
            If Language.ContainsKey("tipocomponente") = True Then
                Cella7.ToolTip = Language("tipocomponente")
            Else
                Cella7.ToolTip = "tipocomponente"
            End If
            Riga7.Cells.Add(Cella7)

            Cella7 = New TableCell
            Dim DropTipoComponente As New DropDownList
            DropTipoComponente.ID = "DropTipoComponente"
            DropTipoComponente.CssClass = "InputWhite"
            DropTipoComponente.Width = Unit.Percentage(90)
            Item = New ListItem
            Item.Value = "N"
            If Language.ContainsKey("nongestito") = True Then
                Item.Text = Language("nongestito")
            Else
                Item.Text = "nongestito"
            End If
            DropTipoComponente.Items.Add(Item)
            Item = New ListItem
            Item.Value = "E"
            If Language.ContainsKey("esterno") = True Then
                Item.Text = Language("esterno")
            Else
                Item.Text = "esterno"
            End If
            If Language.ContainsKey("desccomponenteesterno") = True Then
                Item.Attributes.Add("title", Language("desccomponenteesterno"))
            Else
                Item.Attributes.Add("title", "desccomponenteesterno")
            End If
            DropTipoComponente.Items.Add(Item)
            Item = New ListItem
            Item.Value = "I"
            If Language.ContainsKey("interno") = True Then
                Item.Text = Language("interno")
            Else
                Item.Text = "interno"
            End If
            If Language.ContainsKey("desccomponenteinterno") = True Then
                Item.Attributes.Add("title", Language("desccomponenteinterno"))
            Else
                Item.Attributes.Add("title", "desccomponenteinterno")
            End If
            DropTipoComponente.Items.Add(Item)
            ' Same rule as for unloading: the value must be N, E or I, otherwise the assignment
            ' throws and the table is not shown.
            If (Request("tipocomponente") Is Nothing OrElse Request("tipocomponente").Trim = "") = False Then
                DropTipoComponente.SelectedValue = Request("tipocomponente")
            ElseIf Request("azione") = "modificacomponenteimballo" Then
                Select Case ImballoComponente.TipoComponente
                    Case PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.NONGESTITO
                        DropTipoComponente.SelectedValue = "N"
                    Case PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ESTERNO
                        DropTipoComponente.SelectedValue = "E"
                    Case PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.INTERNO
                        DropTipoComponente.SelectedValue = "I"
                End Select
            Else
                DropTipoComponente.SelectedValue = "N"
            End If
            Cella7.Controls.Add(DropTipoComponente)
            Riga7.Cells.Add(Cella7)
            TabellaComponente.Rows.Add(Riga7)

            'spazio'
            Riga7 = New TableRow
            Cella7 = New TableCell
            Cella7.ColumnSpan = 4
            Cella7.Text = "&nbsp;"
            Riga7.Cells.Add(Cella7)
            TabellaComponente.Rows.Add(Riga7)

            'button'
            Riga7 = New TableRow

            Cella7 = New TableCell
            Cella7.HorizontalAlign = HorizontalAlign.Right
            Cella7.ColumnSpan = 4
            Dim Button_Conferma As HtmlControls.HtmlInputButton
            Button_Conferma = New HtmlControls.HtmlInputButton
            Button_Conferma = New HtmlControls.HtmlInputButton
            Button_Conferma.ID = "ButtonConferma"
            Button_Conferma.Attributes.Add("class", "ButtonGreen")
            If Language.ContainsKey("conferma") = True Then
                Button_Conferma.Value = Language("conferma")
            Else
                Button_Conferma.Value = "conferma"
            End If
            ' The button posts Url plus confermato=true through AjaxExecute into the element named
            ' by the container2 request value. That value is JavaScript-string-encoded because it
            ' sits inside quotes in the handler. The key lists for windowcomponenti and
            ' toolwindowcomponenti are deactivated before the call.
            Button_Conferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowcomponenti');DeActivateFunctionKeyList('toolwindowcomponenti');AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowcomponenti');")
            Cella7.Controls.Add(Button_Conferma)
            Riga7.Cells.Add(Cella7)
            TabellaComponente.Rows.Add(Riga7)

            Cella.Controls.Add(TabellaComponente)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)

            ' The normal path closes here; the Finally block closes the connection when an
            ' exception skipped this line.
            CDO.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If CDO.State <> ConnectionState.Closed Then CDO.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Only the "inserisciimballo" action (a new component) gets the insert caption; every other action shows the
    ''' edit caption. On error the header is left out and the error is logged.
    ''' </summary>
    Private Sub GeneraWindowComponenti_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            ' The header is a single row: a 60-pixel cell holding an icon DIV drawn only by its
            ' IconDiv and Scatolone classes, and a caption cell.
            Dim Tabella7 As New Table
            Tabella7.CssClass = "WhiteTable"
            Tabella7.Width = Unit.Percentage(100)
            Tabella7.CellPadding = 3
            Tabella7.CellSpacing = 0

            Dim Riga7 As New TableRow
            Dim Cella7 As TableCell
            Cella7 = New TableCell
            Cella7.Width = Unit.Pixel(60)
            Dim DivIcona7 As HtmlControls.HtmlGenericControl
            DivIcona7 = New HtmlControls.HtmlGenericControl("DIV")
            DivIcona7.Attributes.Add("Class", "IconDiv Scatolone")
            Cella7.Controls.Add(DivIcona7)
            Riga7.Cells.Add(Cella7)

            Cella7 = New TableCell
            Cella7.CssClass = "BlueCell"
            If Trim(Request("azione")) = "inserisciimballo" Then
                If Language.ContainsKey("intestazioneinseriscicomponente") Then
                    Cella7.Text = Language("intestazioneinseriscicomponente")
                Else
                    Cella7.Text = "intestazioneinseriscicomponente"
                End If
            Else
                If Language.ContainsKey("intestazionemodificacomponente") Then
                    Cella7.Text = Language("intestazionemodificacomponente")
                Else
                    Cella7.Text = "intestazionemodificacomponente"
                End If
            End If
            Riga7.Cells.Add(Cella7)
            Tabella7.Rows.Add(Riga7)

            Window.Controls.Add(Tabella7)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns at_componenetevuoto when the component is blank outside the
    ''' modificacomponenteimballo action, er_controlladatiimballo if the check itself fails (after
    ''' logging), and an empty string otherwise; no other field is validated here.
    ''' </summary>
    Private Function ControllaDatiImballo() As String
        Try
            If Trim(Request("azione")) <> "modificacomponenteimballo" Then
                If (Request("componente") Is Nothing OrElse Request("componente").Trim = "") Then
                    Return "at_componenetevuoto"
                End If
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlladatiimballo"
        End Try
    End Function

    ''' <summary>
    ''' Uses two connections: CDO for plain reads of the order and product, and CDOIns carrying the
    ''' transaction for the key lookup and the insert. Both the success and the error path end in
    ''' VaiSchedaOrdine, with ok_inserisciimballo or er_inserisciimballo.
    ''' </summary>
    Private Sub InserisciImballo()
        Dim CDO As New Odbc.OdbcConnection
        Dim CDOIns As New Odbc.OdbcConnection
        ' Starts as Nothing so the catch can tell whether a transaction exists; a failure while
        ' opening either connection skips the rollback.
        Dim Transazione As Odbc.OdbcTransaction = Nothing

        Try
            'connessione db
            CDO.ConnectionString = Login.DBAziendaString
            CDO.Open()
            CDOIns.ConnectionString = Login.DBAziendaString
            CDOIns.Open()
            Transazione = CDOIns.BeginTransaction()

            'recupero riga ordine
            Dim RigaOrdine As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            RigaOrdine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(CDO, Request("chiaveordine"))
            If Not RigaOrdine.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request("chiaveordine"))
            End If

            'recupero componente
            Dim Componente As New PWKernel.FunzioniProdotti.Prodotto
            Componente = FunzioniProdotti.PrelevaProdotto(CDO, Request("componente"), False)
            If (Componente.Codice Is Nothing OrElse Componente.Codice.Trim = "") Then
                Throw New Exception("er_PrelevaProdotto_" & Request("componente"))
            End If

            Dim Quantita As Decimal
            Quantita = 0
            If (Request("quantita") Is Nothing OrElse Request("quantita").Trim = "") = False Then
                ' Commas are turned into dots before parsing with FormatoDecimali, and the Double
                ' is converted to Decimal; a blank value leaves Quantita at 0.
                Quantita = New Decimal(Double.Parse(Request("quantita").Replace(",", "."), FormatoDecimali))
            End If

            Dim MultiploArrot As Integer
            MultiploArrot = 0
            If (Request("multiploarr") Is Nothing OrElse Request("multiploarr").Trim = "") = False Then
                ' Implicit String to Integer conversion: non-numeric text throws into the catch,
                ' and a blank value leaves 0, which selects ToEven rounding below.
                MultiploArrot = Request("multiploarr")
            End If

            ' The package count is the order quantity divided by the quantity per package, rounded
            ' to a whole number. For example, 250 / 100 = 2.5 gives 3 when MultiploArrot > 0
            ' (AwayFromZero) but 2 otherwise (ToEven), while 3.5 gives 4 either way. A zero
            ' Quantita, including a blank field, ends in the catch with a rollback.
            Dim Imballi As Decimal
            Imballi = RigaOrdine.Quantita / Quantita
            If MultiploArrot > 0 Then
                Imballi = Math.Round(Imballi, 0, MidpointRounding.AwayFromZero)
            Else
                Imballi = Math.Round(Imballi, 0, MidpointRounding.ToEven)
            End If

            Dim ScaricoComponente As PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
            ' Any letter other than N, S or V keeps NONGESTITO.
            ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NONGESTITO
            Select Case Request("scarico")
                Case "N"
                    ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NONGESTITO
                Case "S"
                    ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.SPEDIZIONE
                Case "V"
                    ScaricoComponente = PWKernel.FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.VERSAMENTO
            End Select

            Dim TipoComponente As PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi
            ' There is no default here: an unmatched value leaves TipoComponente at the enum's
            ' zero value.
            Select Case Request("tipocomponente")
                Case "N"
                    TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.NONGESTITO
                Case "E"
                    TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ESTERNO
                Case "I"
                    TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.INTERNO
            End Select

            ' The key is MAX + 1, read on the transactional connection. On an empty table MAX
            ' yields NULL, which & "" turns into an empty string, so the key stays 1; a current
            ' maximum of 41 gives 42.
            Dim ChiaveImballo As Integer = 1
            Dim SqlString As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_ordprz_imb"
            Dim OdbcComm As New Odbc.OdbcCommand(SqlString, CDOIns, Transazione)
            Dim Ris As String = OdbcComm.ExecuteScalar() & ""
            If Ris.Trim <> "" Then
                ChiaveImballo = Integer.Parse(Ris) + 1
            End If
            ' A return value of zero or less counts as a failed insert and is thrown so the
            ' transaction is rolled back. The row takes warehouse, date and production line from
            ' the order row and the unit of measure from the product.
            If FunzioniOrdiniProduzione.InserisciImballoOrdine(CDOIns, Transazione, RigaOrdine.Chiave,
                                                               ChiaveImballo, "", Componente.Codice,
                                                               RigaOrdine.Magazzino, Componente.UnitaMisura,
                                                               Quantita, Imballi, 0, ScaricoComponente, MultiploArrot,
                                                               TipoComponente, 0, False, RigaOrdine.DataOrdine, RigaOrdine.LineaProduzione) <= 0 Then
                Throw New Exception("er_InserisciImballoOrdine_" & RigaOrdine.Chiave)
            End If

            ' The commit comes before VaiSchedaOrdine, so the order sheet is opened only after the
            ' row is saved.
            Transazione.Commit()
            CDO.Close()
            CDOIns.Close()

            Call VaiSchedaOrdine("ok_inserisciimballo")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rolls back only when BeginTransaction was reached; earlier failures have nothing to
            ' undo.
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Call VaiSchedaOrdine("er_inserisciimballo")
        Finally
            If CDOIns.State <> ConnectionState.Closed Then CDOIns.Close()
            If CDO.State <> ConnectionState.Closed Then CDO.Close()
        End Try
    End Sub
#End Region

End Class
