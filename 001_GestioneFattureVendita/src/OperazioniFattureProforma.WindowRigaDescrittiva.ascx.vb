' Builds the pop-up form for adding or editing a descriptive line on a proforma invoice, and
' checks the values that such a form posts back. The builder fills the window with a table of
' input controls. Each field is filled from the current request first and, in edit mode, from the
' stored line. It also assembles a client-side URL that the confirm button sends via AjaxExecute
' with confermato=true. The validation function returns either an empty string or the message key
' of the first rule that fails.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

#Region " ***** Fatture Proforma ***** "

    ''' <summary>
    ''' Runs the shared header builder, then nests tables (outer content table, inner table, one
    ''' small table per row) holding product, unit and quantity, an optional note, and references
    ''' with a date. Ends with a confirm button that appears only while the invoice is locked for
    ''' editing.
    ''' </summary>
    Private Sub GeneraWindowRigaFatturaProformaDescrittiva_Tabella(ByRef DBData As OdbcConnection, ByRef RigaFatturaProforma As PWKernel.FunzioniFattureProforma.RigaFatturaProforma, ByRef Window As WebWindow.WebWindow)
        Try
            Dim url As String
            Dim TableContenuto As Global.System.Web.UI.WebControls.Table
            Dim RowContenuto As TableRow
            Dim CellContenuto As TableCell
            Dim TableInterno As Table
            Dim TableRowInterno As TableRow
            Dim TableCellInterna As TableCell
            Dim TableCella As Table
            Dim TableRowCella As TableRow
            Dim TableCellCella As TableCell
            Dim TextProdottoDescrizione As TextBox
            Dim TextUM As TextBox
            Dim PopUpUM As PopUpRicerca.PopupRicerca
            Dim SelDataModificaRiferimenti As SelezionaData.SelezionaData
            Dim Nota As PWKernel.FunzioniCommenti.Nota
            Dim CheckBoxNota As HtmlControls.HtmlInputCheckBox

            ' The header is added to Window before TableContenuto, so it renders above the form.
            GeneraWindowRigaFatturaProforma_Tabella_Intestazione(Window, RigaFatturaProforma)

            ' The url is a fragment of a single-quoted JavaScript string literal, not a finished
            ' URL. Each "'+ expr +'" piece closes the literal, splices in a browser expression and
            ' reopens it. Field values are therefore read when the button is clicked, not when the
            ' page is built.
            url = "app=" & Utility.ValidateString(Request("app"), TelnoVan.TelnoVan.MatchType.JS)
            url = url & "&page=" & Utility.ValidateString(Request("page"), TelnoVan.TelnoVan.MatchType.JS)
            url = url & "&azione=" & Utility.ValidateString(Request("azione"), TelnoVan.TelnoVan.MatchType.JS)
            ' The row key comes from the request at build time and is escaped for a JavaScript
            ' context before being embedded, while the parameters after it are read live from the
            ' form.
            url = url & "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(Request("chiaveriga"), TelnoVan.TelnoVan.MatchType.JS) & "')+'"
            ' Reads a hidden element whose ID comes from this control's ClientID plus "SelUM", the
            ' ID given to the unit-of-measure popup below.
            url = url & "&um='+ encodeURIComponent($('" & Me.ClientID & "_SelUM_Hidden').value)+'"
            url = url & "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaQuantita').value)+'"
            url = url & "&riferimenti='+encodeURIComponent($('" & Me.ClientID & "_TextModificaRiferimenti').value)+'"
            ' Sends the reference date as a digit string: the year padded to 4 digits, then month
            ' and day padded to 2 each. That eight-digit shape is what the date parsing and the
            ' validation below expect.
            url = url & "&datariferimenti=' + PadLeftNumber($('" & Me.ClientID & "_SelDataModificaRiferimenti_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataModificaRiferimenti_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataModificaRiferimenti_Giorno').value, 2) +'"

            ' The note and its "report on invoice" flag are sent only for the insert action,
            ' matching the note row that is built only in that case.
            If Request("azione") = "inseriscirigaliberaproforma" Then
                url = url & "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked)+'"
                ' The note is encoded twice (encodeURIComponent then escape), and the form applies
                ' one extra UrlDecode when refilling the note box from the request.
                url = url & "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextModificaNota').value)) +'"
            End If
            url = url & "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"

            If Request("azione") = "modificarigaproforma" Then
                GeneraUrl(url, True, False, True)
            Else
                GeneraUrl(url, True, False, True)
            End If

            TableContenuto = New Global.System.Web.UI.WebControls.Table
            TableContenuto.CssClass = "InTable"
            TableContenuto.Width = Unit.Percentage(100)
            TableContenuto.CellPadding = 2
            TableContenuto.CellSpacing = 0

            RowContenuto = New TableRow()
            CellContenuto = New TableCell()

            CellContenuto.Width = Unit.Percentage(100)
            CellContenuto.VerticalAlign = VerticalAlign.Top

            TableInterno = New Table()
            TableInterno.Width = Unit.Percentage(100)
            TableInterno.CellPadding = 0
            TableInterno.CellSpacing = 0
            TableInterno.Width = Unit.Percentage(100)

            '******* Header
            TableRowInterno = New TableRow()
            TableRowInterno.CssClass = "HeaderRow"
            TableCellInterna = New TableCell()

            TableCellInterna.Text = "Informazioni riga Fattura"
            TableRowInterno.Cells.Add(TableCellInterna)
            TableInterno.Rows.Add(TableRowInterno)

            '******* Testata
            TableRowInterno = New TableRow()
            TableCellInterna = New TableCell()
            TableCellInterna.VerticalAlign = VerticalAlign.Top

            TableCella = New Table()
            TableCella.CellPadding = 0
            TableCella.CellSpacing = 0
            TableCella.Width = Unit.Percentage(100)

            TableRowCella = New TableRow()
            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(10)
            TableCellCella.Attributes.Add("Style", "padding-left:5px")
            ' Each label is looked up in the Language dictionary, and the bare key is shown when
            ' no translation exists. The same pattern repeats for every label below.
            If Language.ContainsKey("prodotto") Then
                TableCellCella.Text = Language("prodotto")
            Else
                TableCellCella.Text = "prodotto"
            End If
            TableRowCella.Cells.Add(TableCellCella)

            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(90)

            TextProdottoDescrizione = New TextBox()
            TextProdottoDescrizione.Width = Unit.Percentage(76)
            TextProdottoDescrizione.MaxLength = 255
            TextProdottoDescrizione.CssClass = "InputRed"
            TextProdottoDescrizione.ID = "TextProdotto"
            ' A value present in the request takes precedence. The stored line is used only when
            ' the request has none and the action is modificarigaproforma, so an insert with no
            ' request value leaves the box empty.
            If Not (Request("prodotto") Is Nothing OrElse Request("prodotto").Trim() = "") Then
                TextProdottoDescrizione.Text = Request("prodotto")
            Else
                If Request("azione") = "modificarigaproforma" Then
                    TextProdottoDescrizione.Text = RigaFatturaProforma.DescrizioneProdotto
                End If
            End If

            TableCellCella.Controls.Add(TextProdottoDescrizione)

            TableRowCella.Cells.Add(TableCellCella)
            TableCella.Rows.Add(TableRowCella)
            TableCellInterna.Controls.Add(TableCella)
            TableRowInterno.Cells.Add(TableCellInterna)
            TableInterno.Rows.Add(TableRowInterno)

            TableRowInterno = New TableRow()
            TableCellInterna = New TableCell()
            TableCellInterna.VerticalAlign = VerticalAlign.Top

            TableCella = New Table()
            TableCella.CellPadding = 0
            TableCella.CellSpacing = 0
            TableCella.Width = Unit.Percentage(100)

            TableRowCella = New TableRow()
            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(10)
            TableCellCella.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("quantita") Then
                TableCellCella.Text = Language("quantita")
            Else
                TableCellCella.Text = "quantita"
            End If
            TableRowCella.Cells.Add(TableCellCella)

            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(10)
            TableCellCella.HorizontalAlign = HorizontalAlign.Center

            ' The unit-of-measure search popup gets ID "SelUM" and two container IDs built from
            ' this control's ClientID. Autocomplete starts after one typed character, and the
            ' option list is capped at NumeroRigheAutocompletamento.
            PopUpUM = New PopUpRicerca.PopupRicerca(Login, "SelUM", "an_unitmisura", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopUpUM.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            PopUpUM.Width = Unit.Percentage(98)
            PopUpUM.NumeroMinimoCaratteriXAutocompletamentoValue = 1

            If (Request("um") Is Nothing OrElse Request("um").Trim() = "") Then
                If Request("azione") = "modificarigaproforma" Then
                    PopUpUM.Value = RigaFatturaProforma.UnitaMisura
                End If
            Else
                PopUpUM.Value = Request("um")
            End If
            PopUpUM.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            TableCellCella.Controls.Add(PopUpUM)
            TableRowCella.Cells.Add(TableCellCella)

            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(20)

            TextUM = New TextBox()
            TextUM.ID = "TextModificaQuantita"
            TextUM.CssClass = "InputWhite"
            TextUM.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextUM.Width = Unit.Percentage(98)
            If Not (Request("quantita") Is Nothing OrElse Request("quantita").Trim() = "") Then
                ' Commas become dots before parsing with FormatoDecimali, then the value is
                ' rounded to NumeroDecimaliQuantita places. For example "3,456" with 2 places
                ' becomes 3.46. Text that does not parse throws, and the Catch below logs it.
                TextUM.Text = Math.Round(Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
            Else
                If Request("azione") = "modificarigaproforma" Then
                    TextUM.Text = Math.Round(RigaFatturaProforma.Quantita, NumeroDecimaliQuantita)
                End If
            End If
            TableCellCella.Controls.Add(TextUM)
            TableRowCella.Cells.Add(TableCellCella)

            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(70)
            TableCellCella.Attributes.Add("Style", "padding-left:5px")
            TableCellCella.CssClass = "BlueCell"
            ' This label is placed beside the quantity box in a BlueCell-styled cell.
            If Language.ContainsKey("quantitanonobbligatoria") Then
                TableCellCella.Text = Language("quantitanonobbligatoria")
            Else
                TableCellCella.Text = "quantitanonobbligatoria"
            End If
            TableRowCella.Cells.Add(TableCellCella)

            TableCella.Rows.Add(TableRowCella)
            TableCellInterna.Controls.Add(TableCella)
            TableRowInterno.Cells.Add(TableCellInterna)
            TableInterno.Rows.Add(TableRowInterno)

            ' Chiave = -1 marks "no stored note". The checks further on read note text and flag
            ' only when Chiave is above zero.
            Nota = New PWKernel.FunzioniCommenti.Nota()
            Nota.Chiave = -1
            If Request("azione") = "modificarigaproforma" Then
                If RigaFatturaProforma.ListaNote.Count > 0 Then
                    ' The loop exits on its first pass, so Nota becomes the first element of
                    ' ListaNote, and any further notes are ignored.
                    For Each Nota In RigaFatturaProforma.ListaNote
                        Exit For
                    Next
                End If
            End If

            If Request("azione") = "inseriscirigaliberaproforma" Then

                TableRowInterno = New TableRow()
                TableCellInterna = New TableCell()

                TableCella = New Table()
                TableCella.CellPadding = 0
                TableCella.CellSpacing = 0
                TableCella.Width = Unit.Percentage(100)

                TableRowCella = New TableRow()
                TableCellCella = New TableCell()
                TableCellCella.Width = Unit.Percentage(10)
                TableCellCella.Attributes.Add("Style", "padding-left:5px")
                TableCellCella.VerticalAlign = VerticalAlign.Top
                If Language.ContainsKey("nota") Then
                    TableCellCella.Text = Language("nota")
                Else
                    TableCellCella.Text = "nota"
                End If
                TableRowCella.Cells.Add(TableCellCella)

                TableCellCella = New TableCell()
                TableCellCella.Width = Unit.Percentage(70)
                TableCellCella.VerticalAlign = VerticalAlign.Top
                TextUM = New TextBox()
                TextUM.ID = "TextModificaNota"
                ' A multi-line TextBox renders as a textarea, for which browsers ignore MaxLength.
                ' The 8000 limit is therefore not enforced by the rendered HTML itself.
                TextUM.MaxLength = 8000
                TextUM.CssClass = "InputWhite"
                TextUM.Width = Unit.Percentage(98)
                TextUM.TextMode = TextBoxMode.MultiLine
                TextUM.Rows = 3
                Utility.AssegnaAttributiTextNota(TextUM)
                If Not (Request("nota") Is Nothing OrElse Request("nota").Trim() = "") Then
                    ' The request value is decoded once more here to undo the extra escape applied
                    ' by the client script.
                    TextUM.Text = System.Web.HttpUtility.UrlDecode(Request("nota"))
                Else
                    If Nota.Chiave > 0 Then
                        TextUM.Text = Nota.Nota
                    End If
                End If
                ' On each key release the script ticks the report-on-invoice checkbox when the
                ' note is non-empty and clears it when the note is emptied.
                TextUM.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextModificaNota').value !=''){$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = false}")
                TableCellCella.Controls.Add(TextUM)
                TableRowCella.Cells.Add(TableCellCella)

                TableCellCella = New TableCell()
                TableCellCella.Width = Unit.Percentage(20)
                TableCellCella.VerticalAlign = VerticalAlign.Top

                Dim LBLSpace As New Label()
                LBLSpace.Text = " "
                If Language.ContainsKey("riportasufattura") Then
                    LBLSpace.Text &= Language("riportasufattura")
                Else
                    LBLSpace.Text &= "riportasufattura"
                End If
                LBLSpace.Text &= " "
                TableCellCella.Controls.Add(LBLSpace)

                CheckBoxNota = New HtmlControls.HtmlInputCheckBox()
                CheckBoxNota.ID = "CheckModificaRiportaNotaSuFattura"
                If Not (Request("riportanotasufattura") Is Nothing OrElse Request("riportanotasufattura").Trim() = "") Then
                    ' Boolean.Parse accepts only "True"/"False" in any case. The client sends the
                    ' checkbox's checked state as "true"/"false", so it parses; any other text
                    ' throws and is logged by the Catch.
                    CheckBoxNota.Checked = Boolean.Parse(Request("riportanotasufattura"))
                Else
                    If Nota.Chiave > 0 Then
                        ' The stored flag is read from the note's RIPORTASUFATTURA code field and
                        ' must also be "True" or "False".
                        CheckBoxNota.Checked = Boolean.Parse(Nota.CampiCodice("RIPORTASUFATTURA"))
                    End If
                End If
                TableCellCella.Controls.Add(CheckBoxNota)
                TableRowCella.Cells.Add(TableCellCella)

                TableCella.Rows.Add(TableRowCella)
                TableCellInterna.Controls.Add(TableCella)
                TableRowInterno.Cells.Add(TableCellInterna)
                TableInterno.Rows.Add(TableRowInterno)

            End If

            ' TableInterno is attached here, yet the reference row is appended to it afterwards.
            ' This still works because the same Table object is shared, and everything it holds
            ' renders when the page is output.
            CellContenuto.Controls.Add(TableInterno)
            RowContenuto.Cells.Add(CellContenuto)
            TableContenuto.Rows.Add(RowContenuto)

            '******* Data di riferimento
            TableRowInterno = New TableRow()
            TableCellInterna = New TableCell()

            TableCella = New Table()
            TableCella.CellPadding = 0
            TableCella.CellSpacing = 0
            TableCella.Width = Unit.Percentage(100)

            TableRowCella = New TableRow()
            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(10)
            TableCellCella.Attributes.Add("Style", "padding-left:5px")
            TableCellCella.VerticalAlign = VerticalAlign.Top
            If Language.ContainsKey("riferimenti") Then
                TableCellCella.Text = Language("riferimenti")
            Else
                TableCellCella.Text = "riferimenti"
            End If
            TableRowCella.Cells.Add(TableCellCella)

            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(70)
            TextUM = New TextBox()
            TextUM.ID = "TextModificaRiferimenti"
            TextUM.CssClass = "InputWhite"
            TextUM.Width = Unit.Percentage(98)
            TextUM.TextMode = TextBoxMode.MultiLine
            TextUM.Rows = 2
            TextUM.MaxLength = 255
            If Not (Request("riferimenti") Is Nothing OrElse Request("riferimenti").Trim() = "") Then
                TextUM.Text = Request("riferimenti")
            Else
                If Request("azione") = "modificarigaproforma" Then
                    ' Stored references are shown as stored; the box encodes them when rendered.
                    TextUM.Text = RigaFatturaProforma.Riferimenti
                End If
            End If
            Utility.AssegnaAttributiTextNota(TextUM)
            TableCellCella.Controls.Add(TextUM)
            TableRowCella.Cells.Add(TableCellCella)

            TableCellCella = New TableCell()
            TableCellCella.Width = Unit.Percentage(20)
            TableCellCella.VerticalAlign = VerticalAlign.Top

            ' The date selector's ID determines the element IDs ending in _Anno, _Mese and _Giorno
            ' that the client URL reads.
            SelDataModificaRiferimenti = New SelezionaData.SelezionaData(Login, "SelDataModificaRiferimenti", Me.ClientID & "_Container5", False)
            SelDataModificaRiferimenti.Width = Unit.Percentage(90)
            ' The request date must be non-blank and parse to a non-zero integer; a zero falls
            ' through to the stored date in edit mode. Text that is not an integer throws and is
            ' caught below.
            If Not (Request("datariferimenti") Is Nothing OrElse Request("datariferimenti").Trim() = "") AndAlso Integer.Parse(Request("datariferimenti")) Then
                SelDataModificaRiferimenti.Parse(Request("datariferimenti"))
            Else
                If Request("azione") = "modificarigaproforma" Then
                    SelDataModificaRiferimenti.Parse(RigaFatturaProforma.DataRiferimenti)
                End If
            End If
            TableCellCella.Controls.Add(SelDataModificaRiferimenti)
            TableRowCella.Cells.Add(TableCellCella)

            TableCella.Rows.Add(TableRowCella)
            TableCellInterna.Controls.Add(TableCella)
            TableRowInterno.Cells.Add(TableCellInterna)
            TableInterno.Rows.Add(TableRowInterno)

            Dim RecLock As New TelnoVan.TelnoVan.RecordLock
            ' The editing mode of the invoice named by chiavefattura decides whether the form can
            ' be confirmed; RecLock receives the lock details.
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = FunzioniFattureProforma.ImpostaModalitaFattureProforma(Request("chiavefattura"), RecLock, "")

            ' Without an Edit_Lock mode the form is shown read-only in effect, since no confirm
            ' button is rendered.
            If Modalita = TelnoVan.TelnoVan.ModalitaScheda.Edit_Lock Then

                RowContenuto = New TableRow()
                CellContenuto = New TableCell()
                CellContenuto.ColumnSpan = 2
                CellContenuto.HorizontalAlign = HorizontalAlign.Right
                Dim Button As HtmlControls.HtmlInputButton = New HtmlControls.HtmlInputButton()
                Button.ID = "ButtonConferma"
                Button.Attributes.Add("class", "ButtonBlue")
                ' On click the script disables this window's action and function key lists, then
                ' posts the assembled url plus confermato=true to the container named in the
                ' container2 request parameter.
                Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafatturaproforma');DeActivateFunctionKeyList('toolwindowrigafatturaproforma');AjaxExecute('" & url & "&confermato=true','" & Utility.ValidateString(Request("container2"), TelnoVan.TelnoVan.MatchType.JS) & "','POST','windowrigafatturaproforma');")
                If Language.ContainsKey("conferma") Then
                    Button.Value = Language("conferma")
                Else
                    Button.Value = "conferma"
                End If
                CellContenuto.Controls.Add(Button)
                RowContenuto.Cells.Add(CellContenuto)
                TableContenuto.Rows.Add(RowContenuto)

            End If

            ' Everything is added to Window in one final step. An exception anywhere above skips
            ' this line, so the window gets only the header.
            Window.Controls.Add(TableContenuto)
        Catch ex As Exception
            ' Errors are logged against the current user, and nothing is shown to the caller.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the posted row fields in a fixed order and returns the message key of the first
    ''' failure, or an empty string when every check passes. Which checks apply depends on tiporiga.
    ''' </summary>
    Private Function ControllaDatiModificaRigaProforma() As String
        Dim SogliaData As Integer = 0
        Try
            ' tiporiga is compared as a number, with the string converted implicitly. A
            ' non-numeric value throws, so the Catch returns the generic error key.
            If Request("tiporiga") = 3 OrElse Request("tiporiga") = 5 Then
                If Request("prodotto") Is Nothing OrElse Request("prodotto") = "" Then
                    Return "at_vuotoprodotto"
                End If
            End If

            ' Types 1 and 5 need a quantity; type 5 also needed a product, so it must pass both
            ' checks.
            If Request("tiporiga") = 1 OrElse Request("tiporiga") = 5 Then
                If (Request("quantita") Is Nothing OrElse Request("quantita").Trim() = "") Then
                    Return "at_vuotoquantita"
                End If

                ' The delivery date is checked only when it parses to a positive integer. Blank,
                ' zero or non-numeric input skips the check instead of failing it.
                If Not (Request("dataconsegna") Is Nothing OrElse Request("dataconsegna").Trim() = "") AndAlso Integer.TryParse(Request("dataconsegna").Trim(), SogliaData) AndAlso SogliaData > 0 Then
                    If Not Utility.IsDate(Request("dataconsegna").Trim()) Then
                        Return "at_dataconsegna"
                    End If
                End If
            End If

            ' The reference date follows the same rule for every row type: an empty value or "0"
            ' passes, and a positive integer must also be a valid date per Utility.IsDate.
            If Not (Request("datariferimenti") Is Nothing OrElse Request("datariferimenti").Trim() = "") AndAlso Integer.TryParse(Request("datariferimenti").Trim(), SogliaData) AndAlso SogliaData > 0 Then
                If Not Utility.IsDate(Request("datariferimenti").Trim()) Then
                    Return "at_datariferimenti"
                End If
            End If

            ' Every type except 4 must carry both a price and a VAT value; price is checked first,
            ' so a row missing both reports only the price.
            If Not (Request("tiporiga") = 4) Then
                If Request("prezzo") Is Nothing OrElse Request("prezzo").Trim() = "" Then
                    Return "at_vuotoprezzo"
                End If
                If Request("iva") Is Nothing OrElse Request("iva").Trim() = "" Then
                    Return "at_vuotoiva"
                End If
            End If

            'Controllo se utilizzare la UM di vendita
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim() <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                ' With the company parameter switched on, type 1 rows need a sale unit of measure;
                ' missing, empty or "0" counts as not chosen.
                If Request("tiporiga") = 1 Then
                    If (Request("umvend") Is Nothing OrElse Request("umvend") = "" OrElse Request("umvend") = "0") Then
                        Return "at_umvendita"
                    End If
                End If
            End If

            ' An empty string is the signal that all checks passed.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception is logged, and this error key is returned in place of a validation
            ' result.
            Return "er_ControllaDatiInserisciRigaFattura"
        End Try
    End Function

#End Region

End Class
