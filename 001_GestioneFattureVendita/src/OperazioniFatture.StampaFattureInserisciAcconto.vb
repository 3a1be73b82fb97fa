' Builds and validates the request-driven forms for printing sales invoices in bulk and for adding
' or deleting advances on an invoice. The bulk print form encodes every field into one AjaxExecute
' URL that re-posts the same page with confermato=true. ControllaDatiStampaBloccoFatture then
' checks those values and returns "" or an at_ message key. The advance flow works the same way:
' ControllaDatiInsAcconto gates InserisciAcconto. On success the advances window is reloaded. On
' failure the insert window is redrawn with an error window.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniFattureVendita

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>Values of the itaest drop-down (DropItaEst) of the centralised and mass invoicing windows.</summary>
    Private Enum FiltraItaEst
        Tutti = 0
        Italia = 1
        Estero = 2
        EsteroUE = 3
        EsteroNoUE = 4
    End Enum

#Region "Stampa fatture in blocco"
    ''' <summary>"" when the block print may go on, else an at_ key. Runs on every request of stampafattureinblocco.</summary>
    Private Function ControllaDatiStampaBloccoFatture() As String
        Try
            ' The selected-documents path ignores confermato and the filters, and only needs a
            ' comma-separated list of integer invoice keys.
            If (Request("tipo") & "").Trim() = "docselezionati" Then
                Dim Chiavi As String = (Request("chiavifatture") & "").Trim()
                If Chiavi = "" Then Return "at_nessunafatturaselezionata"
                For Each Chiave As String In Chiavi.Split(","c)
                    ' Every piece must parse, so "12,,15" fails on the empty middle piece and is
                    ' rejected like an empty list.
                    If Not Integer.TryParse(Chiave.Trim(), 0) Then Return "at_nessunafatturaselezionata"
                Next
                Return ""
            End If
            ' Before confirmation there is nothing to check yet, so the first request always
            ' passes and the form is shown.
            If (Request("confermato") & "") <> "true" Then Return ""
            For Each Campo As String In {"datafattura", "datacompetenza"}
                Dim Da As String = (Request(Campo & "da") & "").Trim(), A As String = (Request(Campo & "a") & "").Trim()
                ' Bounds are compared only when both are valid yyyyMMdd strings, so the integer
                ' order matches calendar order. A "da" later than its "a" returns
                ' "at_datafatturaa" or "at_datacompetenzaa".
                If Utility.IsDate(Da) AndAlso Utility.IsDate(A) AndAlso CInt(Da) > CInt(A) Then Return "at_" & Campo & "a"
            Next
            Dim NDa As String = (Request("numeroda") & "").Trim(), NA As String = (Request("numeroa") & "").Trim()
            ' The numbers are compared as Decimal, so "10" is correctly greater than "9", where a
            ' string comparison would put "10" first.
            If IsNumeric(NDa) AndAlso IsNumeric(NA) AndAlso CDec(NDa) > CDec(NA) Then Return "at_numeroa"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllodatistampabloccofatture"
        End Try
    End Function

    ''' <summary>Form of the block print (and of the invoice list when tipo=elenco); its confirm posts confermato=true.</summary>
    Private Sub GeneraWindowStampaFatture()
        Try
            Dim Tipo As String = (Request("tipo") & "").Trim()
            Dim Window As New WebWindow.WebWindow(Login, "windowstampafatture", True, Request("container2"))
            Window.Title = Testo(If(Tipo = "elenco", "stampaelencofatture", "stampafatture"))
            Window.Width = 600
            Window.Height = 380
            Window.OnCloseWindow = "DeActivateActionKeyList('windowstampafatture');DeActivateFunctionKeyList('toolwindowstampafatture');"
            Dim Tabella As New Table With {.CssClass = "WhiteTable", .Width = Unit.Percentage(100), .CellPadding = 3, .CellSpacing = 3}
            ' Server values are URL-encoded and then JavaScript-encoded by Js, because the URL
            ' ends up inside a single-quoted string in the onclick handler.
            Dim Url As String = "app=" & Js(Request("app")) & "&page=" & Js(Request("page")) & "&azione=stampafattureinblocco&confermato=true&tipo=" & Js(Tipo)
            If Tipo = "docselezionati" Then
                Url &= "&chiavifatture=" & Js(Request("chiavifatture"))
            Else
                For Each Campo As String In {"datafattura", "datacompetenza"}
                    For Each Estremo As String In {"da", "a"}
                        Dim Sel As New SelezionaData.SelezionaData(Login, "Sel" & Campo & Estremo, Me.ClientID & "_Container4", False)
                        ' A date is restored only when the request already carries a valid one, so
                        ' redrawing the form after a failed check keeps the user's dates.
                        If Utility.IsDate((Request(Campo & Estremo) & "").Trim()) Then Sel.Parse(Request(Campo & Estremo))
                        RigaStampaFatture(Tabella, Campo & Estremo, Sel)
                        ' Each fragment closes the JavaScript string and reads the Anno, Mese and
                        ' Giorno fields at click time. It pads them to 4, 2 and 2 digits, then
                        ' reopens the string. The element IDs must match the "Sel" IDs created
                        ' just above.
                        Url &= "&" & Campo & Estremo & "='+PadLeftNumber($('" & Me.ClientID & "_Sel" & Campo & Estremo & "_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_Sel" & Campo & Estremo & "_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_Sel" & Campo & Estremo & "_Giorno').value,2)+'"
                    Next
                Next
                Dim Campi As New List(Of String) From {"numeroda", "numeroa"}
                ' The list print also filters by report causale and customer, but it skips the
                ' printed/sent drop-downs and the option checkboxes.
                If Tipo = "elenco" Then Campi.AddRange({"reportcausale", "findclieint"})
                For Each Campo As String In Campi
                    Dim Txt As New TextBox With {.ID = "Text" & Campo, .CssClass = "InputWhite", .Text = Request(Campo) & ""}
                    RigaStampaFatture(Tabella, Campo, Txt)
                    Url &= "&" & Campo & "='+encodeURIComponent($('" & Me.ClientID & "_Text" & Campo & "').value)+'"
                Next
                If Tipo <> "elenco" Then
                    For Each Campo As String In {"stampato", "inviato"}
                        Dim Drop As New DropDownList With {.ID = "Drop" & Campo, .CssClass = "InputWhite"}
                        ' The empty value means no filter, while "1" and "0" mean yes and no.
                        Drop.Items.Add(New ListItem(Testo("tutte"), ""))
                        Drop.Items.Add(New ListItem(Testo("si"), "1"))
                        Drop.Items.Add(New ListItem(Testo("no"), "0"))
                        RigaStampaFatture(Tabella, Campo, Drop)
                        Url &= "&" & Campo & "='+$('" & Me.ClientID & "_Drop" & Campo & "').value+'"
                    Next
                End If
            End If
            If Tipo <> "elenco" Then
                For Each Campo As String In {"archivia", "inviamail", "stampaimballi"}
                    RigaStampaFatture(Tabella, Campo, New HtmlInputCheckBox With {.ID = "Check" & Campo})
                    ' The checked state is sent as "true" or "false".
                    Url &= "&" & Campo & "='+$('" & Me.ClientID & "_Check" & Campo & "').checked+'"
                Next
            End If
            GeneraUrl(Url)
            Dim Bottone As New HtmlInputButton With {.Value = Testo("conferma")}
            Bottone.Attributes.Add("class", "ButtonBlue")
            Bottone.Attributes.Add("onclick", "DeActivateActionKeyList('windowstampafatture');DeActivateFunctionKeyList('toolwindowstampafatture');AjaxExecute('" & Url & "','" & Js(Request("container2")) & "','POST','windowstampafatture');")
            RigaStampaFatture(Tabella, "", Bottone)
            Window.Controls.Add(Tabella)
            Me.Controls.Add(Window)
            ' Container4 is the DIV that the SelezionaData controls above name as their container,
            ' so it must exist in the same output.
            Me.Controls.Add(New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowstampafatture"))
            Me.Controls.Add(New HtmlGenericControl("DIV") With {.ID = "Container4"})
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub RigaStampaFatture(ByRef Tabella As Table, ByVal Chiave As String, ByVal Controllo As Control)
        Dim Riga As New TableRow
        ' An empty key gives a blank label cell and a right-aligned control cell, which is used
        ' for the confirm button row.
        Riga.Cells.Add(New TableCell With {.CssClass = "BlueCell", .Width = Unit.Percentage(40), .Text = If(Chiave = "", "&nbsp;", Testo(Chiave))})
        Dim Cella As New TableCell
        If Chiave = "" Then Cella.HorizontalAlign = HorizontalAlign.Right
        Cella.Controls.Add(Controllo)
        Riga.Cells.Add(Cella)
        Tabella.Rows.Add(Riga)
    End Sub

    Private Function Testo(ByVal Chiave As String) As String
        ' A missing translation falls back to the key itself, so unknown captions show as raw keys
        ' rather than failing.
        Return If(Language.ContainsKey(Chiave), Language(Chiave), Chiave)
    End Function

    Private Function Js(ByVal Valore As String) As String
        ' UrlEncode runs first so the value is safe as a query-string parameter.
        ' JavaScriptStringEncode then escapes it for the quoted script string.
        Return HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(Valore & ""))
    End Function
