' Builds the web tables shown on a proforma invoice page: the VAT exemption summary, the list of
' payment due dates with a total check, the customs tariff rows, and the line-items area with its
' toolbar. The functions read through the open ODBC connection and the shared
' TestataFatturaProforma header, and each returns a Table or adds controls to Me.Controls.
' StampaTabellaRighe drives the rows area: it loads the rows filtered by request parameters, adds
' the toolbar, then adds a scroll table whose header, body and footer come from
' StampaTabellaRighe_Header, _Dati and _Totale. Every method catches any exception, logs it with
' the current user and, for the functions, returns Nothing. Visible labels come from the Language
' dictionary, and the key itself is shown when no translation exists.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl
    'Dichiarazione Variabili Globale

    Private Function StampaTabella_Esenzioni(ByRef DBData As OdbcConnection) As Table
        Try
            ' The declaration is only looked up when the header has a positive exemption code;
            ' otherwise the freshly constructed declaration is used, and the Codice test below
            ' decides which text is shown.
            Dim Funzioni As New PWKernel.FunzioniElementi(Login)
            Dim DichEsenzione As New PWKernel.FunzioniElementi.DichiarazioneEsenzione
            If TestataFatturaProforma.EsenzioneIVA > 0 Then
                DichEsenzione = Funzioni.PrelevaDichiarazioneEsenzione(DBData, TestataFatturaProforma.EsenzioneIVA)
                ' A lookup that yields a code of zero or less counts as not found, and the
                ' exception goes to the Catch below, so the caller receives Nothing instead of a
                ' table.
                If DichEsenzione.Codice <= 0 Then
                    Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & TestataFatturaProforma.EsenzioneIVA)
                End If
            End If
            Dim Tabella As New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            If DichEsenzione.Codice = 0 Then
                Cella.Text = "Nessuna Esenzione"
            Else
                ' Start and end dates are stored as eight-digit yyyyMMdd strings and shown as
                ' dd/MM/yyyy. A malformed value makes ParseExact throw, and the whole table is
                ' then lost through the Catch.
                Cella.Text = "Esenzione numero " & DichEsenzione.NumeroEsenzione & " valida dal " & Date.ParseExact(DichEsenzione.DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & " al " & Date.ParseExact(DichEsenzione.DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                Cella.Text &= "<BR>" & DichEsenzione.Nota
                ' Shows the tax subjection code followed by its description from the an_assogiva
                ' table, one item per line separated by <BR>.
                Cella.Text &= "<BR>" & DichEsenzione.AssoggettamentoFiscale & "-" & Utility.GetCodeValue(DBData, "an_assogiva", DichEsenzione.AssoggettamentoFiscale, "CODICE", "DESCRIZIONE")

            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    Private Function StampaTabella_Scadenze(ByRef DBData As OdbcConnection) As Table
        Try
            ' Each due date becomes one single-cell row. If the call returns Nothing, the For Each
            ' throws and the function returns Nothing.
            Dim ListaScadenze As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFatturaProforma.Chiave)
            Dim Tabella As New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Dim totaleimportoscad As Decimal = 0
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing
            For Each Scadenza As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma In ListaScadenze
                Riga = New TableRow
                Cella = New TableCell
                ' A due date that Utility.IsDate rejects is left out, and the cell then starts
                ' with the currency and amount.
                If Utility.IsDate(Scadenza.DataScadenza) Then Cella.Text = Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                Cella.Text &= " " & TestataFatturaProforma.Valuta & " " & Scadenza.Importo.ToString("N2")
                Cella.Text &= " " & Scadenza.Tipopagamento & " - " & Utility.GetCodeValue(DBData, "an_modpag_tipo", Scadenza.Tipopagamento & "", "CODICE", "DESCRIZIONE") & " " & Scadenza.TipoRata
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)
                ' Running total of the instalments, compared below with the amount the invoice
                ' expects to be paid.
                totaleimportoscad = totaleimportoscad + Scadenza.Importo
            Next
            ' The expected amount is taxable total plus taxes minus split-payment tax. For
            ' example, with 100 + 22 - 22 = 100, instalments of 60 and 62 add up to 122 and the
            ' red warning row is appended. The comparison is exact with no rounding tolerance, and
            ' an empty list sums to 0, so the warning appears unless the expected amount is also
            ' 0.
            If totaleimportoscad <> (TestataFatturaProforma.Totale + TestataFatturaProforma.TotaleImposte - TestataFatturaProforma.TotaleImpSplit) Then
                Riga = New TableRow
                Cella = New TableCell
                Cella.CssClass = "RedCell"
                If Language.ContainsKey("at_importoscadenzefat") Then
                    Cella.Text = Language("at_importoscadenzefat")
                Else
                    Cella.Text = "at_importoscadenzefat"
                End If
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)
            End If
            Return Tabella
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    Private Function StampaTabella_TariffeDoganali(ByRef DBData As OdbcConnection) As Table
        Try
            Dim ListaTarifDog As ArrayList = FunzioniFattureProforma.RecuperaRigheTariffaDaKFattura(DBData, TestataFatturaProforma.Chiave)
            Dim Tabella As New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            ' The currency symbol of the company currency is looked up in an_nazioni. Appending ""
            ' turns a missing result into an empty string, so the concatenations below never fail
            ' on it.
            Dim simbolovalaz As String = Utility.GetCodeValue(DBData, "an_nazioni", Login.ValutaAzienda, "CODICEVALUTA", "SIMBOLOVALUTA", False) & ""

            Dim stringa As String = ""
            ' With no list or an empty list, the table gets the single "no customs tariff" row
            ' built in the Else branch.
            If Not ListaTarifDog Is Nothing AndAlso ListaTarifDog IsNot DBNull.Value AndAlso ListaTarifDog.Count > 0 Then
                For Each rigatarif As PWKernel.FunzioniFattureProforma.TariffaDoganaleFtPro In ListaTarifDog
                    stringa = ""
                    Riga = New TableRow
                    Cella = New TableCell
                    ' Each tariff row has three cells: tariff code and origin at 10%, the value
                    ' summary at 90%, and an empty trailing cell.
                    Cella.Width = Unit.Percentage(10)
                    Cella.Text = rigatarif.CodiceTariffa
                    ' The origin suffix is added only when it is not blank once trimmed, so a code
                    ' without origin shows no dangling dash.
                    If (rigatarif.MadeIn & "").Trim <> "" Then
                        Cella.Text &= " - " & rigatarif.MadeIn
                    End If
                    Riga.Cells.Add(Cella)

                    Cella = New TableCell
                    Cella.HorizontalAlign = HorizontalAlign.Left
                    Cella.Width = Unit.Percentage(90)
                    If Language.ContainsKey("valoremerce") Then
                        stringa = Language("valoremerce") & ": "
                    Else
                        stringa = "valoremerce: "
                    End If
                    ' Values are first rounded to two decimals away from zero and then formatted
                    ' with NumeroDecimaliTotali digits. For example, 12.345 becomes 12.35, and
                    ' with three digits it is shown as 12.350 in the current culture's number
                    ' format.
                    stringa = stringa & Decimal.Parse(Math.Round(rigatarif.ValoreMercVA, 2, MidpointRounding.AwayFromZero)).ToString("N" & NumeroDecimaliTotali)
                    ' The entries are separated by non-breaking spaces so the summary stays on one
                    ' line inside the 90% cell.
                    stringa &= " " & simbolovalaz & "&nbsp&nbsp&nbsp"
                    If Language.ContainsKey("suddivisionespese") Then
                        stringa &= Language("suddivisionespese") & ": "
                    Else
                        stringa &= "suddivisionespese:"
                    End If
                    stringa &= Decimal.Parse(Math.Round(rigatarif.ValoreAggVa, 2, MidpointRounding.AwayFromZero)).ToString("N" & NumeroDecimaliTotali) & "&nbsp&nbsp&nbsp"
                    stringa &= " " & simbolovalaz & "&nbsp&nbsp&nbsp"
                    If Language.ContainsKey("valoretotale") Then
                        stringa &= Language("valoretotale") & ": "
                    Else
                        stringa &= "valoretotale:"
                    End If
                    stringa &= Decimal.Parse(Math.Round(rigatarif.VaTotVA, 2, MidpointRounding.AwayFromZero)).ToString("N" & NumeroDecimaliTotali) & "&nbsp&nbsp&nbsp"
                    stringa &= " " & simbolovalaz & "&nbsp&nbsp&nbsp"
                    If Language.ContainsKey("qta") Then
                        stringa &= Language("qta") & ": "
                    Else
                        stringa &= "qta:"
                    End If
                    ' The quantity is not rounded beforehand; the format string alone applies
                    ' NumeroDecimaliQuantita.
                    stringa &= Decimal.Parse(rigatarif.Qta).ToString("N" & NumeroDecimaliQuantita) & "&nbsp&nbsp&nbsp"

                    Cella.Text = stringa
                    Riga.Cells.Add(Cella)

                    Cella = New TableCell
                    Riga.Cells.Add(Cella)

                    Tabella.Rows.Add(Riga)
                Next
            Else
                Riga = New TableRow
                Cella = New TableCell
                If Language.ContainsKey("nessunatariffadoganale") Then
                    Cella.Text = Language("nessunatariffadoganale")
                Else
                    Cella.Text = "nessunatariffadoganale"
                End If
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)
            End If
            Return Tabella
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    Private Sub StampaTabellaRighe(ByRef DBData As OdbcConnection)
        Try
            Dim IndentazioneCorrente As Integer = 0
            ' A single dictionary instance is passed to both the body and the footer builder, so
            ' they share whatever the body puts in it.
            Dim ArrayRifRigheBollo As New Dictionary(Of String, Decimal)
            Dim findtiporiga As String = ""
            ' A blank or missing findtiporiga parameter leaves the filter as an empty string. This
            ' matches the empty first entry of the DropFindTipoRiga list built in the caption.
            If (Request("findtiporiga") & "").Trim <> "" Then
                findtiporiga = Request("findtiporiga")
            End If

            ' The cercaschedaproduct request value is passed as search text, and "" guarantees a
            ' string even when the parameter is absent.
            Dim ListaRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFatturaProforma.Chiave, Request("cercaschedaproduct") & "", True, 0, findtiporiga)

            '----- Imposta Header
            StampaTabellaRighe_ToolBar()

            '----- Dati
            Dim Scroll As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ScroolRigheFattura", 100, False, 0, True, True)
            ' The toolbar has already been added to Me.Controls, so the scroll table comes after
            ' it in control order. Its parts are assigned after it is added.
            Me.Controls.Add(Scroll)
            Dim altezza As Double = 0
            Scroll.Header = StampaTabellaRighe_Header()
            ' IndentazioneCorrente and ArrayRifRigheBollo are given to the body first and then to
            ' the footer, in that order, together with the header total.
            Scroll.Body = StampaTabellaRighe_Dati(DBData, ListaRighe, IndentazioneCorrente, ArrayRifRigheBollo)
            Scroll.Footer = StampaTabellaRighe_Totale(TestataFatturaProforma.Totale, IndentazioneCorrente, ArrayRifRigheBollo)

            Dim ShorcutList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Enter key is bound to the ButtonCercaR control of this user control through its
            ' client ID.
            ShorcutList.EnterKey = Me.ClientID & "_ButtonCercaR"
            Dim Shortcut As New ControlliGrafici.KeyboardManager(Login, ShorcutList, "tabrigheddt")
            Me.Controls.Add(Shortcut)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    Private Sub StampaTabellaRighe_ToolBar()
        Try
            '----- Crea ToolBar
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolschedafattura_righe", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Dim Totale As String = ""

            '------ Menu a tendina
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.ModificaFattura Then
                ' While rows are being reordered, the only button is the confirmation. It reloads
                ' the rows table with azione=caricatabellarighe into this control's
                ' ContainerTableDati and is bound to F4.
                If (Request("azione") & "") = "ordinarighefattura" Then
                    '----- Pulsante Sposta Righe in alto e in basso
                    Dim Url As String = "app=" & Uri.EscapeDataString(Request("app") & "")
                    Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
                    Url &= "&azione=caricatabellarighe"
                    GeneraUrl(Url, True, True, True)
                    If Language.ContainsKey("confermaordinarighefattura") Then
                        Totale = Language("confermaordinarighefattura")
                    Else
                        Totale = "confermaordinarighefattura"
                    End If
                    ToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonMoveRow", Totale, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
                Else
                    ' The insert-row request always targets page 10 and sends the row type chosen
                    ' below.
                    Dim Url As String = "app=" & Uri.EscapeDataString(Request("app") & "")
                    Url &= "&page=10"
                    Url &= "&azione=inseriscirigaliberaproforma"
                    '------ Cerco tipo riga causale
                    Dim tiporigacausale As String = Utility.GetCodeValue(Login.DBAziendaString, "an_causaliven", TestataFatturaProforma.Causale, "CODICE", "TIPOCAUSALE") & ""
                    ' TIPORIGADEFAULT maps CODICE to 1, DESCRITTIVA to 4 and LIBERA to 5. Any
                    ' other value, or no parameter at all, falls back to 1. These are the same
                    ' numbers used by the row type filter in the caption.
                    If (ListaParametri.ContainsKey("TIPORIGADEFAULT")) Then
                        Select Case ListaParametri.Item("TIPORIGADEFAULT")
                            Case "CODICE"
                                Url &= "&tiporiga=" & 1
                            Case "DESCRITTIVA"
                                Url &= "&tiporiga=" & 4
                            Case "LIBERA"
                                Url &= "&tiporiga=" & 5
                            Case Else
                                Url &= "&tiporiga=" & 1
                        End Select
                    Else
                        Url &= "&tiporiga=" & 1
                    End If
                    GeneraUrl(Url, True, True, True)
                    If Language.ContainsKey("inserisciriga") Then
                        Totale = Language("inserisciriga")
                    Else
                        Totale = "inserisciriga"
                    End If
                    ' The new-row response goes to the container named by the container2 request
                    ' value, encoded for a JavaScript string, not to this control's rows
                    ' container.
                    ToolBar.AddButton("AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonAdd", Totale, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F4Key, Nothing)
                    Url = "app=" & Uri.EscapeDataString(Request("app") & "")
                    Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
                    ' The reorder button reloads the same page with azione=ordinarighefattura.
                    ' That switches this toolbar to the confirmation branch above and removes the
                    ' detailed view option. It is bound to F5, while insert takes F4.
                    Url &= "&azione=ordinarighefattura"
                    GeneraUrl(Url, True, True, True)
                    If Language.ContainsKey("ordinarighefattura") Then
                        Totale = Language("ordinarighefattura")
                    Else
                        Totale = "ordinarighefattura"
                    End If
                    ToolBar.AddButton("AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerTableDati','POST');", "ButtonMoveRow", Totale, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)
                End If
            End If

            ' The caption with the view mode and row type selectors is added in both modes and
            ' after the buttons.
            StampaTabellaRighe_ToolBar_Caption(ToolBar)

            Me.Controls.Add(ToolBar)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    Private Sub StampaTabellaRighe_ToolBar_Caption(ByRef ToolBar As ControlliGrafici.ToolBar)
        Try
            Dim Script As String = ""
            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Right
            Dim Label As New Label
            If Language.ContainsKey("modalita") Then
                Label.Text = Language("modalita")
            Else
                Label.Text = "modalita"
            End If
            Cella.Controls.Add(Label)
            Dim DropModalita As New DropDownList
            DropModalita.ID = "DropModalita"
            DropModalita.CssClass = "InputWhite"
            Dim Voce_DropModalita As New ListItem
            Voce_DropModalita.Value = "classica"
            If Language.ContainsKey("visualclassica") Then
                Voce_DropModalita.Text = Language("visualclassica")
            Else
                Voce_DropModalita.Text = "visualclassica"
            End If
            DropModalita.Items.Add(Voce_DropModalita)
            ' The detailed view is offered only outside reorder mode, so in reorder mode the list
            ' holds just the classic view.
            If (Request("azione") & "") <> "ordinarighefattura" Then
                Voce_DropModalita = New ListItem
                Voce_DropModalita.Value = "dettagliata"
                If Language.ContainsKey("visualdettagliata") Then
                    Voce_DropModalita.Text = Language("visualdettagliata")
                Else
                    Voce_DropModalita.Text = "visualdettagliata"
                End If
                DropModalita.Items.Add(Voce_DropModalita)
            End If
            ' Setting SelectedValue to a value missing from the list makes the DropDownList throw.
            ' For example, modalitavisualizza=dettagliata during reordering ends in the Catch, and
            ' the toolbar keeps no caption.
            If (Request("modalitavisualizza") & "").Trim <> "" Then
                DropModalita.SelectedValue = Request("modalitavisualizza")
            Else
                DropModalita.SelectedValue = "classica"
            End If
            Script = "app=" & Uri.EscapeDataString(Request("app") & "")
            Script &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Script &= "&azione=caricatabellarighe"
            Script &= "&tab=" & Uri.EscapeDataString(Request("tab") & "")
            ' The quotes close the JavaScript string literal, so the browser reads both dropdowns'
            ' current values when the change event fires. Each dropdown therefore resends the
            ' other's setting too.
            Script &= "&modalitavisualizza='+ $('" & Me.ClientID & "_DropModalita').value +'"
            Script &= "&findtiporiga='+ $('" & Me.ClientID & "_DropFindTipoRiga').value +'"
            GeneraUrl(Script, True, True, False)
            DropModalita.Attributes.Add("onchange", "AjaxExecute('" & Script & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            Cella.Controls.Add(DropModalita)
            Dim findtiporiga As String = ""
            If (Request("findtiporiga") & "").Trim <> "" Then
                findtiporiga = Request("findtiporiga")
            End If
            Label = New Label
            If Language.ContainsKey("tiporiga") Then
                Label.Text = Language("tiporiga")
            Else
                Label.Text = "tiporiga"
            End If
            Cella.Controls.Add(Label)
            DropModalita = New DropDownList
            DropModalita.ID = "DropFindTipoRiga"
            DropModalita.CssClass = "InputWhite"
            ' The empty first item means no row type filter. The numeric values are the row type
            ' codes passed back as findtiporiga.
            DropModalita.Items.Add(New ListItem("", ""))
            DropModalita.Items.Add(New ListItem(If(Language.ContainsKey("classica"), Language("classica"), "classica"), 1))
            DropModalita.Items.Add(New ListItem(If(Language.ContainsKey("classicalibera"), Language("classicalibera"), "classicalibera"), 5))
            DropModalita.Items.Add(New ListItem(If(Language.ContainsKey("solovalore"), Language("solovalore"), "solovalore"), 2))
            DropModalita.Items.Add(New ListItem(If(Language.ContainsKey("solovalorelibera"), Language("solovalorelibera"), "solovalorelibera"), 3))
            DropModalita.Items.Add(New ListItem(If(Language.ContainsKey("descrittiva"), Language("descrittiva"), "descrittiva"), 4))
            ' An empty findtiporiga selects the blank item, and an unknown value throws as
            ' explained for the view mode list.
            DropModalita.SelectedValue = findtiporiga
            Script = "app=" & Uri.EscapeDataString(Request("app") & "")
            Script &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Script &= "&azione=caricatabellarighe"
            Script &= "&tab=" & Uri.EscapeDataString(Request("tab") & "")
            Script &= "&modalitavisualizza='+ $('" & Me.ClientID & "_DropModalita').value +'"
            Script &= "&findtiporiga='+ $('" & Me.ClientID & "_DropFindTipoRiga').value +'"
            GeneraUrl(Script, True, True, False)
            ' This handler reloads the rows table exactly like the view mode dropdown, so a change
            ' to either selector keeps both choices.
            DropModalita.Attributes.Add("onchange", "AjaxExecute('" & Script & "','" & Me.ClientID & "_ContainerTableDati','POST');")
            Cella.Controls.Add(DropModalita)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            ' The caption is assigned only after both selectors are built, so an exception above
            ' leaves the toolbar without one.
            ToolBar.Caption = Tabella
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

End Class
