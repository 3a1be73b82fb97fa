' Builds the sales-invoice print dialog inside a WebWindow: a header strip with icon and title,
' then a form whose rows depend on the "tipo" and "sezione" request values, on the document types
' the user may insert, and on company parameters. Request values prefill each field, so the window
' reopens with earlier choices. The "Continua" button does no server postback. Its onclick script
' assembles a query string from the fields' current browser values and sends it through
' AjaxExecute with confermato=true. The control IDs set here and the element IDs read by that
' script must stay in step.
Imports System.Collections.Generic

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Generazione Windows"

    ''' <summary>
    ''' Adds the header, then builds a two-level layout: an outer padded table with one cell holding
    ''' the four-column WhiteTable (label 20%, value 35%, label 10%, value 35%). The outer table is
    ''' attached to Window only at the very end. Any exception along the way therefore leaves only
    ''' the header in the window; the Catch logs it and does not rethrow.
    ''' </summary>
    Private Sub GeneraWindowStampaFatture_Tabella(ByRef Window As WebWindow.WebWindow)
        Try

            ' Called first so that the title table comes before the form in Window's control
            ' order.
            GeneraWindowStampaFatture_Tabella_Intestazione(Window)

            Dim TableInside As New Table
            TableInside.CssClass = "PadTable"
            TableInside.Width = Unit.Percentage(100)
            Dim RowInside As New TableRow
            Dim CellInside As New TableCell
            CellInside.CssClass = "PadCell"

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.CellSpacing = 0
            Table.CellPadding = 2
            Table.Width = Unit.Percentage(100)
            Dim Row As New TableRow
            Dim Cell As New TableCell

            ' The Row, Cell, Text, Drop, Check and calendar variables are reassigned for each
            ' field, so afterwards only the control IDs tell the fields apart.
            Dim SelectCalendarDa As SelezionaData.SelezionaData = Nothing
            Dim SelectCalendarA As SelezionaData.SelezionaData = Nothing
            Dim Text As New TextBox
            Dim Drop As New DropDownList
            Dim ListItem As New ListItem("", "")
            Dim Check As New HtmlControls.HtmlInputCheckBox
            ' Later tests do a substring search for FATTURAVENDITA in this list. Any match adds
            ' the sent-state filter, the mail option and their query parameters.
            Dim Lista As String = FunzioniDocumentale.RecuperaListaTipiDocAutorizzati(PWKernel.FunzioniDocumentale.TipoAutorizzazioneDoc.Inserimento)
            ' The archive and mail checkboxes are built only when this result is zero or less; the
            ' same test guards their parameters in the button script.
            Dim ConfigurazioneArchiviaLike As Integer = FunzioniStampe.VerificaPresenzaConfigurazione(PWKernel.FunzioniStampe.Tipologia.Archivia, Login.Utente)
            Dim Button As HtmlControls.HtmlInputButton

            ' With tipo=docselezionati the invoices are already chosen by key, so every filter row
            ' is skipped and only the archive and packaging options can appear. Appending "" turns
            ' a missing request value into an empty string before Trim.
            If (Request("tipo") & "").Trim() <> "docselezionati" Then
                'Date in
                Row = New TableRow
                Cell = New TableCell
                Cell.Width = Unit.Percentage(20)
                Cell.CssClass = "BlueCell"
                ' Each label looks up its text in Language and falls back to the key itself, so a
                ' missing translation shows "datada" rather than failing.
                If Language.ContainsKey("datada") Then
                    Cell.Text = Language("datada")
                Else
                    Cell.Text = "datada"
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(35)
                ' The button script reads DataFattureDa and DataFattureA through _Anno, _Mese and
                ' _Giorno elements, so these IDs cannot be renamed alone.
                SelectCalendarDa = New SelezionaData.SelezionaData(Login, "DataFattureDa", Me.ClientID + "_Container5", False)
                ' Prefill order: an explicit datafatturada wins, otherwise the search window's
                ' finddatacreazioneinizio is reused; with neither, the start date stays empty.
                If Utility.IsDate((Request("datafatturada") & "").Trim) Then
                    SelectCalendarDa.Parse(Request("datafatturada"))
                ElseIf Utility.IsDate((Request("finddatacreazioneinizio") & "").Trim) Then
                    SelectCalendarDa.Parse(Request("finddatacreazioneinizio"))
                End If
                Cell.Controls.Add(SelectCalendarDa)
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.CssClass = "BlueCell"
                If Language.ContainsKey("a") Then
                    Cell.Text = Language("a")
                Else
                    Cell.Text = "a"
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(35)
                SelectCalendarA = New SelezionaData.SelezionaData(Login, "DataFattureA", Me.ClientID + "_Container5", False)
                ' The end date defaults to today in yyyyMMdd, the same shape the script later
                ' builds. A request date replaces it only if it passes Utility.IsDate.
                SelectCalendarA.Parse(Date.Now.ToString("yyyyMMdd"))
                If Utility.IsDate((Request("datafatturaa") & "").Trim) Then
                    SelectCalendarA.Parse(Request("datafatturaa"))
                ElseIf Utility.IsDate((Request("finddatacreazionefine") & "").Trim) Then
                    SelectCalendarA.Parse(Request("finddatacreazionefine"))
                End If
                Cell.Controls.Add(SelectCalendarA)
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
                'Date in
                Row = New TableRow
                Cell = New TableCell
                Cell.Width = Unit.Percentage(20)
                Cell.CssClass = "BlueCell"
                If Language.ContainsKey("datacompetenzada") Then
                    Cell.ToolTip = Language("datacompetenzada")
                Else
                    Cell.ToolTip = "datacompetenzada"
                End If
                If Language.ContainsKey("dtcompda") Then
                    Cell.Text = Language("dtcompda")
                Else
                    Cell.Text = "dtcompda"
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(35)
                ' The competence dates have no fallback parameter and no default, so they start
                ' empty unless the request carries them.
                SelectCalendarDa = New SelezionaData.SelezionaData(Login, "DataCompetenzaDa", Me.ClientID + "_Container5", False)
                If Utility.IsDate((Request("datacompetenzada") & "").Trim) Then
                    SelectCalendarDa.Parse(Request("datacompetenzada"))
                End If
                Cell.Controls.Add(SelectCalendarDa)
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.CssClass = "BlueCell"
                If Language.ContainsKey("a") Then
                    Cell.Text = Language("a")
                Else
                    Cell.Text = "a"
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(35)
                SelectCalendarA = New SelezionaData.SelezionaData(Login, "DataCompetenzaA", Me.ClientID + "_Container5", False)
                If Utility.IsDate((Request("datacompetenzaa") & "").Trim) Then
                    SelectCalendarA.Parse(Request("datacompetenzaa"))
                End If
                Cell.Controls.Add(SelectCalendarA)
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
                'Numero 1
                Row = New TableRow
                Cell = New TableCell
                Cell.Width = Unit.Percentage(20)
                Cell.CssClass = "BlueCell"
                If Language.ContainsKey("numeroda") Then
                    Cell.Text = Language("numeroda")
                Else
                    Cell.Text = "numeroda"
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(35)
                Text = New TextBox
                Text.Width = Unit.Percentage(80)
                Text.ID = "TextNumeroDa"
                Text.CssClass = "InputWhite"
                ' The start number falls back to the search field findnumerofattura; the end
                ' number takes only its own parameter.
                If (Request("numeroda") & "").Trim <> "" Then
                    Text.Text = Request("numeroda")
                ElseIf (Request("findnumerofattura") & "").Trim <> "" Then
                    Text.Text = Request("findnumerofattura")
                End If
                Cell.Controls.Add(Text)
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(10)
                Cell.CssClass = "BlueCell"
                If Language.ContainsKey("a") Then
                    Cell.Text = Language("a")
                Else
                    Cell.Text = "a"
                End If
                Row.Cells.Add(Cell)
                Cell = New TableCell
                Cell.Width = Unit.Percentage(35)
                Text = New TextBox
                Text.Width = Unit.Percentage(80)
                Text.ID = "TextNumeroA"
                Text.CssClass = "InputWhite"
                If (Request("numeroa") & "").Trim <> "" Then Text.Text = Request("numeroa")
                Cell.Controls.Add(Text)
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)

                ' The list report (tipo=elenco) gets a reason filter instead of the printed and
                ' sent filters. The two blocks test the same trimmed value and so never both run.
                If (Request("tipo") & "").Trim = "elenco" Then
                    Row = New TableRow
                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(20)
                    Cell.CssClass = "BlueCell"
                    If Language.ContainsKey("causale") Then
                        Cell.Text = Language("causale")
                    Else
                        Cell.Text = "causale"
                    End If
                    Row.Cells.Add(Cell)
                    Cell = New TableCell
                    Cell.ColumnSpan = 3
                    ' Searches an_causaliven restricted to the login's company and to rows with an
                    ' empty STATO. It autocompletes from one character with single selection. The
                    ' script reads the chosen key from the _FindCausale_Hidden element.
                    Dim FindCausaleVen As New PopUpRicerca.PopupRicerca(Login, "FindCausale", "an_causaliven", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID + "_Container5", False, Nothing)
                    FindCausaleVen.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
                    FindCausaleVen.DescriptionField = "DESCRIZIONE"
                    FindCausaleVen.Filter = "DITTA='" & Login.Azienda & "' AND STATO =''"
                    FindCausaleVen.orderBy = "DESCRIZIONE"
                    FindCausaleVen.Width = Unit.Percentage(98)
                    FindCausaleVen.NumeroMinimoCaratteriXAutocompletamentoValue = 1
                    FindCausaleVen.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
                    If (Request("findcausale") & "").Trim <> "" Then FindCausaleVen.Value = Request("findcausale")
                    Cell.Controls.Add(FindCausaleVen)
                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)
                End If

                If (Request("tipo") & "").Trim <> "elenco" Then
                    Row = New TableRow
                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(20)
                    Cell.CssClass = "BlueCell"
                    If Language.ContainsKey("stampato") Then
                        Cell.Text = Language("stampato")
                    Else
                        Cell.Text = "stampato"
                    End If
                    Row.Cells.Add(Cell)
                    Cell = New TableCell
                    Cell.ColumnSpan = 3
                    Cell.VerticalAlign = VerticalAlign.Top
                    ' Posts "", "true" or "false" under the labels V and X. Setting SelectedValue
                    ' to a request value not among these items throws, and the Catch then drops
                    ' the whole form.
                    Drop = New DropDownList
                    Drop.Width = Unit.Pixel(50)
                    Drop.CssClass = "InputWhite"
                    Drop.ID = "DropStampato"
                    ListItem = New ListItem("", "")
                    Drop.Items.Add(ListItem)
                    ListItem = New ListItem("V", "true")
                    Drop.Items.Add(ListItem)
                    ListItem = New ListItem("X", "false")
                    Drop.Items.Add(ListItem)
                    If (Request("stampato") & "").Trim <> "" Then Drop.SelectedValue = Request("stampato") & ""
                    Cell.Controls.Add(Drop)
                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)

                    ' Sent-state filter with values "", "I", "T" and "N", built only when
                    ' FATTURAVENDITA appears in Lista.
                    If Not (Lista.IndexOf("FATTURAVENDITA") = -1) Then
                        'Inviato
                        Row = New TableRow
                        Cell = New TableCell
                        Cell.Width = Unit.Percentage(20)
                        Cell.CssClass = "BlueCell"
                        If Language.ContainsKey("inviato") Then
                            Cell.Text = Language("inviato")
                        Else
                            Cell.Text = "inviato"
                        End If
                        Row.Cells.Add(Cell)
                        Cell = New TableCell
                        Cell.ColumnSpan = 3
                        Cell.VerticalAlign = VerticalAlign.Top
                        Drop = New DropDownList
                        Drop.Width = Unit.Pixel(50)
                        Drop.CssClass = "InputWhite"
                        Drop.ID = "DropInviato"
                        ListItem = New ListItem("", "")
                        Drop.Items.Add(ListItem)
                        ListItem = New ListItem("V", "I")
                        Drop.Items.Add(ListItem)
                        ListItem = New ListItem("[]", "T")
                        Drop.Items.Add(ListItem)
                        ListItem = New ListItem("X", "N")
                        Drop.Items.Add(ListItem)
                        If (Request("inviato") & "").Trim <> "" Then Drop.SelectedValue = Request("inviato") & ""
                        Cell.Controls.Add(Drop)
                        Row.Cells.Add(Cell)
                        Table.Rows.Add(Row)
                    End If
                End If
                ' Blank full-width row closing the filter section.
                Row = New TableRow
                Cell = New TableCell
                Cell.ColumnSpan = 4
                Cell.Text = "&nbsp;"
                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)

            End If
            
            ' Archive, mail and packaging options are left out of the list report but shown for
            ' both filtered and selected-document printing.
            If (Request("tipo") & "").Trim <> "elenco" Then
                If ConfigurazioneArchiviaLike <= 0 Then
                    Row = New TableRow
                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(20)
                    Cell.CssClass = "BlueCell"
                    If Language.ContainsKey("archivia") Then
                        Cell.Text = Language("archivia")
                    Else
                        Cell.Text = "archivia"
                    End If
                    Row.Cells.Add(Cell)
                    Cell = New TableCell
                    Cell.ColumnSpan = 3
                    Cell.VerticalAlign = VerticalAlign.Top
                    Check = New HtmlControls.HtmlInputCheckBox
                    Check.ID = "CheckArchivia"
                    ' In the prefatture section archiving is forced off and locked. The mail
                    ' checkbox then stays disabled, because only ticking archive enables it.
                    If (Request("sezione") & "").Trim = "prefatture" Then
                        Check.Checked = False
                        Check.Disabled = True
                    End If

                    If Not (Lista.IndexOf("FATTURAVENDITA") = -1) Then
                        ' Unchecking archive clears and disables the mail checkbox; checking it
                        ' re-enables mail. Mail is created disabled, so it can be ticked only
                        ' after archive.
                        Check.Attributes.Add("onclick", "if($('" & Me.ClientID & "_CheckArchivia').checked==false){$('" & Me.ClientID & "_CheckInviaMail').checked=false;$('" & Me.ClientID & "_CheckInviaMail').disabled=true;}else{$('" & Me.ClientID & "_CheckInviaMail').disabled=false;}")
                    End If
                    Cell.Controls.Add(Check)
                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)

                    If Not (Lista.IndexOf("FATTURAVENDITA") = -1) Then
                        Row = New TableRow
                        Cell = New TableCell
                        Cell.Width = Unit.Percentage(20)
                        Cell.CssClass = "BlueCell"
                        If Language.ContainsKey("inviamail") Then
                            Cell.Text = Language("inviamail")
                        Else
                            Cell.Text = "inviamail"
                        End If
                        Row.Cells.Add(Cell)
                        Cell = New TableCell
                        Cell.ColumnSpan = 3
                        Cell.VerticalAlign = VerticalAlign.Top
                        Check = New HtmlControls.HtmlInputCheckBox
                        Check.ID = "CheckInviaMail"
                        Check.Disabled = True
                        Cell.Controls.Add(Check)
                        Row.Cells.Add(Cell)
                        Table.Rows.Add(Row)
                    End If
                End If

                ' The packaging option appears only when the company parameter MODALITASTAMPA is
                ' "GALDANEX", and it starts checked. The condition is repeated at 394 for the posted
                ' field.
                If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali.Item("MODALITASTAMPA") & "").trim = "GALDANEX" Then
                    Row = New TableRow
                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(55)
                    Cell.CssClass = "BlueCell"
                    If Language.ContainsKey("stampaimballi") Then
                        Cell.Text = Language("stampaimballi")
                    Else
                        Cell.Text = "stampaimballi"
                    End If
                    Row.Cells.Add(Cell)
                    Cell = New TableCell
                    Cell.Width = Unit.Percentage(45)
                    ' Starts checked, so packaging prints by default unless the user clears it.
                    Check = New HtmlControls.HtmlInputCheckBox
                    Check.ID = "CheckStampaImballi"
                    Check.Checked = True
                    Cell.Controls.Add(Check)
                    Row.Cells.Add(Cell)
                    Table.Rows.Add(Row)
                End If
            End If
            ' CORPO
            ' BOTTONE STAMPA
            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New TableRow
            Cell = New TableCell
            Cell.ColumnSpan = 4
            Cell.HorizontalAlign = HorizontalAlign.Right
            Button = New HtmlControls.HtmlInputButton
            Button.Value = "Continua"
            Button.Attributes.Add("class", "ButtonBlue")
            Dim Action As String = ""
            ' Server values are JavaScript-string-encoded because the whole Action ends up inside
            ' a single-quoted literal passed to AjaxExecute.
            Action = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            Action += "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            Action += "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            Action += "&confermato=true"

            ' Selected-document printing forwards the invoice keys unchanged and marks tipo. No
            ' filter parameters are sent, because their controls were never created.
            If (Request("tipo") & "").Trim = "docselezionati" Then
                Action += "&chiavifatture=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiavifatture") & "")
                Action += "&tipo=docselezionati"
            Else
                ' Each "'+...+'" fragment closes the string literal, splices in a live expression
                ' and reopens the literal, so the browser reads field values at click time. With
                ' "12" typed in the start box the request carries &numeroda=12.
                Action += "&numeroda='+encodeURIComponent($('" & Me.ClientID & "_TextNumeroDa').value)+'"
                Action += "&numeroa='+encodeURIComponent($('" & Me.ClientID & "_TextNumeroA').value)+'"
                ' Each date is rebuilt as yyyyMMdd by padding its parts: year to 4 digits, month
                ' and day to 2, so month "3" and day "5" become "03" and "05".
                Action += "&datafatturada='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Giorno').value, 2) +'"
                Action += "&datafatturaa='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Giorno').value, 2) +'"
                Action += "&datacompetenzada='+ PadLeftNumber($('" & Me.ClientID & "_DataCompetenzaDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataCompetenzaDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataCompetenzaDa_Giorno').value, 2) +'"
                Action += "&datacompetenzaa='+ PadLeftNumber($('" & Me.ClientID & "_DataCompetenzaA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataCompetenzaA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataCompetenzaA_Giorno').value, 2) +'"
                ' Only one parameter group is sent, matching the filter rows that were built. In
                ' the else branch the trimmed tipo can only be "elenco".
                If (Request("tipo") & "").Trim <> "elenco" Then
                    Action += "&stampato='+ $('" & Me.ClientID & "_DropStampato').value +'"
                    If Not (Lista.IndexOf("FATTURAVENDITA") = -1) Then Action += "&inviato='+ $('" & Me.ClientID & "_DropInviato').value +'"
                Else
                    Action += "&tipo=" & (Request("tipo") & "").Trim
                    Action += "&reportcausale='+ $('" & Me.ClientID & "_FindCausale_Hidden').value +'"
                End If
            End If
            ' These conditions repeat the ones used when building the checkboxes. If they drift
            ' apart, the script would reference elements that were never rendered.
            If (Request("tipo") & "").Trim <> "elenco" Then
                If ConfigurazioneArchiviaLike <= 0 Then
                    Action += "&archivia='+encodeURIComponent($('" & Me.ClientID & "_CheckArchivia').checked)+'"
                    If Not (Lista.IndexOf("FATTURAVENDITA") = -1) Then Action += "&inviamail='+encodeURIComponent($('" & Me.ClientID & "_CheckInviaMail').checked)+'"
                End If
                ' Sends the packaging choice only under the same company-parameter test that
                ' created CheckStampaImballi.
                If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso (Login.ParametriAziendali.Item("MODALITASTAMPA") & "").trim = "GALDANEX" Then Action += "&stampaimballi='+encodeURIComponent($('" & Me.ClientID & "_CheckStampaImballi').checked)+'"
            End If

            GeneraUrl(Action, False, False, True)
            ' The click first deactivates the action and function key lists of the print window
            ' and its toolbar. It then calls AjaxExecute with the URL, the container named by the
            ' container2 request value, POST, and the windowstampa tag.
            Action = "DeActivateActionKeyList('windowstampa');DeActivateFunctionKeyList('toolwindowstampa');AjaxExecute('" & Action & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowstampa')"
            Button.Attributes.Add("onclick", Action)
            Cell.Controls.Add(Button)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            ' Nesting happens last: the form table goes into the padded cell, then into the outer
            ' table, then into Window.
            CellInside.Controls.Add(Table)
            RowInside.Cells.Add(CellInside)
            TableInside.Rows.Add(RowInside)
            Window.Controls.Add(TableInside)
        Catch ex As Exception
            ' The error is logged with the current user and swallowed, so the caller carries on
            ' with whatever was already added to Window.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the title strip: a 60-pixel cell holding a DIV with the IconDiv and FattureVendita
    ''' classes, then a label cell with the translated stampafatture text. Window.Controls.Add is
    ''' the last step, so on error nothing is added and the failure is only logged.
    ''' </summary>
    Private Sub GeneraWindowStampaFatture_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try

            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0
            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(60)
            Dim IconDiv As New HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell.Controls.Add(IconDiv)
            Row.Cells.Add(Cell)
            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            If Language.ContainsKey("stampafatture") Then
                Cell.Text = Language("stampafatture")
            Else
                Cell.Text = "stampafatture"
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)
            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
End Class