#End Region

#Region "Acconti"
    ''' <summary>Deletes the advance chiaveacconto of chiavefattura and redraws the advances window.</summary>
    Private Sub EliminaAcconto()
        Try
            ' A missing or non-numeric key makes CInt throw, and that ends in the same error
            ' window as a failed delete.
            If Not FunzioniFattureVendita.EliminaAcconto(CInt(Request("chiavefattura")), CInt(Request("chiaveacconto")), True) Then
                Throw New Exception("er_eliminaacconto")
            End If
            GeneraWindowAcconti()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_eliminaacconto", Request))
        End Try
    End Sub

    ''' <summary>"" when the advance may be inserted, else an at_ key naming the field to fix.</summary>
    Private Function ControllaDatiInsAcconto() As String
        Try
            Dim Valore As Decimal = 0
            ' A comma is turned into a dot before parsing with the invariant culture, so "12,50"
            ' becomes 12.50. Zero, negative values and text all return "at_valore".
            If Not Decimal.TryParse((Request("valoreacconto") & "").Trim().Replace(",", "."), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, Valore) OrElse Valore <= 0 Then Return "at_valore"
            ' Advances from a payment need a payment type and a valid date. Advances from an
            ' invoice need a positive selected invoice key instead.
            If Request("azione") & "" = "insertaccontoscad" Then
                If (Request("tipopagamentoacc") & "").Trim() = "" Then Return "at_tipopagamento"
                If Not Utility.IsDate((Request("dataacconto") & "").Trim()) Then Return "at_data"
            ElseIf Not Integer.TryParse((Request("chiavefatturaaccontosel") & "").Trim(), 0) OrElse CInt(Request("chiavefatturaaccontosel")) <= 0 Then
                Return "at_selfatacconto"
            End If
            Dim Testata As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(CInt(Request("chiavefattura")))
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
            ' The advance may not exceed the invoice total, which the insert window shows as the
            ' residual.
            If Valore > Testata.Totale Then Return "at_valore"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllodatiinsacconto"
        End Try
    End Function

    ''' <summary>Inserts an advance from a payment (insertaccontoscad) or from an advance invoice (insertaccontofatt), then reloads the advances window.</summary>
    Private Sub InserisciAcconto()
        Try
            Dim ChiaveFatturaAcconto As Integer = 0, Data As Integer = 0, Pagamento As String = ""
            If Request("azione") & "" = "insertaccontoscad" Then
                ' The date is sent as yyyyMMdd and was already checked by ControllaDatiInsAcconto.
                Data = CInt(Request("dataacconto"))
                Pagamento = (Request("tipopagamentoacc") & "").Trim()
            Else
                ChiaveFatturaAcconto = CInt(Request("chiavefatturaaccontosel"))
                Dim FatturaAcconto As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ChiaveFatturaAcconto)
                If FatturaAcconto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFatturaAcconto)
                ' An advance taken from an invoice gets that invoice's date, and no payment type
                ' is sent for it.
                Data = FatturaAcconto.DataFattura
            End If
            ' The value is passed as the trimmed request text, not as the Decimal parsed during
            ' the check.
            If Not FunzioniFattureVendita.InserisciAcconto(CInt(Request("chiavefattura")), ChiaveFatturaAcconto, Data, (Request("valoreacconto") & "").Trim(), Pagamento, True) Then
                Throw New Exception("er_inserisciacconto")
            End If
            Dim Url As String = "app=" & Request("app") & "&page=" & Request("page") & "&azione=gestioneacconti"
            GeneraUrl(Url, False, False, True)
            Dim Script As New HtmlGenericControl("SCRIPT")
            ' The success script turns off the window's key lists and re-posts gestioneacconti
            ' into container2, which redraws the advances list.
            Script.InnerHtml = "DeActivateActionKeyList('windowacconti');DeActivateFunctionKeyList('toolwindowacconti');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowacconti');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the insert form is rebuilt before the error window is added, so the user
            ' can correct the data and retry.
            GeneraWindowInserisciAcconto()
            Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "er_inserisciacconto", Request))
        End Try
    End Sub

    Private Sub GeneraWindowInserisciAcconto_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal TestataFattura As TestataFatturaVendita)
        Try
            Dim Tabella As New Table With {.CssClass = "WhiteTable", .Width = Unit.Percentage(100), .CellPadding = 3, .CellSpacing = 0}
            Dim Riga As New TableRow
            Dim CellaIcona As New TableCell With {.RowSpan = 2, .Width = Unit.Pixel(80)}
            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            CellaIcona.Controls.Add(Icona)
            Riga.Cells.Add(CellaIcona)
            ' The title uses the current action key, insertaccontoscad or insertaccontofatt, as
            ' its caption.
            Riga.Cells.Add(New TableCell With {.CssClass = "BlueCell", .Text = Testo(Request("azione") & "") & " - " & Testo("fattura") & " n. " & TestataFattura.NumeroFattura})
            Tabella.Rows.Add(Riga)
            Riga = New TableRow
            ' The total is shown with two decimals in the current culture's format.
            Riga.Cells.Add(New TableCell With {.CssClass = "BlueCell", .Text = Testo("residuo") & " : " & TestataFattura.Totale.ToString("N2")})
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

End Class
