' Builds two pop-up windows for a production-order screen in this user control: a detail panel for
' one order and a window of options for confirming a simulation. The detail panel lays the order's
' fields out as label/value pairs in a four-column table. The order quantity and lot quantity are
' editable text boxes. Action buttons post back through AjaxExecute to a URL assembled from the
' current request's parameters, so each reload keeps the context it was opened with. The
' confirmation window adds keyboard handlers whose list names match the handlers it clears when
' closed. Both builders log exceptions through Utility.LogRecord instead of letting them
' propagate.
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniProduzione
Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.ClsTemplate
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

    'Manager


#Region "Generazione Finestra"

#Region "Generazione Tabella Dati Ordine"
    ''' <summary>
    ''' Fills the passed window with the order table and its buttons. The table is attached to the
    ''' window only at the end, so an exception at any earlier point leaves the window without the
    ''' table and only logs the error.
    ''' </summary>
    Private Sub GeneraWindowInfoOrdine_Tabella_Dati(ByRef Window As WebWindow.WebWindow, ByVal ObjOrdProd As OrdineProduzioneMELROTRO)
        Try
            ' Collects the query string that every button below resends. Values from the current
            ' request are URL-encoded on the server. Because the string is later placed inside a
            ' single-quoted JavaScript literal, it must not contain unescaped quotes except the
            ' deliberate ones in the quantity segments.
            Dim UrlParzialeExecute As String = "app=" + HttpUtility.UrlEncode(Request("app"))
            UrlParzialeExecute += "&page=" + HttpUtility.UrlEncode(Request("page"))
            ' This segment ends the JavaScript string literal, concatenates encodeURIComponent of
            ' the text box's live value, and reopens the literal. The quantity the user typed is
            ' therefore read in the browser at click time, not taken from the server-side value.
            ' The id built here must match ClientID plus the TextQtaOrd ID set below.
            UrlParzialeExecute += "&qtaord='+ encodeURIComponent($('" + ClientID + "_TextQtaOrd').value)+'"
            ' Same client-side splice for the lot quantity box, tied to the TextQtaLotto ID.
            UrlParzialeExecute += "&qtalotto='+ encodeURIComponent($('" + ClientID + "_TextQtaLotto').value)+'"
            ' The If() coalesce turns a missing chiavecarico parameter into an empty string, so
            ' Trim does not throw on Nothing.
            UrlParzialeExecute += "&chiavecarico=" + HttpUtility.UrlEncode(If(Request("chiavecarico"), "").Trim)
            UrlParzialeExecute += "&idli=" + HttpUtility.UrlEncode(Request("idli"))
            UrlParzialeExecute += "&provenienza=" + HttpUtility.UrlEncode(Request("provenienza"))
            UrlParzialeExecute += "&azione=" + HttpUtility.UrlEncode(Request("azione"))
            UrlParzialeExecute += "&idul=" + HttpUtility.UrlEncode(Request("idul"))
            ' The URL is passed through GeneraUrl before any button embeds it, so this call must
            ' stay ahead of the onclick attributes built below.
            GeneraUrl(UrlParzialeExecute, True, True, False)
            ' container2 is JavaScript-string-encoded rather than URL-encoded because it goes
            ' straight into a quoted argument of AjaxExecute as the target container.
            Dim Container2Js As String = HttpUtility.JavaScriptStringEncode(Request("container2"))

            ' Each row holds two label/value pairs at 25% width per cell. Rows that need a wider
            ' value use ColumnSpan 3 so that every row still totals four columns.
            Dim tblDati As New Table
            With tblDati
                .CssClass = "WhiteTable"
                .Width = Unit.Percentage(100)
                .CellSpacing = 0
                .CellPadding = 0

                Dim row As TableRow
                Dim cell As TableCell

                '*** Riga 1
                row = New TableRow
                '*** numero ordine
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                ' Labels come from the Language dictionary. When a key is missing, the key itself
                ' is shown, so an untranslated label is visible instead of blank. The same pattern
                ' repeats for every label below.
                If Language.ContainsKey("numeroordine") = True Then cell.Text = Language.Item("numeroordine") Else cell.Text = "numeroordine"
                row.Cells.Add(cell)
                '*** Valore  
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ObjOrdProd.NumeroOrdine
                row.Cells.Add(cell)

                '*** data ordine cliente
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("dataordineclie") = True Then cell.Text = Language.Item("dataordineclie") Else cell.Text = "dataordineclie"
                row.Cells.Add(cell)

                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                ' Order dates are held as yyyyMMdd strings. They are parsed only when
                ' Utility.IsDate accepts them, then shown in the server's current-culture short
                ' date format. Otherwise the cell is left empty rather than risking a ParseExact
                ' exception.
                If Utility.IsDate(ObjOrdProd.DataOrdineClie) = True Then
                    cell.Text &= DateTime.ParseExact(ObjOrdProd.DataOrdineClie, "yyyyMMdd",
                                   New System.Globalization.DateTimeFormatInfo()).ToShortDateString
                Else
                    cell.Text = ""
                End If
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 2
                row = New TableRow
                '*** qta da produrre
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("qtadaprodure") = True Then cell.Text = Language.Item("qtadaprodure") Else cell.Text = "qtadaprodure"
                row.Cells.Add(cell)
                '*** Valore
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                Dim textbox As New TextBox
                textbox.ID = "TextQtaOrd"
                ' Math.Round with no mode uses banker's rounding: 12.5 shows as 12 and 13.5 as 14.
                ' The rounded number is implicitly converted to text.
                textbox.Text = Math.Round(ObjOrdProd.QtaOrdine, 0)
                ' The quantity is editable only if the order is not definitively confirmed
                ' (ConfermaDef <> "S"), nothing has been delivered (QtaConsegnata <= 0) and
                ' SequenzaGenerazione is 0. For example, ConfermaDef "N", delivered 0, ordered
                ' 100, sequence 0 leaves it enabled; the same order with sequence 2 disables it. A
                ' disabled box's value is still read by the onclick splice, so the current
                ' quantity is resent either way.
                If Not (ObjOrdProd.ConfermaDef <> "S" AndAlso ObjOrdProd.QtaConsegnata <= ObjOrdProd.QtaOrdine AndAlso ObjOrdProd.QtaConsegnata <= 0) OrElse ObjOrdProd.SequenzaGenerazione <> 0 Then
                    textbox.Enabled = False
                End If
                textbox.Width = Unit.Percentage(73)
                textbox.CssClass = "InputRight"
                ' Runs a client-side number check on each key release. The server does not
                ' re-validate the value here.
                textbox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                cell.Controls.Add(textbox)
                row.Cells.Add(cell)

                '*** Qta x lotto
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("quantitaxlotto") = True Then cell.Text = Language.Item("quantitaxlotto") Else cell.Text = "quantitaxlotto"
                row.Cells.Add(cell)

                '*** Valore
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                ' The lot quantity box reuses the textbox variable and has no enabling condition,
                ' so it stays editable in every order state.
                textbox = New TextBox
                textbox.ID = "TextQtaLotto"
                textbox.Text = Math.Round(ObjOrdProd.QtaXLotto, 0)
                textbox.Width = Unit.Percentage(73)
                textbox.CssClass = "InputRight"
                textbox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                cell.Controls.Add(textbox)

                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 3
                row = New TableRow
                '*** data consegna richiesta
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("dataconsrich") = True Then cell.Text = Language.Item("dataconsrich") Else cell.Text = "dataconsrich"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                If Utility.IsDate(ObjOrdProd.DataConsegnaRich) = True Then
                    cell.Text &= DateTime.ParseExact(ObjOrdProd.DataConsegnaRich, "yyyyMMdd",
                                   New System.Globalization.DateTimeFormatInfo()).ToShortDateString
                Else
                    cell.Text = ""
                End If
                row.Cells.Add(cell)

                '*** codice progetto
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("codiceordine") = True Then cell.Text = Language.Item("codiceordine") Else cell.Text = "codiceordine"
                row.Cells.Add(cell)
                '*** Valore
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ObjOrdProd.CodiceOrdine
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 4
                row = New TableRow
                '*** Lotto
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("lotto") = True Then cell.Text = Language.Item("lotto") Else cell.Text = "lotto"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ObjOrdProd.Lotto
                row.Cells.Add(cell)
                '*** Commessa 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("codicecommessa") = True Then cell.Text = Language.Item("codicecommessa") Else cell.Text = "codicecommessa"
                row.Cells.Add(cell)
                '*** Valore
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ObjOrdProd.CodiceCommessa
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)


                '*** Riga 5
                row = New TableRow
                '*** cliente
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("cliente") = True Then cell.Text = Language.Item("cliente") Else cell.Text = "cliente"
                row.Cells.Add(cell)

                '*** Valore
                cell = New TableCell
                ' The customer value spans the remaining three columns and joins the code and
                ' company name with " - ".
                cell.ColumnSpan = 3
                cell.Text = ObjOrdProd.CodCliente + " - " + ObjOrdProd.RagioneSocialeClie

                row.Cells.Add(cell)
                tblDati.Rows.Add(row)


                '*** Riga 6
                row = New TableRow
                '*** data prod
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("dataordprod") = True Then cell.Text = Language.Item("dataordprod") Else cell.Text = "dataordprod"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                If Utility.IsDate(ObjOrdProd.DataOrdineProd) = True Then
                    cell.Text &= DateTime.ParseExact(ObjOrdProd.DataOrdineProd, "yyyyMMdd",
                                   New System.Globalization.DateTimeFormatInfo()).ToShortDateString
                Else
                    cell.Text = ""
                End If
                row.Cells.Add(cell)

                '*** linea prod
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("lineaprod") = True Then cell.Text = Language.Item("lineaprod") Else cell.Text = "lineaprod"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ObjOrdProd.LineaProd
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 7
                row = New TableRow
                '*** Seq di produzione
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("seqprod") = True Then cell.Text = Language.Item("seqprod") Else cell.Text = "seqprod"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ObjOrdProd.SeqDiProduzione
                row.Cells.Add(cell)

                '*** data di prod
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("dataproduzione") = True Then cell.Text = Language.Item("dataproduzione") Else cell.Text = "dataproduzione"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                If Utility.IsDate(ObjOrdProd.DataProduzione) = True Then
                    cell.Text &= DateTime.ParseExact(ObjOrdProd.DataProduzione, "yyyyMMdd",
                                   New System.Globalization.DateTimeFormatInfo()).ToShortDateString
                Else
                    cell.Text = ""
                End If
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)


                '*** Riga 8
                row = New TableRow
                '*** grav errore
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("gravitaerrore") = True Then cell.Text = Language.Item("gravitaerrore") Else cell.Text = "gravitaerrore"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                ' FlagErrore is shown through ToString, so its raw value appears and is not
                ' translated through Language.
                cell.Text = ObjOrdProd.FlagErrore.ToString
                row.Cells.Add(cell)

                '*** desc errore
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("descerrore") = True Then cell.Text = Language.Item("descerrore") Else cell.Text = "descerrore"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                ' Text fields that can hold free text go through Utility.ValidateString before
                ' being placed in the cell. Appending with &= to a new cell's empty Text is the
                ' same as assigning.
                cell.Text &= Utility.ValidateString(ObjOrdProd.DescErrore)
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 9
                row = New TableRow
                '*** desc imballo
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("descimballo") = True Then cell.Text = Language.Item("descimballo") Else cell.Text = "descimballo"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text &= Utility.ValidateString(ObjOrdProd.DscImballo)
                row.Cells.Add(cell)

                '*** n.imballi
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("nrimballi") = True Then cell.Text = Language.Item("nrimballi") Else cell.Text = "nrimballi"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ObjOrdProd.NrImballi
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 10
                row = New TableRow
                '*** Nota 1
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                ' The note labels share one translation key with the note number appended, so the
                ' five rows differ only by the digit 1 to 5 and the Nota1 to Nota5 property.
                If Language.ContainsKey("nota") = True Then cell.Text = Language.Item("nota") + "1" Else cell.Text = "nota1"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.ColumnSpan = 3
                cell.Text &= Utility.ValidateString(ObjOrdProd.Nota1)
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)


                '*** Riga 11
                row = New TableRow
                '*** Nota 2
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("nota") = True Then cell.Text = Language.Item("nota") + "2" Else cell.Text = "nota2"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.ColumnSpan = 3
                cell.Text &= Utility.ValidateString(ObjOrdProd.Nota2)
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 12
                row = New TableRow
                '*** Nota 3
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("nota") = True Then cell.Text = Language.Item("nota") + "3" Else cell.Text = "nota3"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.ColumnSpan = 3
                cell.Text += Utility.ValidateString(ObjOrdProd.Nota3)
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 12
                row = New TableRow
                '*** Nota 4
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("nota") = True Then cell.Text = Language.Item("nota") + "4" Else cell.Text = "nota4"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.ColumnSpan = 3
                cell.Text += Utility.ValidateString(ObjOrdProd.Nota4)
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                '*** Riga 13
                row = New TableRow
                '*** Nota 5
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("nota") = True Then cell.Text = Language.Item("nota") + "5" Else cell.Text = "nota5"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.ColumnSpan = 3
                cell.Text &= Utility.ValidateString(ObjOrdProd.Nota5)
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)


                '*** Riga 14
                row = New TableRow
                '*** Allergeni
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("allergeni") = True Then cell.Text = Language.Item("allergeni") Else cell.Text = "allergeni"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text += Utility.ValidateString(ObjOrdProd.SchieraAllergeni)
                row.Cells.Add(cell)

                '*** Incompatibilita 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("incompatibilita") = True Then cell.Text = Language.Item("incompatibilita") Else cell.Text = "incompatibilita"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text += Utility.ValidateString(ObjOrdProd.SchieraIncompatibilita)
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)


                '*** Riga 15
                row = New TableRow
                '*** Raffinazione 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.CssClass = "BlueCell"
                If Language.ContainsKey("raffinazione") = True Then cell.Text = Language.Item("raffinazione") Else cell.Text = "raffinazione"
                row.Cells.Add(cell)
                '*** Valore 
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text += Utility.ValidateString(ObjOrdProd.ProdRaffinato)
                row.Cells.Add(cell)

                '*** Vuoto
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ""
                row.Cells.Add(cell)

                '*** Vuoto
                cell = New TableCell
                cell.Width = Unit.Percentage(25)
                cell.Text = ""
                row.Cells.Add(cell)
                tblDati.Rows.Add(row)

                ' Declared Nothing because the split button is created only in the branches below.
                ' In other states no split button is rendered.
                Dim buttonSuddividi As HtmlControls.HtmlInputButton = Nothing

                '*** Riga 16
                row = New TableRow
                '*** Bottoni
                cell = New TableCell
                cell.ColumnSpan = 4
                cell.HorizontalAlign = HorizontalAlign.Right

                ' The split actions use the same "not confirmed and nothing delivered" test as the
                ' quantity box, but without the sequence check. The sequence instead chooses which
                ' split button appears.
                If ObjOrdProd.ConfermaDef <> "S" AndAlso ObjOrdProd.QtaConsegnata <= ObjOrdProd.QtaOrdine AndAlso ObjOrdProd.QtaConsegnata <= 0 Then

                    ' Splitting is offered only when the order has no project code, that is when
                    ' CodiceOrdine is empty or "0".
                    If ObjOrdProd.CodiceOrdine = "" OrElse ObjOrdProd.CodiceOrdine = "0" Then

                        ' A nonzero SequenzaGenerazione means the order already comes from a
                        ' split, so the red button removes the split. With sequence 0, the green
                        ' button below creates one. For example, an unconfirmed, undelivered order
                        ' with CodiceOrdine "0" and sequence 3 gets the red button.
                        If ObjOrdProd.SequenzaGenerazione <> 0 Then
                            buttonSuddividi = New HtmlControls.HtmlInputButton
                            buttonSuddividi.Attributes.Add("class", "ButtonRed")
                            If Language.ContainsKey("eliminasuddivisione") Then
                                buttonSuddividi.Value = Language("eliminasuddivisione")
                            Else
                                buttonSuddividi.Value = "eliminasuddivisione"
                            End If
                            ' The vaia parameter names the server action. confermato=true and the
                            ' spliced quantities travel with it, and the response is loaded by
                            ' POST into the container2 target.
                            buttonSuddividi.Attributes.Add("onclick", "AjaxExecute('" + UrlParzialeExecute + "&vaia=eliminasuddivisione&confermato=true','" + Container2Js + "','POST','windowinfoordine');")
                            cell.Controls.Add(buttonSuddividi)
                        Else
                            buttonSuddividi = New HtmlControls.HtmlInputButton
                            buttonSuddividi.Attributes.Add("class", "ButtonGreen")
                            If Language.ContainsKey("suddividiordine") Then
                                buttonSuddividi.Value = Language("suddividiordine")
                            Else
                                buttonSuddividi.Value = "suddividiordine"
                            End If
                            buttonSuddividi.Attributes.Add("onclick", "AjaxExecute('" + UrlParzialeExecute + "&vaia=suddividiordine&confermato=true','" + Container2Js + "','POST','windowinfoordine');")
                            cell.Controls.Add(buttonSuddividi)
                        End If

                    End If

                End If

                ' The confirm button is added in every state, after any split button, so it sits
                ' rightmost in the right-aligned cell. Its URL carries no vaia parameter, which
                ' sets it apart from the split actions.
                Dim buttonConferma As New HtmlControls.HtmlInputButton
                buttonConferma.Attributes.Add("class", "ButtonBlue")
                If Language.ContainsKey("conferma") Then
                    buttonConferma.Value = Language("conferma")
                Else
                    buttonConferma.Value = "Conferma"
                End If
                buttonConferma.Attributes.Add("onclick", "AjaxExecute('" + UrlParzialeExecute + "&confermato=true','" + Container2Js + "','POST','windowinfoordine');")

                cell.Controls.Add(buttonConferma)


                row.Cells.Add(cell)
                tblDati.Rows.Add(row)
            End With

            ' Window is ByRef but is never reassigned. Only its Controls collection is changed.
            Window.Controls.Add(tblDati)


            Exit Sub
        Catch ex As Exception
            ' Errors are logged together with the current user and not rethrown, so the caller
            ' continues with a window that may lack its content.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#End Region

#Region "Simula"
    ''' <summary>
    ''' Creates the simulation-confirmation window, 500x220, with the container taken from the
    ''' container2 request parameter. It then lets GeneraWindowConfermaSimulazProgProd_Tabella fill
    ''' it before the window is added to this control.
    ''' </summary>
    Private Sub GeneraWindowConfermaSimulazProgProd()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowconfermasimulazione", True, Request("container2"))
            Window.Width = 500
            Window.Height = 220
            If Language.ContainsKey("opzioniconfermasimulazione") Then
                Window.Title = Language.Item("opzioniconfermasimulazione")
            Else
                Window.Title = "opzioniconfermasimulazione"
            End If
            GeneraWindowConfermaSimulazProgProd_Tabella(Window)
            ' On close, the action and function key lists are deactivated by name. These names
            ' must stay identical to the names passed to the two KeyboardManager instances below,
            ' or their key bindings would stay active after the window closes.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowconfermasimulazione');DeActivateFunctionKeyList('toolwindowconfermasimulazione');"
            ' The window is added before the keyboard managers, so it comes first among this
            ' control's children and renders first.
            Controls.Add(Window)

            Dim ActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            With ActionList
                ' Enter is bound to the element whose id is ClientID + "_ButtonConferma". The
                ' confirm button created for this window must keep that ID for Enter to trigger
                ' it.
                .EnterKey = ClientID + "_ButtonConferma"
            End With

            Dim KeyboardActionList As New ControlliGrafici.KeyboardManager(Login, ActionList, "windowconfermasimulazione")
            Controls.Add(KeyboardActionList)

            ' The function key list is created with a default, empty KeyboardButtonsListFunction,
            ' but it is still registered under the toolwindow name so that the close handler has a
            ' list to deactivate.
            Dim KeyboardFunctionList As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowconfermasimulazione")
            Controls.Add(KeyboardFunctionList)

            '*** Creo DIV a comparsa
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            ' Fixed IDs make these DIVs addressable as targets for content loaded later. Their
            ' existing content is empty when first rendered.
            Container4.ID = "Container4"
            Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Controls.Add(Container5)

            Exit Sub
        Catch ex As Exception
            ' As in the detail table builder, an exception is logged with the user and swallowed.
            ' Controls added before the failure stay in place.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
