' Builds the body of the descriptive invoice-line dialog, where a line carries a free product
' description, a unit of measure with a quantity, references with a date, and optionally a note
' and a job order. Each field is filled from the request first, then from the transit line
' (modificarigaintransito) or the saved line (modificariga, dettaglioriga) passed in; any other
' action is a new line that starts from the request alone. Alongside the controls the method
' assembles url, a query fragment that reads those same controls back in the browser by their
' ClientID-prefixed ids, so every field built here must keep the id the fragment expects. The
' header helper runs first and the body table is attached to Window last. The confirm button posts
' url with confermato=true; it is never offered for dettaglioriga and otherwise depends on the
' invoice mode.
Imports System.Data.Odbc
Imports PWKernel.FunzioniDocumentali
Imports PWKernel.FunzioniCommenti
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniUtely
Imports PWReport.PWReport
Imports WebWindow
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PopUpRicerca
Imports UIRenderer
Imports System.Globalization
Imports ControlliGrafici
Imports SelezionaData
Imports FileUpload
Imports PWKernel.FunzioniFattureVendita


Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Both line objects are passed in, but each field reads only the one that matches azione; the
    ''' two Commessa fields are the only place where both are tested together. DBData serves the
    ''' invoice header lookup. Nothing in this method assigns to the ByRef arguments, so the
    ''' caller's objects come back as they went in.
    ''' </summary>
    Private Sub GeneraWindowRigaFatturaDescrittiva_Tabella(ByRef DBData As OdbcConnection, ByRef RigaInTransito As RigaFatturaInTransito, ByRef RigaFattura As RigaFattura, ByRef Window As WebWindow.WebWindow)
        Try
            ' The header helper runs inside the Try, so if it throws, the catch at the end logs
            ' the error and no body table is built.
            GeneraWindowRigaFattura_Tabella_Intestazione(Window, RigaInTransito, RigaFattura)

            Window.AttivaFocus = Me.ClientID & "_RicercaProdotto_Text"
            ' url is a JavaScript single-quoted string fragment. Server-side values are encoded
            ' here. The later parts close the literal with ', join a client-side expression, and
            ' reopen it with +'. Whoever embeds url must wrap it in single quotes, as the confirm
            ' button does.
            Dim url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("app") & ""))
            url = url & "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("page") & ""))
            url = url & "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("azione") & ""))
            ' chiaveriga sits inside a quoted JavaScript literal, so it goes through
            ' ValidateString with NoHTMLNoQuote before being embedded.
            url = url & "&chiaveriga='+ encodeURIComponent('" & Utility.ValidateString(Request("chiaveriga"), TelnoVan.TelnoVan.MatchType.NoHTMLNoQuote) & "')+'"
            ' The unit code is taken when the button is clicked, from the _Hidden field of the
            ' SelUM picker built in the quantity row. On the re-render it comes back as the um
            ' request value, which then outranks the stored unit.
            url = url & "&um='+ encodeURIComponent($('" & Me.ClientID & "_SelUM_Hidden').value)+'"
            ' Boolean.Parse accepts only "True" or "False", in any case. Any other text throws and
            ' ends the build.
            If ListaFunzioniCommessa.ContainsKey("GESTIONECOMMESSA") AndAlso Boolean.Parse(ListaFunzioniCommessa("GESTIONECOMMESSA")) Then
                ' This part is guarded by the same GESTIONECOMMESSA test that later builds the
                ' TextCommessa picker, so the fragment names the picker's hidden field only when
                ' that picker is on the page.
                url = url & "&commessa='+encodeURIComponent($('" & Me.ClientID & "_TextCommessa_Hidden').value)+'"
            End If
            ' Quantity goes out as the raw text of TextModificaQuantita. An empty box sends an
            ' empty value, and the re-render then falls back to the stored quantity, or leaves the
            ' box blank for a new line.
            url = url & "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextModificaQuantita').value)+'"
            ' References come from the multiline TextModificaRiferimenti box, and
            ' encodeURIComponent carries its line breaks through as well.
            url = url & "&riferimenti='+encodeURIComponent($('" & Me.ClientID & "_TextModificaRiferimenti').value)+'"
            ' The date is built from the three selects of the SelDataModificaRiferimenti picker,
            ' passed through PadLeftNumber with widths 4, 2 and 2 and joined into one string. The
            ' server reads that string with Integer.Parse before handing it to the picker's Parse,
            ' so whatever the selects produce must be digits only.
            url = url & "&datariferimenti=' + PadLeftNumber($('" & Me.ClientID & "_SelDataModificaRiferimenti_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataModificaRiferimenti_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataModificaRiferimenti_Giorno').value, 2) +'"
            ' The note and its checkbox are sent only for inseriscirigalibera, the one action for
            ' which the note row is built; in every other action those element ids are not on the
            ' page.
            If (Request("azione") & "").Trim = "inseriscirigalibera" Then
                url = url & "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked)+'"
                ' The note is wrapped twice, escape around encodeURIComponent. When the note box
                ' is refilled, UrlDecode removes the layer that request decoding leaves behind, so
                ' reserved and accented characters come back as they were typed.
                url = url & "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextModificaNota').value)) +'"
            End If
            ' Every action builds a box with the id TextProdotto, so the description is always
            ' read from that box and never from a picker.
            url = url & "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_TextProdotto').value)+'"
            ' Only "modificarigaintransito" uses a different flag set. Every other action shares
            ' the same call.
            If Request("azione") & "" = "modificarigaintransito" Then
                GeneraUrl(url, True, True, False)
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                GeneraUrl(url, True, False, True)
            Else
                GeneraUrl(url, True, False, True)
            End If

            'TABELLA CORPO
            Dim TableCorpo As New Table
            ' TableCorpo gets one data row that holds the whole form, plus a second row for the
            ' confirm button when the button is shown.
            TableCorpo.CssClass = "InTable"
            TableCorpo.Width = Unit.Percentage(100)
            TableCorpo.CellPadding = 2
            TableCorpo.CellSpacing = 0

            Dim TRCorpo As New TableRow
            Dim TCCorpo As New TableCell
            TCCorpo.Width = Unit.Percentage(100)
            TCCorpo.VerticalAlign = VerticalAlign.Top
            ' TableInfoRiga stacks the sections as rows from top to bottom: a header row, product,
            ' quantity, the note (inseriscirigalibera only), references with date, and the job
            ' order when GESTIONECOMMESSA is on.
            Dim TableInfoRiga As New Table
            TableInfoRiga.Width = Unit.Percentage(100)
            TableInfoRiga.CellPadding = 0
            TableInfoRiga.CellSpacing = 0
            TableInfoRiga.Width = Unit.Percentage(100)

            Dim TRInfoRiga As TableRow = New TableRow()
            TRInfoRiga.CssClass = "HeaderRow"
            Dim TCInfoRiga As TableCell = New TableCell()

            ' Each caption is looked up in Language by key. When the dictionary has no entry, the
            ' bare key is shown instead, so a missing translation displays the key rather than
            ' failing.
            If Language.ContainsKey("inforiga") Then
                TCInfoRiga.Text = Language("inforiga")
            Else
                TCInfoRiga.Text = "inforiga"
            End If
            TRInfoRiga.Cells.Add(TCInfoRiga)
            TableInfoRiga.Rows.Add(TRInfoRiga)

            ' TRInfoRiga and TCInfoRiga are set to fresh objects before each section, so each
            ' section gets its own row and cell in TableInfoRiga.
            TRInfoRiga = New TableRow()
            TCInfoRiga = New TableCell()
            TCInfoRiga.VerticalAlign = VerticalAlign.Top
            'TABELLA PRODOTTO
            Dim TableProdotto As New Table
            TableProdotto.CellPadding = 0
            TableProdotto.CellSpacing = 0
            TableProdotto.Width = Unit.Percentage(100)

            Dim TRProdotto As New TableRow
            Dim TCProdotto As New TableCell
            ' The caption cell takes 10% of the row. Every section uses the same 10% caption
            ' width, so the captions line up down the form.
            TCProdotto.Width = Unit.Percentage(10)
            TCProdotto.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("prodotto") Then
                TCProdotto.Text = Language("prodotto")
            Else
                TCProdotto.Text = "prodotto"
            End If
            TRProdotto.Cells.Add(TCProdotto)

            TCProdotto = New TableCell
            TCProdotto.Width = Unit.Percentage(90)
            ' Unlike the other fields, the product text comes from the request only for new lines.
            ' When editing, the stored description is always shown.
            If Request("azione") & "" = "modificarigaintransito" Then
                Dim TextProdotto As New TextBox
                TextProdotto.Width = Unit.Percentage(76)
                ' MaxLength 255 limits what the browser lets the user type. A longer stored
                ' description is still placed in the box as it is.
                TextProdotto.MaxLength = 255
                TextProdotto.CssClass = "InputRed"
                TextProdotto.ID = "TextProdotto"
                TextProdotto.Text = RigaInTransito.DescrizioneProdotto
                TCProdotto.Controls.Add(TextProdotto)
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                ' modificariga and dettaglioriga share a branch here and in most fields below, so
                ' the detail view shows the same filled controls as the edit view. The confirm
                ' button is the main thing it does not get.
                Dim TextProdotto As New TextBox
                TextProdotto.Width = Unit.Percentage(76)
                TextProdotto.MaxLength = 255
                TextProdotto.CssClass = "InputRed"
                TextProdotto.ID = "TextProdotto"
                TextProdotto.Text = RigaFattura.DescrizioneProdotto
                TCProdotto.Controls.Add(TextProdotto)
            Else
                Dim TextProdotto As New TextBox
                TextProdotto.Width = Unit.Percentage(76)
                TextProdotto.MaxLength = 255
                TextProdotto.CssClass = "InputRed"
                TextProdotto.ID = "TextProdotto"
                ' A new line takes whatever prodotto the request carried. On the first opening
                ' there is none, so the box starts empty.
                TextProdotto.Text = Request("prodotto")
                TCProdotto.Controls.Add(TextProdotto)
            End If

            TRProdotto.Cells.Add(TCProdotto)

            TableProdotto.Rows.Add(TRProdotto)

            TCInfoRiga.Controls.Add(TableProdotto)
            TRInfoRiga.Cells.Add(TCInfoRiga)

            TableInfoRiga.Rows.Add(TRInfoRiga)

            TRInfoRiga = New TableRow()
            TCInfoRiga = New TableCell()
            TCInfoRiga.VerticalAlign = VerticalAlign.Top

            'TABELLA QUANTITA
            Dim TableQuantita As New Table
            TableQuantita.CellPadding = 0
            TableQuantita.CellSpacing = 0
            TableQuantita.Width = Unit.Percentage(100)
            Dim TRQuantita As New TableRow
            Dim TCQuantita As New TableCell
            TCQuantita.Width = Unit.Percentage(10)
            TCQuantita.Attributes.Add("Style", "padding-left:5px")
            If Language.ContainsKey("quantita") Then
                TCQuantita.Text = Language("quantita")
            Else
                TCQuantita.Text = "quantita"
            End If
            TRQuantita.Cells.Add(TCQuantita)

            TCQuantita = New TableCell
            TCQuantita.Width = Unit.Percentage(20)
            TCQuantita.HorizontalAlign = HorizontalAlign.Center
            ' The unit picker searches an_unitmisura and uses the same _Container4 and _Container5
            ' holders as the job-order picker. Its id SelUM produces the _SelUM_Hidden field that
            ' url reads.
            Dim SelUM As New PopUpRicerca.PopupRicerca(Me.Login, "SelUM", "an_unitmisura", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
            ' NumeroRigheAutocompletamento caps the suggestion list, and the next line lets a
            ' single typed character start the suggestions.
            SelUM.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            SelUM.Width = Unit.Percentage(98)
            SelUM.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            ' A non-empty request value wins because the dialog is re-rendered from its own url
            ' parameters. For new lines with no request value, the unit stays empty.
            If (Request("um") & "").Trim <> "" Then
                SelUM.Value = Request("um")
            Else
                If Request("azione") & "" = "modificarigaintransito" Then
                    SelUM.Value = RigaInTransito.UnitaMisura
                ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                    SelUM.Value = RigaFattura.UnitaMisura
                End If
            End If

            ' Single selection keeps the picker to one chosen unit, matching the single um value
            ' that url sends.
            SelUM.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            TCQuantita.Controls.Add(SelUM)
            TRQuantita.Cells.Add(TCQuantita)

            TCQuantita = New TableCell
            TCQuantita.Width = Unit.Percentage(30)
            Dim TextQuantita As New TextBox
            TextQuantita.ID = "TextModificaQuantita"
            TextQuantita.CssClass = "InputWhite"
            ' CheckTextBoxValue runs on every key release in 'decimal' mode; the price, discount
            ' and commission boxes of the value-only window use the same check.
            TextQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            TextQuantita.Width = Unit.Percentage(98)
            ' Quantity precedence: a non-blank request value first, then the transit or saved
            ' line. A new line with no request value leaves the box empty rather than showing 0.
            If (Request("quantita") & "").Trim <> "" Then
                ' A comma is turned into a dot before parsing with FormatoDecimali. Math.Round on
                ' Decimal rounds midpoints to even: with NumeroDecimaliQuantita = 2, "1,265" shows
                ' 1.26 and "1,275" shows 1.28. Non-numeric text throws.
                TextQuantita.Text = Math.Round(Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali), NumeroDecimaliQuantita)
            Else
                If Request("azione") & "" = "modificarigaintransito" Then
                    ' The rounded Decimal becomes text through implicit conversion, so the
                    ' separator shown follows the current culture.
                    TextQuantita.Text = Math.Round(RigaInTransito.Quantita, NumeroDecimaliQuantita)
                ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                    TextQuantita.Text = Math.Round(RigaFattura.Quantita, NumeroDecimaliQuantita)
                End If
            End If
            TCQuantita.Controls.Add(TextQuantita)
            TRQuantita.Cells.Add(TCQuantita)

            ' The hint cell takes the rest of the quantity row: 10% caption, 20% unit, 30%
            ' quantity and 40% hint make 100%.
            TCQuantita = New TableCell
            TCQuantita.Width = Unit.Percentage(40)
            TCQuantita.CssClass = "BlueCell"
            If Language.ContainsKey("quantitanonobbligatoria") Then
                TCQuantita.Text = Language("quantitanonobbligatoria")
            Else
                TCQuantita.Text = "quantitanonobbligatoria"
            End If
            TRQuantita.Cells.Add(TCQuantita)

            TableQuantita.Rows.Add(TRQuantita)

            TCInfoRiga.Controls.Add(TableQuantita)
            TRInfoRiga.Cells.Add(TCInfoRiga)
            TableInfoRiga.Rows.Add(TRInfoRiga)

            'LEGGI NOTE
            Dim c As Nota
            ' Chiave -1 means no note has been found yet. Later tests use Chiave > 0, so a stored
            ' note whose key is 0 is treated the same as no note.
            c.Chiave = -1
            If Request("azione") & "" = "modificarigaintransito" Then
                If RigaInTransito.ListaNote.Count > 0 Then
                    ' The loop exits at once, so c holds only the first note. An empty list leaves
                    ' Chiave at -1.
                    For Each c In RigaInTransito.ListaNote
                        Exit For
                    Next
                End If
            ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                ' A saved line reads its first note from RigaFattura.ListaNote in the same way.
                If RigaFattura.ListaNote.Count > 0 Then
                    For Each c In RigaFattura.ListaNote
                        Exit For
                    Next
                End If
            End If

            'TABELLA NOTA
            If (Request("azione") & "").Trim = "inseriscirigalibera" Then
                ' The note row goes between quantity and references. Its ids, TextModificaNota and
                ' CheckModificaRiportaNotaSuFattura, are the ones the nota and
                ' riportanotasufattura parts of url read.
                TRInfoRiga = New TableRow()
                TCInfoRiga = New TableCell()
                Dim TableNota As New Table
                TableNota.CellPadding = 0
                TableNota.CellSpacing = 0
                TableNota.Width = Unit.Percentage(100)
                Dim TRNota As New TableRow
                Dim TCNota As New TableCell
                TCNota.Width = Unit.Percentage(10)
                TCNota.VerticalAlign = VerticalAlign.Top
                TCNota.Attributes.Add("Style", "padding-left:5px")
                If Language.ContainsKey("nota") Then
                    TCNota.Text = Language("nota")
                Else
                    TCNota.Text = "nota"
                End If
                TRNota.Cells.Add(TCNota)
                TCNota = New TableCell
                TCNota.Width = Unit.Percentage(70)
                TCNota.VerticalAlign = VerticalAlign.Top
                Dim TextNota As New TextBox
                TextNota.ID = "TextModificaNota"
                TextNota.MaxLength = 8000
                TextNota.CssClass = "InputWhite"
                TextNota.Width = Unit.Percentage(98)
                TextNota.TextMode = TextBoxMode.MultiLine
                TextNota.Rows = 3
                Utility.AssegnaAttributiTextNota(TextNota)
                ' A non-blank request note wins. Otherwise the first stored note fills the box,
                ' but only when one with a positive key was found.
                If (Request("nota") & "").Trim <> "" Then
                    TextNota.Text = System.Web.HttpUtility.UrlDecode(Request("nota"))
                Else
                    If c.Chiave > 0 Then
                        TextNota.Text = c.Nota
                    End If
                End If
                ' Typing in the note ticks "riportasufattura" whenever the text is not empty and
                ' unticks it when the text is cleared. This keeps the checkbox in step with the
                ' note.
                TextNota.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextModificaNota').value !=''){$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckModificaRiportaNotaSuFattura').checked = false}")
                TCNota.Controls.Add(TextNota)
                TRNota.Cells.Add(TCNota)

                TCNota = New TableCell
                TCNota.Width = Unit.Percentage(20)
                TCNota.VerticalAlign = VerticalAlign.Top
                Dim LabelRiportaSuFattura As New Label
                ' The spaces on both sides separate the label from the checkbox that follows.
                LabelRiportaSuFattura.Text = " "
                If Language.ContainsKey("riportasufattura") Then
                    LabelRiportaSuFattura.Text &= Language("riportasufattura")
                Else
                    LabelRiportaSuFattura.Text &= "riportasufattura"
                End If
                LabelRiportaSuFattura.Text &= " "
                TCNota.Controls.Add(LabelRiportaSuFattura)

                ' The checkbox id matches the _CheckModificaRiportaNotaSuFattura element that url
                ' reads. Its checked property is sent as true or false, and Boolean.Parse accepts
                ' both on the way back.
                Dim CheckBoxRiportaNota As New HtmlInputCheckBox
                CheckBoxRiportaNota.ID = "CheckModificaRiportaNotaSuFattura"
                If (Request("riportanotasufattura") & "").Trim <> "" Then
                    CheckBoxRiportaNota.Checked = Boolean.Parse(Request("riportanotasufattura"))
                Else
                    If c.Chiave > 0 Then
                        ' The stored RIPORTASUFATTURA field must read "True" or "False", otherwise
                        ' Boolean.Parse throws.
                        CheckBoxRiportaNota.Checked = Boolean.Parse(CStr(c.CampiCodice.Item("RIPORTASUFATTURA")))
                    End If
                End If
                TCNota.Controls.Add(CheckBoxRiportaNota)
                TRNota.Cells.Add(TCNota)

                TableNota.Rows.Add(TRNota)

                TCInfoRiga.Controls.Add(TableNota)
                TRInfoRiga.Cells.Add(TCInfoRiga)

                TableInfoRiga.Rows.Add(TRInfoRiga)
            End If

            TRInfoRiga = New TableRow()
            TCInfoRiga = New TableCell()

            'TABELLA RIFERIMENTI E DATA RIFERIMENTO
            Dim TableRiferimenti As New Table
            ' The references row has the 10% caption, a two-row text box at 70% and the date
            ' picker at 20%.
            TableRiferimenti.CellPadding = 0
            TableRiferimenti.CellSpacing = 0
            TableRiferimenti.Width = Unit.Percentage(100)
            Dim TRRiferimenti As New TableRow
            Dim TCRiferimenti As New TableCell
            TCRiferimenti.Width = Unit.Percentage(10)
            TCRiferimenti.Attributes.Add("Style", "padding-left:5px")
            TCRiferimenti.VerticalAlign = VerticalAlign.Top
            If Language.ContainsKey("riferimenti") Then
                TCRiferimenti.Text = Language("riferimenti")
            Else
                TCRiferimenti.Text = "riferimenti"
            End If
            TRRiferimenti.Cells.Add(TCRiferimenti)

            TCRiferimenti = New TableCell
            TCRiferimenti.Width = Unit.Percentage(70)
            Dim TextRiferimenti As New TextBox
            TextRiferimenti.ID = "TextModificaRiferimenti"
            TextRiferimenti.CssClass = "InputWhite"
            TextRiferimenti.Width = Unit.Percentage(98)
            TextRiferimenti.TextMode = TextBoxMode.MultiLine
            TextRiferimenti.Rows = 2
            TextRiferimenti.MaxLength = 255
            ' References precedence: a non-blank request value first, then the stored references
            ' for edit and detail. A new line starts empty.
            If (Request("riferimenti") & "").Trim <> "" Then
                TextRiferimenti.Text = Request("riferimenti")
            Else
                If Request("azione") & "" = "modificarigaintransito" Then
                    ' Stored references go through ValidateString: AlphaNumeric with the
                    ' WhiteSpace bit cleared. A value from the request is shown as received.
                    TextRiferimenti.Text = Utility.ValidateString(RigaInTransito.Riferimenti, TelnoVan.TelnoVan.MatchType.AlphaNumeric And Not TelnoVan.TelnoVan.MatchType.WhiteSpace)
                ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                    TextRiferimenti.Text = Utility.ValidateString(RigaFattura.Riferimenti, TelnoVan.TelnoVan.MatchType.AlphaNumeric And Not TelnoVan.TelnoVan.MatchType.WhiteSpace)
                End If
            End If
            ' The same attribute helper as the note box is applied, after the text has been set.
            Utility.AssegnaAttributiTextNota(TextRiferimenti)
            TCRiferimenti.Controls.Add(TextRiferimenti)
            TRRiferimenti.Cells.Add(TCRiferimenti)

            TCRiferimenti = New TableCell
            TCRiferimenti.Width = Unit.Percentage(20)
            TCRiferimenti.VerticalAlign = VerticalAlign.Top
            ' The picker id SelDataModificaRiferimenti is the prefix of the _Anno, _Mese and
            ' _Giorno selects that url reads, so renaming it breaks the date postback.
            Dim SelezionaDataRiferimenti As New SelezionaData.SelezionaData(Me.Login, "SelDataModificaRiferimenti", ClientID & "_Container5", False)
            SelezionaDataRiferimenti.Width = Unit.Percentage(90)
            ' A value of 0 counts as "no date chosen", so the stored row's date is used instead.
            ' Non-numeric text makes Integer.Parse throw.
            If (Request("datariferimenti") & "").Trim <> "" AndAlso Integer.Parse(Request("datariferimenti")) <> 0 Then
                SelezionaDataRiferimenti.Parse(Request("datariferimenti"))
            Else
                If Request("azione") & "" = "modificarigaintransito" Then
                    SelezionaDataRiferimenti.Parse(RigaInTransito.DataRiferimenti)
                ElseIf Request("azione") & "" = "modificariga" OrElse Request("azione") & "" = "dettaglioriga" Then
                    SelezionaDataRiferimenti.Parse(RigaFattura.DataRiferimenti)
                End If
            End If
            TCRiferimenti.Controls.Add(SelezionaDataRiferimenti)
            TRRiferimenti.Cells.Add(TCRiferimenti)

            TableRiferimenti.Rows.Add(TRRiferimenti)

            TCInfoRiga.Controls.Add(TableRiferimenti)
            TRInfoRiga.Cells.Add(TCInfoRiga)

            TableInfoRiga.Rows.Add(TRInfoRiga)

            Dim TestataFattura As TestataFatturaVendita
            ' The header is loaded only when chiavefattura is given. A Chiave of 0 or less means
            ' it was not found, and the error key is thrown to the logging catch.
            If (Request("chiavefattura") & "").Trim <> "" Then
                ' CInt converts the key, so a non-numeric chiavefattura throws and the catch logs
                ' it before any body is attached.
                TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CInt(Request("chiavefattura")))
                If TestataFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita")
                End If
            End If

            ' The job-order row is built under the same test as the commessa part of url. Its cell
            ' spans two columns.
            If ListaFunzioniCommessa.ContainsKey("GESTIONECOMMESSA") AndAlso Boolean.Parse(ListaFunzioniCommessa("GESTIONECOMMESSA")) Then
                TRInfoRiga = New TableRow()
                TCInfoRiga = New TableCell()
                TCInfoRiga.ColumnSpan = 2
                Dim TableCommessa As New Table
                TRRiferimenti = New TableRow
                TCRiferimenti = New TableCell
                TCRiferimenti.Width = Unit.Percentage(10)
                TCRiferimenti.Text = If(Language.ContainsKey("commessa"), Language("commessa"), "commessa")
                TRRiferimenti.Cells.Add(TCRiferimenti)
                TCRiferimenti = New TableCell
                ' The picker id TextCommessa produces the _TextCommessa_Hidden field that url
                ' reads. It searches dt_commes and uses the same popup holders as the unit picker.
                Dim TextBoxRicerca As New PopUpRicerca.PopupRicerca(Me.Login, "TextCommessa", "dt_commes", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
                ' The list shows only job orders that are still open (DATACHIUSURA = 0) or close
                ' on or after the invoice date. DataFattura is compared as a number with
                ' DATACHIUSURA.
                TextBoxRicerca.Filter = "(DATACHIUSURA = 0 OR DATACHIUSURA >= " & TestataFattura.DataFattura & ")"
                If Login.ParametriAziendali.ContainsKey("FILTROCOMMESSAPERCLIENTE") AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("FILTROCOMMESSAPERCLIENTE"))) Then
                    ' Single quotes are doubled for the SQL literal. This offers job orders with
                    ' no customer code or those of the billing customer.
                    TextBoxRicerca.Filter &= " AND (CODICEELEMENTO = '' OR CODICEELEMENTO = '" & (TestataFattura.ClienteFatturazione & "").Replace("'", "''") & "')"
                End If
                TextBoxRicerca.Width = Unit.Percentage(99)
                ' The request value is trimmed before use here. Most other fields keep the request
                ' text as it arrived.
                If (Request("commessa") & "").Trim <> "" Then
                    TextBoxRicerca.Value = (Request("commessa") & "").Trim
                Else
                    ' Unlike the other fields, "dettaglioriga" gets no stored job order here. Only
                    ' "modificarigaintransito" and "modificariga" prefill it.
                    If RigaFattura.Commessa <> "" OrElse RigaInTransito.Commessa <> "" Then
                        If Request("azione") & "" = "modificarigaintransito" Then
                            TextBoxRicerca.Value = RigaInTransito.Commessa
                        ElseIf Request("azione") & "" = "modificariga" Then
                            TextBoxRicerca.Value = RigaFattura.Commessa
                        End If
                    End If
                End If
                TCRiferimenti.Controls.Add(TextBoxRicerca)
                TRRiferimenti.Cells.Add(TCRiferimenti)
                ' An empty 25% cell pads the job-order row after the picker.
                TCRiferimenti = New TableCell
                TCRiferimenti.Width = Unit.Percentage(25)
                TRRiferimenti.Cells.Add(TCRiferimenti)
                TableCommessa.Rows.Add(TRRiferimenti)
                TCInfoRiga.Controls.Add(TableCommessa)
                TRInfoRiga.Cells.Add(TCInfoRiga)
                TableInfoRiga.Rows.Add(TRInfoRiga)
            End If

            ' The finished stack of sections goes into the single body cell, and that row into
            ' TableCorpo, before the optional confirm row is appended.
            TCCorpo.Controls.Add(TableInfoRiga)
            TRCorpo.Cells.Add(TCCorpo)
            TableCorpo.Rows.Add(TRCorpo)
            'CONFERMA
            If (Request("azione") & "").Trim <> "dettaglioriga" Then
                Dim bteditchiaveriga As RecordLock
                If Request("chiavefattura") & "" <> "" Then
                    ' ImpostaModalitaFattureVendita receives the invoice key, the bteditchiaveriga
                    ' variable and an empty string. Only the mode it returns is used here.
                    Dim operazione As ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(CInt(Request("chiavefattura")), bteditchiaveriga, "")
                    ' For an existing invoice, the button appears only when the mode for that
                    ' invoice is Modifica.
                    If operazione = ModalitaScheda.Modifica Then
                        TRCorpo = New TableRow
                        TCCorpo = New TableCell
                        TCCorpo.ColumnSpan = 2
                        TCCorpo.HorizontalAlign = HorizontalAlign.Right
                        ' The button keeps the fixed id ButtonConferma. The value-only window's
                        ' SincronizzaSconti script hides an element with the same id.
                        Dim inputconferma As New HtmlInputButton
                        inputconferma.ID = "ButtonConferma"
                        inputconferma.Attributes.Add("class", "ButtonBlue")
                        ' url is wrapped in single quotes here, which closes its open fragments.
                        ' "&confermato=true" tells the confirm request apart from a re-render.
                        ' container2 is encoded because it sits in a JavaScript literal.
                        inputconferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrigafattura');")
                        If Language.ContainsKey("conferma") Then
                            inputconferma.Value = Language("conferma")
                        Else
                            inputconferma.Value = "conferma"
                        End If
                        TCCorpo.Controls.Add(inputconferma)
                        TRCorpo.Cells.Add(TCCorpo)
                        TableCorpo.Rows.Add(TRCorpo)
                    End If
                Else
                    Dim operazione As ModalitaScheda
                    operazione = FunzioniFattureVendita.ImpostaModalitaFattureVendita(0, bteditchiaveriga, "")
                    ' With no invoice key, the button is added only when editing a line in
                    ' transit, whatever mode the call returns.
                    If (Request("azione") & "" = "modificarigaintransito") Then
                        ' The transit-line button is built like the invoice one, including the
                        ' confermato=true flag, so the confirm request has the same shape
                        ' whichever branch built it.
                        TRCorpo = New TableRow
                        TCCorpo = New TableCell
                        TCCorpo.ColumnSpan = 2
                        TCCorpo.HorizontalAlign = HorizontalAlign.Right
                        Dim inputconferma As New HtmlInputButton
                        inputconferma.ID = "ButtonConferma"
                        inputconferma.Attributes.Add("class", "ButtonBlue")
                        inputconferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowrigafattura');DeActivateFunctionKeyList('toolwindowrigafattura');AjaxExecute('" & url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrigafattura');")
                        If Language.ContainsKey("conferma") Then
                            inputconferma.Value = Language("conferma")
                        Else
                            inputconferma.Value = "conferma"
                        End If
                        TCCorpo.Controls.Add(inputconferma)
                        TRCorpo.Cells.Add(TCCorpo)
                        TableCorpo.Rows.Add(TRCorpo)
                    End If
                End If
            End If
            ' The body is attached last, so a failure anywhere above leaves Window without it.
            Window.Controls.Add(TableCorpo)
        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown, so the caller sees
            ' no error.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
