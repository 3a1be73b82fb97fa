' Builds the popup form that adds a component to, or edits a component of, a production order's
' bill of materials, and handles the confirmation and execution of single and bulk component
' deletion. The form builder reads the request parameters (azione, chiaveordine, chiavecomponente,
' componente and the field values) and fills each field from the posted value first, then from the
' stored component when editing, then from product or company defaults. The form posts itself back
' through AjaxExecute calls built here: a search selection reloads the form with the current field
' values, while the confirm button adds confermato=true. The validation function returns a message
' key, and the insert method works out quantities and sequence before inserting and moving to the
' order sheet through VaiSchedaOrdine. Deletion follows the same pattern: a question window posts
' back with confermato=true, then one component is deleted, or several are deleted inside a single
' transaction.
Imports PWKernel

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region
#Region "Modifica o Aggiungi Componente Distinta"
    ''' <summary>
    ''' Concatenating with "" turns a missing parameter into an empty string, and the result is
    ''' escaped for a JavaScript string literal. Every URL built here ends up inside
    ''' AjaxExecute('...'), so a quote in a parameter would otherwise end the literal early.
    ''' </summary>
    Private Function ParametroJs(ByVal Nome As String) As String
        Return Web.HttpUtility.JavaScriptStringEncode(Request(Nome) & "")
    End Function
    ''' <summary>
    ''' Builds the editable table in the given window from the order, the optional stored component
    ''' and the optional chosen product. The header is added before the table, so a failure after
    ''' that point leaves the window with only the header, because the exception is just logged. The
    ''' connection opened here is used only for the order and component lookups.
    ''' </summary>
    Private Sub GeneraWindowAggiungiComponenteDistintaOrdine_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Conn As New Odbc.OdbcConnection
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            ' A Chiave of zero or less means the order was not found. The requested key is part of
            ' the message so the log shows which order failed.
            Dim Ordine As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Conn, Request("chiaveordine"), False, FunzioniCommenti.ModalitaRestituzioneNota.Tutti)
            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request("chiaveordine"))

            Dim ComponenteDistinta As New FunzioniOrdiniProduzione.DistintaOrdine

            ' The stored component is loaded only in edit mode with a non-blank key. Otherwise it
            ' stays a new empty object, and in edit mode without a key the edit branches below
            ' read that empty object's fields.
            If (Request("azione") & "").trim = "modificacomponentedistintaordine" AndAlso (Request("chiavecomponente") & "").trim <> "" Then
                ComponenteDistinta = FunzioniOrdiniProduzione.RecuperaDistinta(Conn, Request("chiavecomponente"))
                If ComponenteDistinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta_" & Request("chiavecomponente"))
            End If

            Dim Prodotto As New FunzioniProdotti.Prodotto
            ' The chosen product is needed only to supply the default warehouse and the technical
            ' unit for a new component. It is set when the component search reloads the form.
            If (Request("componente") & "").trim <> "" Then
                Prodotto = FunzioniProdotti.PrelevaProdotto(Request("componente"), False, False)
                If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & Request("chiavecomponente"))
            End If

            GeneraWindowAggiungiComponenteDistintaOrdine_Tabella_Intestazione(Window, Ordine)

            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim Riga As New Web.UI.WebControls.TableRow
            Riga.CssClass = "HeaderRow"
            Dim Cella As Web.UI.WebControls.TableCell = New Web.UI.WebControls.TableHeaderCell
            Cella.ColumnSpan = 12
            Cella.Width = Web.UI.WebControls.Unit.Percentage(100)
            If (Request("azione") & "").trim = "modificacomponentedistintaordine" Then
                If Language.ContainsKey("modificaparametricomponente") Then
                    Cella.Text = Language("modificaparametricomponente")
                Else
                    Cella.Text = "modificaparametricomponente"
                End If
            Else
                If Language.ContainsKey("inserisciparametrinuovocomponente") Then
                    Cella.Text = Language("inserisciparametrinuovocomponente")
                Else
                    Cella.Text = "inserisciparametrinuovocomponente"
                End If
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(20)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("componente") Then
                Cella.Text = Language("componente")
            Else
                Cella.Text = "componente"
            End If
            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 3
            ' In edit mode the component cannot be changed and is shown as truncated text with the
            ' full text as tooltip. When adding, a product search is shown, and choosing a product
            ' reloads the whole form so that warehouse and unit defaults follow the new product.
            If (Request("azione") & "").trim = "modificacomponentedistintaordine" Then
                Cella.CssClass = "textTruncate"
                Cella.Text = ComponenteDistinta.CodiceProdotto & " - " & ComponenteDistinta.DescrizioneProdotto
                Cella.ToolTip = Cella.Text
            Else
                Dim Ricerca As New PopUpRicerca.PopupRicerca(Login, "RicercaComponente", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                Ricerca.Width = Web.UI.WebControls.Unit.Percentage(90)
                Ricerca.HighLight = True
                If (Request("componente") & "").trim <> "" Then Ricerca.Value = Request("componente")
                Dim QS As String = "app=" & ParametroJs("app")
                QS &= "&page=" & ParametroJs("page")
                QS &= "&azione=" & ParametroJs("azione")
                QS &= "&chiaveordine=" & ParametroJs("chiaveordine")
                QS &= "&chiavefase=" & ParametroJs("chiavefase")
                ' Each '+...+' fragment closes the JavaScript literal, appends the URI-encoded
                ' live value of a client field and reopens the literal. The string therefore only
                ' works inside the single-quoted AjaxExecute argument. The element IDs must match
                ' the names given to the popups and to TextCoefficiente below.
                QS &= "&componente='+encodeURIComponent($('" & Me.ClientID & "_RicercaComponente_Hidden').value)+'"
                QS &= "&magazzino='+encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzino_Hidden').value)+'"
                QS &= "&coefficiente='+encodeURIComponent($('" & Me.ClientID & "_TextCoefficiente').value)+'"
                QS &= "&fase='+encodeURIComponent($('" & Me.ClientID & "_RicercaFase_Hidden').value)+'"
                GeneraUrl(QS, True, True, False)
                ' The action and function key lists of the window are turned off before the reload
                ' call. The reply is loaded into the container named by the container2 parameter.
                Ricerca.OnChangeValue = "DeActivateActionKeyList('windowaggiungicomponentedistinta');DeActivateFunctionKeyList('toolwindowaggiungicomponentedistinta');AjaxExecute('" & QS & "','" & ParametroJs("container2") & "','POST','windowaggiungicomponentedistinta');"
                Cella.Controls.Add(Ricerca)
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)


            Riga = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(20)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("magazzinoprelievo") Then
                Cella.Text = Language("magazzinoprelievo")
            Else
                Cella.Text = "magazzinoprelievo"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(30)
            Dim Ricerca1 As New PopUpRicerca.PopupRicerca(Login, "RicercaMagazzino", "an_magazzini", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Ricerca1.Width = Web.UI.WebControls.Unit.Percentage(80)
            Ricerca1.HighLight = True
            ' The warehouse is taken from the first of these that applies: the posted value, the
            ' stored component when editing, the product's default picking warehouse, and the
            ' MAGAZZINOPRINCIPALE company parameter. For example, a new component whose product
            ' has no default picks up MAGAZZINOPRINCIPALE if that parameter is set and not blank;
            ' otherwise the field stays empty.
            If (Request("magazzino") & "").trim <> "" Then
                Ricerca1.Value = Request("magazzino")
            ElseIf (Request("azione") & "").trim = "modificacomponentedistintaordine" Then
                Ricerca1.Value = ComponenteDistinta.Magazzino
            ElseIf (Request("componente") & "").trim <> "" AndAlso (Prodotto.Codice & "").Trim <> "" Then
                If (Prodotto.MagazzinoPrelievoDefault & "").Trim <> "" Then
                    Ricerca1.Value = Prodotto.MagazzinoPrelievoDefault
                ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                    Ricerca1.Value = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
                End If
            End If
            Cella.Controls.Add(Ricerca1)
            Riga.Cells.Add(Cella)


            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(20)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("coefficiente") Then
                Cella.Text = Language("coefficiente")
            Else
                Cella.Text = "coefficiente"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(30)
            Dim lbl As New Web.UI.WebControls.Label
            lbl.Width = Web.UI.WebControls.Unit.Percentage(40)
            ' The unit shown next to the coefficient is the stored unit when editing, or the
            ' product's technical unit when a product has been chosen.
            If (Request("azione") & "").trim = "modificacomponentedistintaordine" Then
                lbl.Text = ComponenteDistinta.UnitaMisura
            ElseIf (Request("componente") & "").trim <> "" AndAlso (Prodotto.Codice & "").Trim <> "" Then
                lbl.Text = Prodotto.UnitaMisuraTecnica
            End If
            Cella.Controls.Add(lbl)
            Dim TextBox As New Web.UI.WebControls.TextBox
            TextBox.ID = "TextCoefficiente"
            TextBox.Width = Web.UI.WebControls.Unit.Percentage(40)
            TextBox.CssClass = "InputRedRight"
            ' A posted coefficient, trimmed, wins over the stored one, so values typed before a
            ' reload are kept. The onkeyup check below only filters input on the client, and the
            ' server validates the value again.
            If (Request("coefficiente") & "").trim <> "" Then
                TextBox.Text = (Request("coefficiente") & "").trim
            ElseIf (Request("azione") & "").trim = "modificacomponentedistintaordine" Then
                TextBox.Text = ComponenteDistinta.Coefficiente
            End If
            TextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Cella.Controls.Add(TextBox)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(20)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("recupero") Then
                Cella.Text = Language("recupero")
            Else
                Cella.Text = "recupero"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 3
            Dim Check As New Web.UI.HtmlControls.HtmlInputCheckBox
            Check.ID = "CheckRecupero"
            ' The client sends the checkbox's checked property as "true" or "false", which
            ' Boolean.Parse accepts. Any other value throws, and the outer catch then logs the
            ' error without adding the table.
            If (Request("recupero") & "").trim <> "" Then
                Check.Checked = Boolean.Parse(Request("recupero"))
            ElseIf (Request("azione") & "").trim = "modificacomponentedistintaordine" Then
                Check.Checked = ComponenteDistinta.Recupero
            End If
            Cella.Controls.Add(Check)
            Dim Lbl1 As New Web.UI.WebControls.Label
            Lbl1.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionerecuperocomponente") Then
                Lbl1.Text = " " & Language("spiegazionerecuperocomponente")
            Else
                Lbl1.Text = " spiegazionerecuperocomponente"
            End If
            Cella.Controls.Add(Lbl1)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(20)
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("faseprod") Then
                Cella.Text = Language("faseprod")
            Else
                Cella.Text = "faseprod"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(80)
            Cella.ColumnSpan = 3
            Dim Ricerca2 As New PopUpRicerca.PopupRicerca(Login, "RicercaFase", "an_prz_fasi", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            Ricerca2.Width = Web.UI.WebControls.Unit.Percentage(80)
            ' The production phase follows the same order as the other fields: the posted value
            ' first, then the stored phase when editing.
            If (Request("fase") & "").trim <> "" Then
                Ricerca2.Value = Request("fase")
            ElseIf (Request("azione") & "").trim = "modificacomponentedistintaordine" Then
                Ricerca2.Value = ComponenteDistinta.FaseProduzioneAssociata
            End If
            Cella.Controls.Add(Ricerca2)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 4
            Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            Cella.Text &= "&nbsp;"
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 4
            Cella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
            Dim Button As New Web.UI.HtmlControls.HtmlInputButton
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonBlue")
            ' In edit mode the component code and key come from the current request, because the
            ' component is fixed. When adding, the component code is read from the search's hidden
            ' field. The confirm URL also carries the recupero state, which the reload URL does
            ' not.
            Dim Url As String = "app=" & ParametroJs("app")
            Url &= "&page=" & ParametroJs("page")
            Url &= "&azione=" & ParametroJs("azione")
            Url &= "&chiaveordine=" & ParametroJs("chiaveordine")
            Url &= "&chiavefase=" & ParametroJs("chiavefase")
            Select Case (Request("azione") & "").trim
                Case "modificacomponentedistintaordine"
                    Url &= "&componente=" & ParametroJs("componente")
                    Url &= "&chiavecomponente=" & ParametroJs("chiavecomponente")
                Case Else
                    Url &= "&componente='+encodeURIComponent($('" & Me.ClientID & "_RicercaComponente_Hidden').value)+'"
            End Select
            Url &= "&magazzino='+encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzino_Hidden').value)+'"
            Url &= "&coefficiente='+encodeURIComponent($('" & Me.ClientID & "_TextCoefficiente').value)+'"
            Url &= "&recupero='+encodeURIComponent($('" & Me.ClientID & "_CheckRecupero').checked)+'"
            Url &= "&fase='+encodeURIComponent($('" & Me.ClientID & "_RicercaFase_Hidden').value)+'"
            GeneraUrl(Url, True, True, False)
            ' The &confermato=true added only here tells the postback apart from the reload sent
            ' by the component search.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowaggiungicomponentedistinta');DeActivateFunctionKeyList('toolwindowaggiungicomponentedistinta');AjaxExecute('" & Url & "&confermato=true','" & ParametroJs("container2") & "','POST','windowaggiungicomponentedistinta');")
            If Language.ContainsKey("conferma") Then
                Button.Value = Language("conferma")
            Else
                Button.Value = "conferma"
            End If
            Cella.Controls.Add(Button)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)
            ' The connection is closed on success, and the Finally closes it if an exception left
            ' it open.
            Conn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Adds a header row with the user's icon, a title and an explanation chosen by azione, plus
    ''' the order number and the quantity. Errors are logged and the window is left as it is.
    ''' </summary>
    Private Sub GeneraWindowAggiungiComponenteDistintaOrdine_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal Ordine As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New Web.UI.WebControls.TableRow
            Dim Cella As New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Pixel(60)
            Dim Icona As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Select Case (Request("azione") & "").trim
                Case "modificacomponentedistintaordine"
                    If Language.ContainsKey("modificacomponentedistinta") Then
                        Window.Title = Language("modificacomponentedistinta")
                    Else
                        Window.Title = "modificacomponentedistinta"
                    End If
                    If Language.ContainsKey("spiegazionemodificacomponentedistinta") Then
                        Cella.Text = Language("spiegazionemodificacomponentedistinta")
                    Else
                        Cella.Text = "spiegazionemodificacomponentedistinta"
                    End If
                Case Else
                    If Language.ContainsKey("aggiungicomponentedistinta") Then
                        Window.Title = Language("aggiungicomponentedistinta")
                    Else
                        Window.Title = "aggiungicomponentedistinta"
                    End If
                    If Language.ContainsKey("spiegazioneaggiungicomponentedistinta") Then
                        Cella.Text = Language("spiegazioneaggiungicomponentedistinta")
                    Else
                        Cella.Text = "spiegazioneaggiungicomponentedistinta"
                    End If
            End Select
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            ' The cell text is raw HTML. The quantity is formatted with N0, so 1500.4 shows as
            ' 1500 with the culture's group separator and no decimals.
            Cella.Text = " Ord. " & Ordine.NumeroOrdine & " " &
                         If(Language.ContainsKey("qta"), Language("qta"), "qta") &
                         ": <font color=#000>" & Ordine.Quantita.ToString("N0") & "</font>"
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the key of the first failed check, or an empty string when the component, warehouse
    ''' and coefficient are all present and the coefficient is positive. For example, coefficient
    ''' "0" gives at_coefficiente. Text that Decimal.Parse cannot read with the current culture
    ''' throws and gives er_ControllaDatiAggiungiComponenteDistintaOrdine. No comma replacement is
    ''' done here, unlike the insert.
    ''' </summary>
    Private Function ControllaDatiAggiungiComponenteDistintaOrdine() As String
        Try
            If (Request("componente") & "").trim = "" Then
                Return "at_componente"
            End If

            If (Request("magazzino") & "").trim = "" Then
                Return "at_magazzino"
            End If

            If (Request("coefficiente") & "").trim = "" OrElse Decimal.Parse(Request("coefficiente")) <= 0 Then
                Return "at_coefficiente"
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiAggiungiComponenteDistintaOrdine"
        End Try
    End Function
    ''' <summary>
    ''' Inserts the new component line for the order, computing the coefficient, the quantity in the
    ''' component's unit and the next sequence number. Any failure is logged and sends the user to
    ''' the order sheet with an error key, and nothing is inserted if the failure happens before the
    ''' insert call.
    ''' </summary>
    Private Sub AggiungiComponenteDistintaOrdine()
        Try
            Dim Ordine As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Request("chiaveordine"), False, FunzioniCommenti.ModalitaRestituzioneNota.Tutti)
            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            ' This is the order's own finished product, needed for its unit conversion, while the
            ' component product comes from the request.
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(Ordine.CodiceProdotto, False, False)
            If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

            Dim ComponenteDistinta As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(Request("componente"), False, False)
            If (ComponenteDistinta.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

            Dim Coefficiente As Decimal = 1
            ' The coefficient defaults to 1 when empty. Commas are turned into dots before parsing
            ' with FormatoDecimali, so the decimal separator typed by the user does not depend on
            ' the server culture.
            If (Request("coefficiente") & "").trim <> "" Then Coefficiente = Decimal.Parse(Request("coefficiente").Replace(",", "."), FormatoDecimali)

            ' The order quantity is moved into the finished product's technical unit when the two
            ' units differ, by dividing by the ratio. For example, an order of 100 with ratio 4
            ' gives 25. A ratio of zero makes the Decimal division throw, which the catch reports
            ' as an error.
            Dim QtaOrdine As Decimal = Ordine.Quantita
            If Prodotto.UnitaMisura <> Prodotto.UnitaMisuraTecnica Then
                QtaOrdine = Ordine.Quantita / Prodotto.RapportoUnitaMisura
            End If

            ' The net quantity is the coefficient times the converted order quantity, multiplied
            ' by the component's ratio when its units differ. For example, coefficient 2 and 25
            ' give 50, and a component ratio of 0.5 turns that into 25.
            Dim QtaNettaInizioProd As Decimal = Coefficiente * QtaOrdine
            If ComponenteDistinta.UnitaMisuraTecnica <> ComponenteDistinta.UnitaMisura Then
                QtaNettaInizioProd *= ComponenteDistinta.RapportoUnitaMisura
            End If

            ' The new line goes 10 after the highest existing SEQUENZA for the order, so a maximum
            ' of 30 gives 40. An order with no lines returns DBNull or an empty value and keeps
            ' 10.
            Dim Sequenza As Integer = 10
            Dim Valore As Object = Utility.GetCodeValue(Login.DBAziendaString, "dt_ordprz_dis", Ordine.Chiave, "CHIAVEORDINE", "MAX(SEQUENZA)", True, Nothing, "")
            If Valore IsNot DBNull.Value AndAlso (Valore & "") <> "" Then Sequenza = Integer.Parse(Valore) + 10

            Dim Recupero As Boolean = False
            If (Request("recupero") & "").trim <> "" Then Recupero = Boolean.Parse(Request("recupero"))

            ' Both start dates are set to the order's planned production start. The phase falls
            ' back to an empty string when not posted, and line, year and week are copied from the
            ' order.
            Dim NewChiave As Integer = FunzioniOrdiniProduzione.InserisciComponenteDistitaOrdineProd(Ordine.Chiave, "", Sequenza, ComponenteDistinta.Codice, ComponenteDistinta.Descrizione, Request("magazzino"), Ordine.LineaProduzione, "", Ordine.DataInizioProdPrevista, Ordine.DataInizioProdPrevista,
                                                                                                     Coefficiente, ComponenteDistinta.UnitaMisura, QtaNettaInizioProd, 0, 0, "", Ordine.Anno, Ordine.Settimana, If(Request("fase"), ""), Recupero, 0)
            ' A key of zero or less is treated as a failed insert, so the success message is shown
            ' only after a positive key.
            If NewChiave <= 0 Then Throw New Exception("er_InserisciComponenteDistitaOrdineProd")

            VaiSchedaOrdine("ok_aggiungicomponentedistinta")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_aggiungicomponentedistinta")
        End Try
    End Sub
#End Region
#Region "Elimina Componente Distinta"
    ''' <summary>
    ''' Shows a 300x100 yes/no window asking to confirm the deletion. Answering yes posts the same
    ''' action back with confermato=true.
    ''' </summary>
    Private Sub GeneraWindowEliminaComponenteDistinta()
        Try

            Dim Window As New WebWindow.QuestionWindow(Login, "windoweliminacomponentedistinta")
            Window.Width = 300
            Window.Height = 100
            If Language.ContainsKey("eliminacomponentedistinta") Then
                Window.Title = Language("eliminacomponentedistinta")
            Else
                Window.Title = "eliminacomponentedistinta"
            End If

            If Language.ContainsKey("domandaeliminacomponentedistinta") Then
                Window.Message &= Language("domandaeliminacomponentedistinta")
            Else
                Window.Message &= "domandaeliminacomponentedistinta"
            End If

            Dim Url As String = "app=" & ParametroJs("app")
            Url &= "&page=" & ParametroJs("page")
            Url &= "&azione=" & ParametroJs("azione")
            ' The component key is reduced by Utility.ValidateString with OnlyNumber instead of
            ' ParametroJs and then encoded on the client, so only the characters that survive that
            ' filter reach the URL.
            Url &= "&chiavecomponente='+ encodeURIComponent('" & Utility.ValidateString(Request("chiavecomponente") & "", TelnoVan.TelnoVan.MatchType.OnlyNumber) & "')+'"
            Url &= "&chiaveordine=" & ParametroJs("chiaveordine")
            GeneraUrl(Url, True, True, False)

            Window.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & ParametroJs("container2") & "','POST');"
            Me.Controls.Add(Window)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the single component named by chiavecomponente and returns to the order sheet with
    ''' an empty message on success. A false result or any exception shows the deletion error key
    ''' instead.
    ''' </summary>
    Private Sub EliminaComponenteDistinta()
        Try
            Dim Result As Boolean = FunzioniOrdiniProduzione.EliminaComponenteDistitaOrdineProduzione(Request("chiavecomponente"))
            If Not Result Then Throw New Exception("er_EliminaDistitaOrdineProduzione")
            VaiSchedaOrdine("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminacomponentedistinta")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every component listed in chiavicomponenti, a comma-separated key list, as one unit
    ''' of work. Conn carries the transaction that all deletions share, and Conn1 is passed to each
    ''' call as a second connection. Blank entries are skipped, so "12,,15," deletes 12 and 15.
    ''' </summary>
    Private Sub EliminaComponentiDistintaMassivo()
        Dim Conn As New Odbc.OdbcConnection
        Dim Conn1 As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()
            Transazione = Conn.BeginTransaction

            Conn1.ConnectionString = Login.DBAziendaString
            Conn1.Open()

            Dim Chiavicomponenti As String = Request("chiavicomponenti")
            For Each Item In Chiavicomponenti.Split(",")
                If (Item & "").Trim = "" Then Continue For
                Dim Result As Boolean = FunzioniOrdiniProduzione.EliminaComponenteDistitaOrdineProduzione(Conn1, Conn, Transazione, Item)
                ' A single failed deletion aborts the loop. The catch then rolls back the
                ' deletions already done in the transaction, so either all listed components are
                ' removed or none are.
                If Not Result Then Throw New Exception("er_EliminaDistitaOrdineProduzione " & Item)
            Next

            VaiSchedaOrdine("")
            Transazione.Commit()
            Conn.Close()
            Conn1.Close()
        Catch ex As Exception
            ' Transazione is Nothing only if the failure happened before BeginTransaction, for
            ' example when the connection cannot open. In that case there is nothing to roll back.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminacomponentedistinta")
        Finally
            If Conn.State <> ConnectionState.Closed Then Conn.Close()
            If Conn1.State <> ConnectionState.Closed Then Conn1.Close()
        End Try
    End Sub
#End Region

End Class
