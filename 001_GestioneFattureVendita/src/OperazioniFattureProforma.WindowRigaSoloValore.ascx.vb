' Builds the popup window for adding or editing one proforma invoice line that carries only
' values: product or description, gift flag, VAT code, note, references and date on the left, and
' price, nine discounts, the NC discount and the line total on the right. Each field's value comes
' first from the request and then from the stored line, so an AJAX redraw keeps what the user
' typed. A shared query string, UrlComune, is built once as a fragment of JavaScript. It reads the
' live field values when clicked, and both the gift checkbox and the confirm button post it back
' into the container named by container2. The finished table is added to Window only as the last
' step, and any exception is logged and swallowed, so a failure leaves the window with just its
' heading.
Imports System.web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc

Partial Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region "Metodi"
    ''' <summary>
    ''' Draws the line form into Window. RigaFatturaProforma is ByRef, so in edit mode the reload
    ''' below also replaces the caller's variable. The request key "azione" picks the mode:
    ''' "modificarigaproforma" edits a stored line, "inseriscirigaliberaproforma" adds a free line,
    ''' and "modificarigaintransito" is only checked for showing the confirm button. The method
    ''' relies on members of the control that are not declared here, such as Language, Login,
    ''' NumeroDecimaliValori, NumeroDecimaliSconti and NumeroRigheAutocompletamento.
    ''' </summary>
    Private Sub GeneraWindowRigaFatturaProformaSoloValore_Tabella(ByRef DBData As OdbcConnection, ByRef RigaFatturaProforma As PWKernel.FunzioniFattureProforma.RigaFatturaProforma, ByRef Window As WebWindow.WebWindow)
        Try

            ' One Label variable is reused for every small caption added below, such as the
            ' currency, the "%" signs and the note caption, and a new instance is created each
            ' time.
            Dim Link As Label = New Label
            Dim TestataFattura As New PWKernel.FunzioniFattureProforma.TestataFatturaProforma
            ' The line type starts as Prodotto. It changes only when an edited line is reloaded or
            ' when the request carries a non-blank "tiporiga".
            Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
            Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto
            ' generiamo l'intestazione
            GeneraWindowRigaFatturaProforma_Tabella_Intestazione(Window, RigaFatturaProforma)

            ' ValutaFattura is filled only when a new line is added under an existing invoice
            ' header.
            Dim ValutaFattura As String = ""
            ' In edit mode the line is reloaded from the database by "chiaveriga", so the stored
            ' values override what the caller passed in. A key of zero or less means the read
            ' failed, and the thrown message is caught by the outer Catch, logged, and ends the
            ' method.
            If (Request.Item("azione") & "") = "modificarigaproforma" Then
                RigaFatturaProforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(DBData, Request.Item("chiaveriga"), True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Oggetto)
                If RigaFatturaProforma.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaFatturaProforma_" & Request.Item("chiaveriga"))
                End If
                TipoRiga = RigaFatturaProforma.TipoRiga
            Else
                ' Outside edit mode the header is loaded only when "chiavefattura" is present, so
                ' TestataFattura stays a blank new object when a line is built without an invoice.
                ' The VAT lookups below then read their client and exemption from that blank
                ' object.
                If (Request.Item("chiavefattura") & "").Trim <> "" Then
                    TestataFattura = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, Request.Item("chiavefattura"))
                    If TestataFattura.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request.Item("chiavefattura"))
                    End If
                    ValutaFattura = TestataFattura.Valuta
                End If
                If (Request.Item("tiporiga") & "").Trim <> "" Then
                    ' The string from "tiporiga" is converted implicitly to the enum type. A value
                    ' that is not numeric throws, and the outer Catch logs it.
                    TipoRiga = Request.Item("tiporiga")
                End If
            End If

            ' Each value below follows the same order: the request value wins, then the stored
            ' line in edit mode, then 0. The implicit string-to-Decimal conversion uses the server
            ' culture, so text such as "abc" throws and is logged by the outer Catch.
            Dim Prezzo As Decimal = 0
            If Request.Item("prezzo") & "" <> "" Then
                Prezzo = Request.Item("prezzo")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Prezzo = RigaFatturaProforma.Prezzo
                End If
            End If
            Dim Sconto1 As Decimal = 0
            If Request.Item("sconto1") & "" <> "" Then
                Sconto1 = Request.Item("sconto1")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto1 = RigaFatturaProforma.Sconto1
                End If
            End If
            Dim Sconto2 As Decimal = 0
            If Request.Item("sconto2") & "" <> "" Then
                Sconto2 = Request.Item("sconto2")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto2 = RigaFatturaProforma.Sconto2
                End If
            End If
            Dim Sconto3 As Decimal = 0
            If Request.Item("sconto3") & "" <> "" Then
                Sconto3 = Request.Item("sconto3")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto3 = RigaFatturaProforma.Sconto3
                End If
            End If

            Dim Sconto4 As Decimal = 0
            If Request.Item("sconto4") & "" <> "" Then
                Sconto4 = Request.Item("sconto4")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto4 = RigaFatturaProforma.Sconto4
                End If
            End If

            Dim Sconto5 As Decimal = 0
            If Request.Item("sconto5") & "" <> "" Then
                Sconto5 = Request.Item("sconto5")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto5 = RigaFatturaProforma.Sconto5
                End If
            End If

            Dim Sconto6 As Decimal = 0
            If Request.Item("sconto6") & "" <> "" Then
                Sconto6 = Request.Item("sconto6")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto6 = RigaFatturaProforma.Sconto6
                End If
            End If

            Dim Sconto7 As Decimal = 0
            If Request.Item("sconto7") & "" <> "" Then
                Sconto7 = Request.Item("sconto7")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto7 = RigaFatturaProforma.Sconto7
                End If
            End If

            Dim Sconto8 As Decimal = 0
            If Request.Item("sconto8") & "" <> "" Then
                Sconto8 = Request.Item("sconto8")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto8 = RigaFatturaProforma.Sconto8
                End If
            End If

            Dim Sconto9 As Decimal = 0
            If Request.Item("sconto9") & "" <> "" Then
                Sconto9 = Request.Item("sconto9")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    Sconto9 = RigaFatturaProforma.Sconto9
                End If
            End If

            ' ScontoNC follows the same request, then stored line, then zero order, but it is not
            ' passed to the server-side total at the next step.
            Dim ScontoNC As Decimal = 0

            If Request.Item("scontonc") & "" <> "" Then
                ScontoNC = Request.Item("scontonc")
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    ScontoNC = RigaFatturaProforma.ScontoNC
                End If
            End If

            ' The initial total shown in CellPrezzoFinale is computed on the server from the price
            ' and discounts 1 to 9 only. After the first edit in the browser, the onchange handler
            ' built into octTab replaces it.
            Dim TotaleRiga As Decimal = FunzioniListini.CalcolaPrezzoScontatoListino(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            ' The gift flag follows the same request-first order. Boolean.Parse accepts only
            ' "true" or "false" in any letter case, which is what the checkbox's checked property
            ' gives when it is joined into the URL. Any other text throws.
            Dim checkOmaggio As Boolean = False
            If (Request.Item("checkomaggio") & "").Trim <> "" Then
                checkOmaggio = Boolean.Parse(Request.Item("checkomaggio"))
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    checkOmaggio = RigaFatturaProforma.Omaggio
                End If
            End If

            Dim AssoggettamentoFiscale As New PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale

            ' Only a trimmed "ricalcolaiva" of exactly "true" triggers this block. The gift
            ' checkbox's onclick adds that flag, so toggling the gift state redraws the window
            ' with a freshly looked-up VAT assignment.
            If (Request.Item("ricalcolaiva") & "").Trim = "true" Then
                If (Request.Item("chiavefattura") & "").Trim <> "" Then
                    ' The header is reloaded here because in edit mode the earlier branch skipped
                    ' loading it, and the lookup below needs its billing client.
                    TestataFattura = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, Request.Item("chiavefattura"))
                    If TestataFattura.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaProforma_" & Request.Item("chiavefattura"))
                    End If
                End If
                Dim CodiceProdotto As String = ""
                ' In edit mode the product code comes from the stored line. Otherwise it comes
                ' from the request's "prodotto", which the URL fills from the product search or
                ' text box.
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    CodiceProdotto = RigaFatturaProforma.Prodotto
                Else
                    CodiceProdotto = (Request.Item("prodotto") & "").Trim
                End If

                ' Product lines pass their product code to the VAT lookup, and every other line
                ' type passes an empty code. The client comes from the header when "chiavefattura"
                ' is present, otherwise from the request's "cliente". All four calls pass an
                ' exemption of 0 and the current gift flag.
                If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    If Request.Item("chiavefattura") & "" <> "" Then
                        AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFattura.ClienteFatturazione, "", CodiceProdotto, 0, checkOmaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Fattura)
                    Else
                        AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request.Item("cliente"), "", CodiceProdotto, 0, checkOmaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Fattura)
                    End If
                Else
                    If Request.Item("chiavefattura") & "" <> "" Then
                        AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFattura.ClienteFatturazione, "", "", 0, checkOmaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Fattura)
                    Else
                        AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(DBData, Request.Item("cliente"), "", "", 0, checkOmaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Fattura)
                    End If
                End If
            End If

            ' UrlComune is not a plain URL. It becomes the body of a single-quoted JavaScript
            ' string inside onclick attributes. Server values are therefore escaped with
            ' JavaScriptStringEncode, while pieces written as '+ ... +' close the string, add a
            ' browser expression and reopen it.
            Dim UrlComune As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("app"))
            UrlComune &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("page"))
            UrlComune &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("azione"))


            ' The row key is cut down to digits by ValidateString with Numero before it goes into
            ' the script, then URI-encoded in the browser when clicked.
            UrlComune &= "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(Request.Item("chiaveriga"), TelnoVan.TelnoVan.MatchType.Numero) & "')+'"


            ' When adding a free line, a "tiporiga" of "2" or blank reads the product from the
            ' hidden field of the RicercaProdotto popup, and "3" reads the TextProdotto box. Any
            ' other value adds no "prodotto" parameter. These element ids must match the controls
            ' created further down.
            If Request.Item("azione") & "" = "inseriscirigaliberaproforma" Then
                If Request.Item("tiporiga") & "" = "2" Or Request.Item("tiporiga") & "" = "" Then
                    UrlComune &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaProdotto_Hidden').value)+'"
                ElseIf Request.Item("tiporiga") & "" = "3" Then
                    UrlComune &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
                End If
            Else
                ' For the other actions, any "tiporiga" other than "2" reads the editable text
                ' box. A "2" sends the stored line's product code as a fixed value, because edit
                ' mode shows product lines as read-only text.
                If Request.Item("tiporiga") & "" <> "2" Then
                    UrlComune &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
                Else
                    UrlComune &= "&prodotto=" & System.Web.HttpUtility.JavaScriptStringEncode(RigaFatturaProforma.Prodotto)
                End If
            End If
            ' Each field is read by id when clicked. With a ClientID of "ctl1", this fragment
            ' becomes "&prezzo=" followed by the URI-encoded contents of ctl1_TextModificaPrezzo.
            ' The ids must match those assigned to the text boxes later in this method.
            UrlComune &= "&prezzo='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaPrezzo').value)+'"
            UrlComune &= "&sconto1='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto1').value)+'"
            UrlComune &= "&sconto2='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto2').value)+'"
            UrlComune &= "&sconto3='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto3').value)+'"
            UrlComune &= "&sconto4='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto4').value)+'"
            UrlComune &= "&sconto5='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto5').value)+'"
            UrlComune &= "&sconto6='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto6').value)+'"
            UrlComune &= "&sconto7='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto7').value)+'"
            UrlComune &= "&sconto8='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto8').value)+'"
            UrlComune &= "&sconto9='+encodeURIComponent($('" & Me.ClientID & "_TextModificaSconto9').value)+'"
            UrlComune &= "&scontonc='+encodeURIComponent($('" & Me.ClientID & "_TextModificaScontoNC').value)+'"

            ' The checked property is added as the bare text true or false, which is exactly what
            ' Boolean.Parse reads on the next request.
            UrlComune &= "&checkomaggio='+$('" & Me.ClientID & "_CheckOmaggio').checked+'"


            ' The VAT code is read from the hidden field of the RicercaIva popup created below.
            UrlComune &= "&iva='+ encodeURIComponent($('" & Me.ClientID & "_RicercaIva_Hidden').value)+'"
            UrlComune &= "&riferimenti='+encodeURIComponent($('" & Me.ClientID & "_TextRiferimenti').value)+'"
            ' The date is sent as year, month and day padded to 4, 2 and 2 digits, so a month of 3
            ' is sent as "03". The part names come from the SelDataRiferimenti date selector
            ' created below.
            UrlComune &= "&datariferimenti='+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Anno').value, 4)+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Mese').value, 2)+PadLeftNumber($('" & Me.ClientID & "_SelDataRiferimenti_Giorno').value, 2)+'"



            ' The note and its flag are sent only when adding a free line, because only that mode
            ' draws the note row. The note is URI-encoded and then passed through escape, and the
            ' server takes off one layer with UrlDecode when refilling the box.
            If (Request.Item("azione") & "") = "inseriscirigaliberaproforma" Then
                UrlComune &= "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextModificaNota').value)) +'"
                UrlComune &= "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked)+'"
            End If
            ' GeneraUrl receives the finished shared query string. Both branches pass the same
            ' arguments, so the action does not change the call.
            If (Request.Item("azione") & "") = "modificariga" Then
                GeneraUrl(UrlComune, True, False, True)
            Else
                GeneraUrl(UrlComune, True, False, True)
            End If

            ' The outer table has one row with two cells, the field area at 75% and the values
            ' column at 18%. A second row holding the confirm button may be added at the end.
            Dim Tabella As New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 2
            Tabella.CellSpacing = 0

            Dim row As New TableRow
            ' colonna info
            Dim cella As New TableCell
            cella.Width = Unit.Percentage(75)
            cella.VerticalAlign = VerticalAlign.Top

            ' TabellaModifiche stacks, in order, a header row spanning two cells, the product,
            ' gift and VAT block, the note row in insert mode, the references row, and a blank
            ' spacer row.
            Dim TabellaModifiche As New Table
            TabellaModifiche.CellPadding = 0
            TabellaModifiche.CellSpacing = 0
            TabellaModifiche.Width = Unit.Percentage(100)
            Dim RowIntestazioneRigaFattura As New TableRow
            RowIntestazioneRigaFattura.CssClass = "HeaderRow"
            Dim cellaIntestazioneRigaFattura As New TableCell
            cellaIntestazioneRigaFattura.ColumnSpan = 2
            ' Every caption in this method uses the same lookup. It shows the translated text from
            ' Language when the key exists, and otherwise the key itself.
            cellaIntestazioneRigaFattura.Text = If(Language.ContainsKey("inforigafattura"), Language("inforigafattura"), "inforigafattura")
            RowIntestazioneRigaFattura.Cells.Add(cellaIntestazioneRigaFattura)
            TabellaModifiche.Rows.Add(RowIntestazioneRigaFattura)
            RowIntestazioneRigaFattura = New TableRow
            cellaIntestazioneRigaFattura = New TableCell
            cellaIntestazioneRigaFattura.Width = Unit.Percentage(65)
            cellaIntestazioneRigaFattura.VerticalAlign = VerticalAlign.Top
            Dim TabellaProdottoPrezzoSconto As New Table
            TabellaProdottoPrezzoSconto.CellPadding = 0
            TabellaProdottoPrezzoSconto.CellSpacing = 0
            TabellaProdottoPrezzoSconto.Width = Unit.Percentage(100)
            Dim RowProdottoPrezzo As New TableRow
            Dim CellaProdottoPrezzoSconto As New TableCell
            CellaProdottoPrezzoSconto.Width = Unit.Percentage(10)
            CellaProdottoPrezzoSconto.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("prodotto") Then
                CellaProdottoPrezzoSconto.Text = Language("prodotto")
            Else
                CellaProdottoPrezzoSconto.Text = "prodotto"
            End If
            RowProdottoPrezzo.Cells.Add(CellaProdottoPrezzoSconto)
            CellaProdottoPrezzoSconto = New TableCell
            CellaProdottoPrezzoSconto.Width = Unit.Percentage(70)
            ' In edit mode a product line shows its code and description as fixed text. Any other
            ' line type gets the TextProdotto box, filled with the stored description, which the
            ' URL reads for those types.
            If (Request.Item("azione") & "") = "modificarigaproforma" Then
                If RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    CellaProdottoPrezzoSconto.Text &= RigaFatturaProforma.Prodotto & " - " & RigaFatturaProforma.DescrizioneProdotto
                Else
                    Dim TextboxProdotto As New TextBox
                    TextboxProdotto.Width = Unit.Percentage(98)
                    TextboxProdotto.MaxLength = 255
                    TextboxProdotto.CssClass = "InputRed"
                    TextboxProdotto.ID = "TextProdotto"
                    TextboxProdotto.Text = RigaFatturaProforma.DescrizioneProdotto
                    CellaProdottoPrezzoSconto.Controls.Add(TextboxProdotto)
                End If
            Else
                ' When not editing, a "tiporiga" of "2" or blank gets the product search popup.
                ' Its id "RicercaProdotto" is what the URL's "_RicercaProdotto_Hidden" reference
                ' relies on, and it is prefilled from the request on a redraw.
                If Request.Item("tiporiga") & "" = "2" Or Request.Item("tiporiga") & "" = "" Then
                    Dim popup = New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "an_vocidispesa", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                    popup.Width = Unit.Percentage(98)
                    popup.HighLight = True
                    popup.HeightWindow = 500
                    popup.WidthWindow = 1200
                    popup.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    If (Request.Item("prodotto") & "").Trim <> "" Then
                        popup.Value = Request.Item("prodotto")
                    End If
                    CellaProdottoPrezzoSconto.Controls.Add(popup)
                Else
                    ' Any other line type gets a free-text product box limited to 255 characters,
                    ' prefilled from the request.
                    Dim TextboxProdotto As New TextBox
                    TextboxProdotto.Width = Unit.Percentage(98)
                    TextboxProdotto.MaxLength = 255
                    TextboxProdotto.CssClass = "InputRed"
                    TextboxProdotto.ID = "TextProdotto"
                    If (Request.Item("prodotto") & "").Trim <> "" Then
                        TextboxProdotto.Text = Request.Item("prodotto")
                    End If
                    CellaProdottoPrezzoSconto.Controls.Add(TextboxProdotto)
                End If
            End If
            RowProdottoPrezzo.Cells.Add(CellaProdottoPrezzoSconto)
            CellaProdottoPrezzoSconto = New TableCell
            CellaProdottoPrezzoSconto.Width = Unit.Percentage(5)
            CellaProdottoPrezzoSconto.HorizontalAlign = HorizontalAlign.Right
            Dim CheckBoxOmaggio As New HtmlInputCheckBox
            CheckBoxOmaggio.ID = "CheckOmaggio"
            ' The checkbox state uses the same order as checkOmaggio above, first the request,
            ' then the stored line in edit mode, and otherwise unchecked.
            If (Request.Item("checkomaggio") & "").Trim <> "" Then
                CheckBoxOmaggio.Checked = Boolean.Parse(Request.Item("checkomaggio"))
            Else
                If (Request.Item("azione") & "") = "modificarigaproforma" Then
                    CheckBoxOmaggio.Checked = RigaFatturaProforma.Omaggio
                End If
            End If

            ' Clicking the gift box first switches off the window's action and function key lists.
            ' It then posts the current field values with ricalcolaiva=true into the container
            ' named by "container2", so the whole window is rebuilt with a VAT code that matches
            ' the new gift state.
            CheckBoxOmaggio.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlComune & "&ricalcolaiva=true'" & ",'" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowrigafatturaproforma');")
            CellaProdottoPrezzoSconto.Controls.Add(CheckBoxOmaggio)
            RowProdottoPrezzo.Cells.Add(CellaProdottoPrezzoSconto)
            ' The caption cell next to the checkbox completes the first row's four cells, at 10,
            ' 70, 5 and 15 percent.
            CellaProdottoPrezzoSconto = New TableCell
            CellaProdottoPrezzoSconto.Width = Unit.Percentage(15)
            If Language.ContainsKey("omaggio") Then
                CellaProdottoPrezzoSconto.Text &= Language("omaggio")
            Else
                CellaProdottoPrezzoSconto.Text &= "omaggio"
            End If
            RowProdottoPrezzo.Cells.Add(CellaProdottoPrezzoSconto)
            TabellaProdottoPrezzoSconto.Rows.Add(RowProdottoPrezzo)
            RowProdottoPrezzo = New TableRow
            CellaProdottoPrezzoSconto = New TableCell

            CellaProdottoPrezzoSconto.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("iva") Then
                CellaProdottoPrezzoSconto.Text = Language("iva")
            Else
                CellaProdottoPrezzoSconto.Text = "iva"
            End If
            RowProdottoPrezzo.Cells.Add(CellaProdottoPrezzoSconto)
            CellaProdottoPrezzoSconto = New TableCell
            ' The VAT popup searches with a minimum of 1 typed character, sorts by DESCRIZIONE and
            ' shows that field. Its filter limits results to rows of the logged-in company whose
            ' STATO is empty.
            Dim popupIva As New PopUpRicerca.PopupRicerca(Login, "RicercaIva", "an_assogiva", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            popupIva.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            popupIva.Width = Unit.Percentage(25)
            popupIva.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            popupIva.DescriptionField = "DESCRIZIONE"
            popupIva.Filter = "DITTA='" & Login.Azienda & "' AND STATO =''"
            popupIva.orderBy = "DESCRIZIONE"
            popupIva.HighLight = True
            ' The VAT code is chosen in this order. A request value wins unless a recalculation
            ' was asked for. Then comes the stored code in edit mode, then a fresh lookup when
            ' adding a free line, and then a lookup with no client or product for any other
            ' action. During a recalculation the result of the earlier lookup is used.
            If (Request.Item("iva") & "").Trim <> "" AndAlso (Request.Item("ricalcolaiva") & "").Trim <> "true" Then
                popupIva.Value = Request.Item("iva")
            Else
                If (Request.Item("ricalcolaiva") & "").Trim <> "true" Then
                    If (Request.Item("azione") & "") = "modificarigaproforma" Then
                        popupIva.Value = RigaFatturaProforma.CodiceIva
                    ElseIf (Request.Item("azione") & "") = "inseriscirigaliberaproforma" Then
                        Dim RicercaProdotto As String = ""
                        ' CDbl means "2" and "2.0" both count as type 2. Non-numeric text throws
                        ' and is logged by the outer Catch.
                        If (Request.Item("tiporiga") & "").Trim = "" OrElse CDbl((Request.Item("tiporiga") & "").Trim) = 2 Then
                            RicercaProdotto = (Request.Item("prodotto") & "").Trim
                        End If

                        ' For a new line the header's client and its VAT exemption drive the
                        ' default code. The product code only counts for tiporiga 2 or no
                        ' tiporiga, and stays empty otherwise.
                        AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(DBData, TestataFattura.ClienteFatturazione, "", RicercaProdotto, TestataFattura.EsenzioneIVA, checkOmaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Fattura)
                        popupIva.Value = AssoggettamentoFiscale.Codice
                    Else
                        ' Actions other than edit and free-line insert, such as
                        ' "modificarigaintransito", look up a default with an empty client, empty
                        ' product and zero exemption, so only the gift flag can change the result.
                        AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(DBData, "", "", "", 0, checkOmaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Fattura)
                        popupIva.Value = AssoggettamentoFiscale.Codice
                    End If
                Else
                    ' This takes the code from the recalculation lookup. If that lookup's branch
                    ' was not reached, the object is still the blank one created before it.
                    popupIva.Value = AssoggettamentoFiscale.Codice
                End If
            End If
            CellaProdottoPrezzoSconto.Controls.Add(popupIva)
            RowProdottoPrezzo.Cells.Add(CellaProdottoPrezzoSconto)
            ' The two empty cells pad the VAT row to the same four cells as the product row above.
            CellaProdottoPrezzoSconto = New TableCell
            CellaProdottoPrezzoSconto.VerticalAlign = VerticalAlign.Bottom

            RowProdottoPrezzo.Cells.Add(CellaProdottoPrezzoSconto)
            CellaProdottoPrezzoSconto = New TableCell
            CellaProdottoPrezzoSconto.VerticalAlign = VerticalAlign.Bottom

            RowProdottoPrezzo.Cells.Add(CellaProdottoPrezzoSconto)
            TabellaProdottoPrezzoSconto.Rows.Add(RowProdottoPrezzo)

            cellaIntestazioneRigaFattura.Controls.Add(TabellaProdottoPrezzoSconto)
            RowIntestazioneRigaFattura.Cells.Add(cellaIntestazioneRigaFattura)
            TabellaModifiche.Rows.Add(RowIntestazioneRigaFattura)
            Dim NotaRigaFattura As PWKernel.FunzioniCommenti.Nota = Nothing
            ' A key of -1 marks "no note". The later checks for Chiave > 0 then leave the note
            ' fields empty unless a stored note is found.
            NotaRigaFattura.Chiave = -1

            Dim TextboxModifica As TextBox

#Region "nota"
            ' The loop assigns the first note in the list and leaves at once, so only the first
            ' stored note of an edited line is used.
            If (Request.Item("azione") & "") = "modificarigaproforma" Then
                If RigaFatturaProforma.ListaNote.Count > 0 Then
                    For Each NotaRigaFattura In RigaFatturaProforma.ListaNote
                        Exit For
                    Next
                End If
            End If
            ' The note row is drawn only when adding a free line, and the URL sends "nota" and
            ' "riportanotasufattura" only in the same mode.
            If (Request.Item("azione") & "") = "inseriscirigaliberaproforma" Then
                RowIntestazioneRigaFattura = New TableRow
                cellaIntestazioneRigaFattura = New TableCell

                TabellaProdottoPrezzoSconto = New Table
                TabellaProdottoPrezzoSconto.CellPadding = 0
                TabellaProdottoPrezzoSconto.CellSpacing = 0
                TabellaProdottoPrezzoSconto.Width = Unit.Percentage(100)
                Dim RowNota As New TableRow
                Dim CellaColonnaNota As New TableCell
                CellaColonnaNota.Width = Unit.Percentage(10)
                CellaColonnaNota.Attributes.Add("Style", "padding-left:5px")
                CellaColonnaNota.VerticalAlign = VerticalAlign.Top

                If Language.ContainsKey("nota") Then
                    CellaColonnaNota.Text = Language("nota")
                Else
                    CellaColonnaNota.Text = "nota"
                End If
                RowNota.Cells.Add(CellaColonnaNota)

                CellaColonnaNota = New TableCell
                CellaColonnaNota.Width = Unit.Percentage(70)
                CellaColonnaNota.VerticalAlign = VerticalAlign.Top
                TextboxModifica = New TextBox
                TextboxModifica.ID = "TextModificaNota"
                TextboxModifica.MaxLength = 8000
                TextboxModifica.CssClass = "InputWhite"
                TextboxModifica.Width = Unit.Percentage(98)
                TextboxModifica.TextMode = TextBoxMode.MultiLine
                TextboxModifica.Rows = 3
                Utility.AssegnaAttributiTextNota(TextboxModifica)
                ' A non-blank request note wins and is URL-decoded once to undo the extra escape
                ' layer added by the client. Otherwise the first stored note is used.
                If (Request.Item("nota") & "").Trim <> "" Then
                    TextboxModifica.Text = System.Web.HttpUtility.UrlDecode(Request.Item("nota"))
                Else
                    If NotaRigaFattura.Chiave > 0 Then
                        TextboxModifica.Text = NotaRigaFattura.Nota
                    End If
                End If
                ' While typing, the "report on invoice" box is ticked whenever the note is not
                ' empty and cleared when it is empty, so the flag follows the note unless the user
                ' changes it afterwards.
                TextboxModifica.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextModificaNota').value !=''){$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = false}")
                CellaColonnaNota.Controls.Add(TextboxModifica)
                RowNota.Cells.Add(CellaColonnaNota)

                CellaColonnaNota = New TableCell
                CellaColonnaNota.Width = Unit.Percentage(20)
                CellaColonnaNota.VerticalAlign = VerticalAlign.Top
                Link = New Label
                Link.Text = " "
                If Language.ContainsKey("riportasufattura") Then
                    Link.Text &= Language("riportasufattura")
                Else
                    Link.Text &= "riportasufattura"
                End If
                Link.Text &= " "
                CellaColonnaNota.Controls.Add(Link)
                Dim CheckRiportaNotaSuFattura As New HtmlInputCheckBox
                CheckRiportaNotaSuFattura.ID = "CheckModificaRiportaNotaSuFattura"
                ' The flag comes from the request first. Otherwise it comes from the stored note's
                ' RIPORTASUFATTURA code field, which Boolean.Parse requires to read "true" or
                ' "false".
                If (Request.Item("riportanotasufattura") & "").Trim <> "" Then
                    CheckRiportaNotaSuFattura.Checked = Boolean.Parse(Request.Item("riportanotasufattura"))
                Else
                    If NotaRigaFattura.Chiave > 0 Then
                        CheckRiportaNotaSuFattura.Checked = Boolean.Parse(NotaRigaFattura.CampiCodice("RIPORTASUFATTURA"))
                    End If
                End If
                CellaColonnaNota.Controls.Add(CheckRiportaNotaSuFattura)
                RowNota.Cells.Add(CellaColonnaNota)

                TabellaProdottoPrezzoSconto.Rows.Add(RowNota)
                cellaIntestazioneRigaFattura.Controls.Add(TabellaProdottoPrezzoSconto)
                RowIntestazioneRigaFattura.Cells.Add(cellaIntestazioneRigaFattura)
                TabellaModifiche.Rows.Add(RowIntestazioneRigaFattura)
            End If
#End Region

#Region "riferimenti"
            ' The references row is drawn in every mode.
            RowIntestazioneRigaFattura = New TableRow
            cellaIntestazioneRigaFattura = New TableCell

            TabellaProdottoPrezzoSconto = New Table
            TabellaProdottoPrezzoSconto.CellPadding = 0
            TabellaProdottoPrezzoSconto.CellSpacing = 0
            TabellaProdottoPrezzoSconto.Width = Unit.Percentage(100)
            Dim RowRiferimenti As New TableRow
            Dim CellaColonnaRiferimenti As New TableCell
            CellaColonnaRiferimenti.Width = Unit.Percentage(10)
            CellaColonnaRiferimenti.Attributes.Add("Style", "padding-left:5px")
            CellaColonnaRiferimenti.VerticalAlign = VerticalAlign.Top

            If Language.ContainsKey("riferimenti") Then
                CellaColonnaRiferimenti.Text = Language("riferimenti")
            Else
                CellaColonnaRiferimenti.Text = "riferimenti"
            End If
            RowRiferimenti.Cells.Add(CellaColonnaRiferimenti)

            CellaColonnaRiferimenti = New TableCell
            CellaColonnaRiferimenti.Width = Unit.Percentage(70)
            Dim TextboxRiferimenti As New TextBox
            TextboxRiferimenti.ID = "TextRiferimenti"
            TextboxRiferimenti.CssClass = "InputWhite"
            TextboxRiferimenti.Width = Unit.Percentage(98)
            TextboxRiferimenti.TextMode = TextBoxMode.MultiLine
            TextboxRiferimenti.Rows = 2
            TextboxRiferimenti.MaxLength = 255
            ' Request text wins, then the stored references of a line with a valid key, filtered
            ' through ValidateString as free text.
            If (Request.Item("riferimenti") & "").Trim <> "" Then
                TextboxRiferimenti.Text = Request.Item("riferimenti")
            ElseIf RigaFatturaProforma.Chiave > 0 Then
                TextboxRiferimenti.Text = Utility.ValidateString(RigaFatturaProforma.Riferimenti, TelnoVan.TelnoVan.MatchType.TestoLibero)
            End If
            ' A box that already holds references is taken out of the tab order, so keyboard users
            ' move past fields that are already filled.
            If (TextboxRiferimenti.Text & "").Trim <> "" Then
                TextboxRiferimenti.TabIndex = -1
            End If
            CellaColonnaRiferimenti.Controls.Add(TextboxRiferimenti)
            RowRiferimenti.Cells.Add(CellaColonnaRiferimenti)
            Dim SelDataRiferimenti As SelezionaData.SelezionaData
            CellaColonnaRiferimenti = New TableCell
            CellaColonnaRiferimenti.Width = Unit.Percentage(20)
            CellaColonnaRiferimenti.VerticalAlign = VerticalAlign.Top
            ' The selector's id "SelDataRiferimenti" produces the _Anno, _Mese and _Giorno
            ' elements that the URL reads and pads.
            SelDataRiferimenti = New SelezionaData.SelezionaData(Login, "SelDataRiferimenti", Me.ClientID & "_Container5", False)
            SelDataRiferimenti.Width = Unit.Percentage(90)

            ' The date is parsed only when Utility.IsDate accepts the text, first from the request
            ' and then from the stored line. Otherwise the selector stays empty.
            If Utility.IsDate(Request.Item("datariferimenti") & "") Then
                SelDataRiferimenti.Parse(Request.Item("datariferimenti"))
            Else
                If RigaFatturaProforma.Chiave > 0 Then
                    If Utility.IsDate(RigaFatturaProforma.DataRiferimenti) Then
                        SelDataRiferimenti.Parse(RigaFatturaProforma.DataRiferimenti)
                    End If
                End If
            End If
            ' A year above zero means a date was loaded, and as with the references box, the
            ' selector then leaves the tab order.
            If SelDataRiferimenti.Year > 0 Then
                SelDataRiferimenti.TabIndex = -1
            End If
            CellaColonnaRiferimenti.Controls.Add(SelDataRiferimenti)
            RowRiferimenti.Cells.Add(CellaColonnaRiferimenti)
            TabellaProdottoPrezzoSconto.Rows.Add(RowRiferimenti)
            cellaIntestazioneRigaFattura.Controls.Add(TabellaProdottoPrezzoSconto)
            RowIntestazioneRigaFattura.Cells.Add(cellaIntestazioneRigaFattura)
            TabellaModifiche.Rows.Add(RowIntestazioneRigaFattura)
#End Region

#Region "blank row"
            ' This row has a single padded cell with no content and serves as vertical spacing.
            RowIntestazioneRigaFattura = New TableRow
            cellaIntestazioneRigaFattura = New TableCell
            cellaIntestazioneRigaFattura.Attributes.Add("style", "padding:5px")
            RowIntestazioneRigaFattura.Cells.Add(cellaIntestazioneRigaFattura)
            TabellaModifiche.Rows.Add(RowIntestazioneRigaFattura)
#End Region

            ' octTab holds the onchange handler attached to the price box and to all ten discount
            ' boxes. It passes the client ids of the price, discounts 1 to 9, the NC discount and
            ' the total cell to CalcolaValoreRiga, with the number of value decimals, so the total
            ' is recomputed in the browser after each change.
            Dim octTab As String = "CalcolaValoreRiga('" & Me.ClientID & "_TextModificaPrezzo','" & Me.ClientID & "_TextModificaSconto1','" & Me.ClientID & "_TextModificaSconto2','" & Me.ClientID & "_TextModificaSconto3','" & Me.ClientID & "_TextModificaSconto4','" & Me.ClientID & "_TextModificaSconto5','" & Me.ClientID & "_TextModificaSconto6','" & Me.ClientID & "_TextModificaSconto7','" & Me.ClientID & "_TextModificaSconto8','" & Me.ClientID & "_TextModificaSconto9','" & Me.ClientID & "_TextModificaScontoNC','" & Me.ClientID & "_CellPrezzoFinale'," & NumeroDecimaliValori & ",0,null,null,null);"

            cella.Controls.Add(TabellaModifiche)

            row.Cells.Add(cella)
            cella = New TableCell

            Dim TabellaPrezzoScontoTotale As New Table
            TabellaPrezzoScontoTotale.CssClass = "CoolGridSmall"
            TabellaPrezzoScontoTotale.CellPadding = 0
            TabellaPrezzoScontoTotale.CellSpacing = 0
            TabellaPrezzoScontoTotale.Width = Unit.Percentage(100)
            Dim RowPrezzoSconto As New TableRow
            RowPrezzoSconto.CssClass = "HeaderRow"
            Dim CellaPrezzoSconto As New TableCell

            If Language.ContainsKey("valori") Then
                CellaPrezzoSconto.Text &= Language("valori")
            Else
                CellaPrezzoSconto.Text &= "valori"
            End If

            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)

            CellaPrezzoSconto = New TableCell

            If Language.ContainsKey("suriga") Then
                CellaPrezzoSconto.Text &= Language("suriga")
            Else
                CellaPrezzoSconto.Text &= "suriga"
            End If

            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            CellaPrezzoSconto.Width = Unit.Percentage(20)
            CellaPrezzoSconto.Text = "Pr."
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)

            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            CellaPrezzoSconto.Width = Unit.Percentage(40)
            Link = New Label
            Link.Width = Unit.Pixel(25)
            ' The currency label is filled only in edit mode, from the stored line. For a new line
            ' it stays empty.
            If (Request.Item("azione") & "") = "modificarigaproforma" Then
                Link.Text = RigaFatturaProforma.Valuta
            End If

            CellaPrezzoSconto.Controls.Add(Link)
            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaPrezzo"
            ' Each keystroke calls CheckTextBoxValue with 'decimal' on the box, and a change of
            ' value then runs the octTab total recalculation.
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)
            TextboxModifica.CssClass = "InputRedRight"
            TextboxModifica.Width = Unit.Pixel(80)
            ' A zero price leaves the box empty rather than showing 0. Math.Round on a Decimal
            ' rounds halves to even, so 10.125 with two value decimals shows as 10.12.
            If Prezzo <> 0 Then
                TextboxModifica.Text = Math.Round(Prezzo, NumeroDecimaliValori)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)

            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc1") Then
                CellaPrezzoSconto.Text = Language("sc1")
            Else
                CellaPrezzoSconto.Text = "sc1"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto1"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            ' Discounts are shown only when greater than zero, so zero or negative values leave
            ' the box empty. With two discount decimals, 12.345 becomes 12.34 because halves round
            ' to even.
            If CDec(Sconto1) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto1, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc2") Then
                CellaPrezzoSconto.Text = Language("sc2")
            Else
                CellaPrezzoSconto.Text = "sc2"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto2"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(Sconto2) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto2, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)


            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc3") Then
                CellaPrezzoSconto.Text = Language("sc3")
            Else
                CellaPrezzoSconto.Text = "sc3"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto3"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(Sconto3) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto3, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc4") Then
                CellaPrezzoSconto.Text = Language("sc4")
            Else
                CellaPrezzoSconto.Text = "sc4"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto4"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(Sconto4) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto4, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc5") Then
                CellaPrezzoSconto.Text = Language("sc5")
            Else
                CellaPrezzoSconto.Text = "sc5"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto5"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(Sconto5) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto5, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc6") Then
                CellaPrezzoSconto.Text = Language("sc6")
            Else
                CellaPrezzoSconto.Text = "sc6"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto6"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(Sconto6) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto6, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc7") Then
                CellaPrezzoSconto.Text = Language("sc7")
            Else
                CellaPrezzoSconto.Text = "sc7"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto7"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(Sconto7) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto7, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc8") Then
                CellaPrezzoSconto.Text = Language("sc8")
            Else
                CellaPrezzoSconto.Text = "sc8"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto8"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(Sconto8) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto8, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            If Language.ContainsKey("sc9") Then
                CellaPrezzoSconto.Text = Language("sc9")
            Else
                CellaPrezzoSconto.Text = "sc9"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaSconto9"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(Sconto9) > 0 Then
                TextboxModifica.Text = Math.Round(Sconto9, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            ' The NC discount row gets the extra BlueCell class. Unlike discounts 1 to 9, it is
            ' absent from the server-side total but is passed to the browser recalculation.
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore BlueCell"
            If Language.ContainsKey("scnc") Then
                CellaPrezzoSconto.Text = Language("scnc")
            Else
                CellaPrezzoSconto.Text = "scnc"
            End If
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            Link = New Label
            Link.Width = Unit.Pixel(25)
            Link.Text = " % "
            CellaPrezzoSconto.Controls.Add(Link)

            TextboxModifica = New TextBox
            TextboxModifica.ID = "TextModificaScontoNC"
            TextboxModifica.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextboxModifica.Attributes.Add("onchange", octTab)

            TextboxModifica.CssClass = "InputWhiteRight"
            TextboxModifica.Width = Unit.Pixel(80)
            If CDec(ScontoNC) > 0 Then
                TextboxModifica.Text = Math.Round(ScontoNC, NumeroDecimaliSconti)
            End If
            CellaPrezzoSconto.Controls.Add(TextboxModifica)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)

            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            ' totale

            RowPrezzoSconto = New TableRow
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            CellaPrezzoSconto.Text = "Tot"
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)
            CellaPrezzoSconto = New TableCell
            CellaPrezzoSconto.CssClass = "CellaBordataInferiore"
            CellaPrezzoSconto.HorizontalAlign = HorizontalAlign.Right
            ' The id CellPrezzoFinale is the target named in octTab. The text is set to the "N"
            ' format with NumeroDecimaliValori decimals, so with 2 decimals 1234.5 shows with
            ' group separators and two decimals, such as 1,234.50 in an English culture.
            CellaPrezzoSconto.ID = "CellPrezzoFinale"
            CellaPrezzoSconto.Text = 0
            CellaPrezzoSconto.Text = TotaleRiga.ToString("N" & NumeroDecimaliValori)
            RowPrezzoSconto.Cells.Add(CellaPrezzoSconto)

            TabellaPrezzoScontoTotale.Rows.Add(RowPrezzoSconto)

            cella.Controls.Add(TabellaPrezzoScontoTotale)

            cella.Width = Unit.Percentage(18)
            row.Cells.Add(cella)
            Tabella.Rows.Add(row)

            Dim LockRecord As New TelnoVan.TelnoVan.RecordLock
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda
            ' When the line belongs to an invoice, ImpostaModalitaFattureProforma decides the mode
            ' for that key using LockRecord. The confirm button appears only in Edit mode, so in
            ' any other mode the window is shown without a way to save.
            If Request.Item("chiavefattura") & "" <> "" Then
                Modalita = FunzioniFattureProforma.ImpostaModalitaFattureProforma(Request.Item("chiavefattura"), LockRecord, "")
                If Modalita = TelnoVan.TelnoVan.ModalitaScheda.Edit Then
                    row = New TableRow
                    cella = New TableCell
                    cella.ColumnSpan = 2
                    cella.HorizontalAlign = HorizontalAlign.Right
                    Dim Button As New HtmlInputButton
                    Button.ID = "ButtonConferma"
                    Button.Attributes.Add("class", "ButtonBlue")
                    ' Confirm posts the same field values as the gift checkbox, but with
                    ' confirmato=true instead of ricalcolaiva=true. This lets the next request
                    ' tell a save apart from a redraw.
                    Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlComune & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowrigafatturaproforma');")
                    If Language.ContainsKey("conferma") Then
                        Button.Value = Language("conferma")
                    Else
                        Button.Value = "conferma"
                    End If

                    cella.Controls.Add(Button)
                    row.Cells.Add(cella)
                    Tabella.Rows.Add(row)
                End If
            Else
                ' Without an invoice key the mode is set for key 0, and the button appears only
                ' for the "modificarigaintransito" action, whatever that mode returns.
                Modalita = FunzioniFattureProforma.ImpostaModalitaFattureProforma(0, LockRecord, "")
                If Request.Item("azione") & "" = "modificarigaintransito" Then
                    row = New TableRow
                    cella = New TableCell
                    cella.ColumnSpan = 2
                    cella.HorizontalAlign = HorizontalAlign.Right
                    Dim Button As New HtmlInputButton
                    Button.ID = "ButtonConferma"
                    Button.Attributes.Add("class", "ButtonBlue")
                    Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & UrlComune & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowrigafatturaproforma');")
                    If Language.ContainsKey("conferma") Then
                        Button.Value = Language("conferma")
                    Else
                        Button.Value = "conferma"
                    End If
                    cella.Controls.Add(Button)
                    row.Cells.Add(cella)
                    Tabella.Rows.Add(row)
                End If
            End If
            ' The table is added only after every field has been built. An exception anywhere
            ' above therefore leaves out the whole form and keeps only the heading added at the
            ' start.
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            ' Errors are logged with the current user and not rethrown, so the caller gets no sign
            ' that the form was not built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
