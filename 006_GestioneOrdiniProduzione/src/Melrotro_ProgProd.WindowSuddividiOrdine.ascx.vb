' Builds the two server-side tables for the 'windowsuddividi' window. One lists the existing
' entries of an order, each with a delete button. The other is a footer with the next sequence
' label, a quantity textbox and an add button. Both buttons build a query string from the current
' request and the order data, then pass it through GeneraUrl. Their onclick deactivates the
' window's key lists and posts that string with AjaxExecute into the container named by the
' request's container2 value. Each builder logs any exception against Login.Utente and returns
' Nothing, so callers must handle a missing table.
Imports PWKernel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns one row per list entry: its sequence, its rounded quantity and a delete button. A
    ''' Nothing or empty list yields a table with no rows rather than Nothing.
    ''' </summary>
    Private Function GeneraWindowSuddividiOrdine_Tabella_Dati(ByVal ObjOrdProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO, ByVal ListaSuddivisioni As ArrayList) As WebControls.Table
        Try
            Dim Riga As WebControls.TableRow
            Dim Cella As WebControls.TableCell
            Dim Suddivisioni As HtmlControls.HtmlInputButton = Nothing
            Dim Url As String = ""
            Dim Tabella As WebControls.Table = New WebControls.Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100.0)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            If Not ListaSuddivisioni Is Nothing AndAlso Not ListaSuddivisioni Is DBNull.Value AndAlso ListaSuddivisioni.Count > 0 Then
                For Each Riferimento As PWKernel.FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO In ListaSuddivisioni
                    ' Entries with sequence 0 or 9999 get no row, so they cannot be deleted from
                    ' this table.
                    If Riferimento.SequenzaGenerazione <> 0 AndAlso Riferimento.SequenzaGenerazione <> 9999 Then
                        Riga = New WebControls.TableRow
                        Cella = New WebControls.TableCell
                        Cella = New WebControls.TableCell
                        Cella.Width = Unit.Percentage(30.0)
                        Cella.HorizontalAlign = HorizontalAlign.Center
                        Cella.Text += CStr(Riferimento.SequenzaGenerazione)
                        Riga.Cells.Add(Cella)
                        Cella = New WebControls.TableCell
                        Cella.Width = Unit.Percentage(68.0)
                        Cella.HorizontalAlign = HorizontalAlign.Right
                        ' Math.Round with no mode rounds halves to even when QtaOrdine is
                        ' fractional, so 2.5 shows as 2 and 3.5 shows as 4.
                        Cella.Text = CStr(Math.Round(Riferimento.QtaOrdine, 0))
                        Riga.Cells.Add(Cella)

                        'cella per cancellazione
                        Cella = New WebControls.TableCell
                        Cella.Width = Unit.Percentage(2.0)
                        Cella.VerticalAlign = WebControls.VerticalAlign.Top
                        Cella.HorizontalAlign = HorizontalAlign.Right
                        Suddivisioni = New HtmlControls.HtmlInputButton
                        Suddivisioni.Attributes.Add("class", "ButtonDelete")
                        ' Request values are JavaScript-encoded because the finished string is
                        ' placed inside a single-quoted literal in the onclick handler.
                        Url = "app=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url += "&page=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
                        ' Keys are sent as Chiave-SequenzaGenerazione. A parent with Chiave 120
                        ' and sequence 0 gives chiavecarico=120-0, and the row's own pair is sent
                        ' the same way in chiavecaricosuddiviso.
                        Url += "&chiavecarico=" + CStr(ObjOrdProd.Chiave) + "-" + CStr(ObjOrdProd.SequenzaGenerazione)
                        Url += "&chiavecaricosuddiviso=" + CStr(Riferimento.Chiave) + "-" + CStr(Riferimento.SequenzaGenerazione)
                        Url += "&azione=eliminasingolasuddivisione"
                        GeneraUrl(Url, True, True, True)
                        ' The button first deactivates the action and function key lists of the
                        ' window, then posts eliminasingolasuddivisione for this row.
                        Suddivisioni.Attributes.Add("onclick", "DeActivateActionKeyList('windowsuddividi');DeActivateFunctionKeyList('toolwindowsuddividi');AjaxExecute('" + Url + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST', 'windowsuddividi');")
                        Cella.Controls.Add(Suddivisioni)
                        Riga.Cells.Add(Cella)
                        Tabella.Rows.Add(Riga)
                    End If
                Next
            End If
            Return Tabella
        Catch ex As Exception
            ' Logging replaces the exception, so a failed build reaches the caller only as
            ' Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' MaxSeq is the highest sequence already in use. It is incremented to the next one, so 3
    ''' becomes 4: the label reads "SEQ 4" and maxseq=4 is sent.
    ''' </summary>
    Private Function GeneraWindowSuddividiOrdine_Tabella_Footer(ByVal QtaOrdine As Integer, ByVal QtaSuddivisioni As Integer, ByVal MaxSeq As Integer) As WebControls.Table
        Try
            MaxSeq += 1
            Dim Tabella As WebControls.Table = New WebControls.Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100.0)
            Dim Riga As WebControls.TableRow = New WebControls.TableRow
            Dim Cella As WebControls.TableCell = New WebControls.TableCell
            Cella.CssClass = "PadCell"

            Dim TabellaInterna As WebControls.Table = New WebControls.Table
            TabellaInterna.CssClass = "WhiteTable"
            TabellaInterna.Width = Unit.Percentage(100.0)
            TabellaInterna.CellPadding = 1
            TabellaInterna.CellSpacing = 5
            Dim RigaInt As WebControls.TableRow = New WebControls.TableRow
            Dim CellaInt As WebControls.TableCell = New WebControls.TableCell
            CellaInt.Width = Unit.Percentage(30.0)
            CellaInt.CssClass = "BlueCell"
            ' Labels come from the Language dictionary when the key exists, otherwise a fixed
            ' fallback text is used.
            If Language.ContainsKey("seq") Then
                CellaInt.Text = Language("seq") + " " + CStr(MaxSeq)
            Else
                CellaInt.Text = "SEQ " + CStr(MaxSeq)
            End If

            RigaInt.Cells.Add(CellaInt)
            CellaInt = New WebControls.TableCell
            Dim Etichetta As New WebControls.Label
            Etichetta.CssClass = "BlueCell"
            If Language.ContainsKey("quantita") Then
                Etichetta.Text = Language("quantita")
            Else
                Etichetta.Text = "quantita "
            End If
            CellaInt.Controls.Add(Etichetta)
            Dim QtaSeq As New WebControls.TextBox
            ' The client id built from this ID is hard-coded in the qtanew part of the URL, so
            ' renaming it breaks the add button.
            QtaSeq.ID = "TextQtaSeq"
            QtaSeq.Width = Unit.Percentage(80.0)
            ' The keyup check filters the typed value on the client only; the quantity still
            ' travels as free text in qtanew.
            QtaSeq.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            QtaSeq.CssClass = "InputWhiteRight"
            CellaInt.Controls.Add(QtaSeq)
            RigaInt.Cells.Add(CellaInt)

            'cella per inserimento
            CellaInt = New WebControls.TableCell
            CellaInt.Width = Unit.Percentage(2.0)
            Dim Relaziona As New HtmlControls.HtmlInputButton
            Relaziona.Attributes.Add("class", "ButtonAdd")
            Dim Url As String = "app=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url += "&page=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            ' Unlike the delete button, chiavecarico here is copied from the current request, not
            ' from an order object.
            Url += "&chiavecarico=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("chiavecarico"))
            Url += "&azione=inseriscisuddivisione"
            ' This fragment closes the JavaScript string literal and appends the textbox value
            ' read at click time, URI-encoded. It depends on the single quotes that wrap Url in
            ' the onclick below.
            Url += "&qtanew='+ encodeURIComponent($('" + Me.ClientID + "_TextQtaSeq').value)+'"
            ' The order quantity, the already split quantity and the proposed sequence are all
            ' fixed when the page is rendered, not when the button is clicked.
            Url += "&qtamax=" + CStr(QtaOrdine)
            Url += "&qtasudd=" + CStr(QtaSuddivisioni)
            Url += "&maxseq=" + CStr(MaxSeq)
            Url += "&provenienza=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("provenienza"))
            Url += "&idil=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("idil"))
            Url += "&idul=" + System.Web.HttpUtility.JavaScriptStringEncode(Request("idul"))
            ' MaxSeq equals 1 only when the caller passed 0, so this flag marks the first entry
            ' being added.
            If MaxSeq = 1 Then
                Url += "&primasuddivisione=true"
            End If
            GeneraUrl(Url, True, True, True)
            ' The same handler pattern as the delete button, posting inseriscisuddivisione with
            ' the quantity taken live from the textbox.
            Relaziona.Attributes.Add("onclick", "DeActivateActionKeyList('windowsuddividi');DeActivateFunctionKeyList('toolwindowsuddividi');AjaxExecute('" + Url + "','" + System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) + "','POST', 'windowsuddividi');")
            CellaInt.Controls.Add(Relaziona)
            RigaInt.Cells.Add(CellaInt)
            TabellaInterna.Rows.Add(RigaInt)
            Cella.Controls.Add(TabellaInterna)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            ' As in the data table, a failure leaves the caller with Nothing instead of a footer.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
