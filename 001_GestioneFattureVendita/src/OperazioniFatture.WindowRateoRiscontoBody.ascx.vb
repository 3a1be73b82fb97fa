' Builds the editing grid for a sales invoice's accrual and deferral lines (rateo/risconto), one
' table row per line. Each row has a type selector, start and end competence dates, an account
' lookup, an amount, a description and an analytic-accounting checkbox. Rows come from three
' sources in a fixed order: the invoice's existing entries, then accounts from the
' account-to-amount table that no entry already covers, then a set of empty rows. A single running
' index numbers every row, and that same index links each control to the request field read back
' on a postback. Posted values always override stored ones, so a resubmitted form keeps what the
' user typed.
Imports TelnoVan.Extensions

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Contabile"

    ''' <summary>
    ''' Returns the finished Table, or Nothing if any step throws. Rows are numbered from 1 and all
    ''' use the same suffix pattern. Example: 2 existing entries, a hash of 3 accounts with one
    ''' already used by an entry, and NumeroRigheAggiuntive = 1 give rows 1–2 from the entries, rows
    ''' 3–4 from the hash and rows 5–6 as blanks. The six cell widths (10+16+24+15+25+10) add up to
    ''' 100%, so every row lines up under the same columns.
    ''' </summary>
    Private Function GeneraWindowRateoRisconto_Tabella_Body(ByRef DBData As Odbc.OdbcConnection, ByVal HashContoImporto As Hashtable, ByVal ListaRateiRiscontiFattura As ArrayList, ByVal ListaConti As String, ByVal NumeroRigheAggiuntive As Integer) As Table

        Try
            Dim c_Popup As PopUpRicerca.PopupRicerca = Nothing
            Dim txt As TextBox = Nothing
            Dim drop As DropDownList = Nothing
            Dim selData As SelezionaData.SelezionaData = Nothing
            Dim label As Label = Nothing
            Dim checkanalitica As HtmlControls.HtmlInputCheckBox = Nothing
            ' Collects the trimmed account of every entry from the first loop, whatever its key,
            ' so the hash loop can skip accounts already shown.
            Dim ListaContiInseriti As New ArrayList
            Dim TableDettaglio As New Table
            TableDettaglio.CssClass = "CoolGridSmall"
            Dim row As TableRow = Nothing
            Dim cell As TableCell = Nothing
            ' Shared row counter for the first two loops. After them it holds the next free index,
            ' which the blank-row loop offsets by j.
            Dim i As Integer = 1

            ' Existing entries come first, so their indexes (1..Count) stay stable across
            ' postbacks as long as the list does not change.
            If ListaRateiRiscontiFattura IsNot Nothing AndAlso ListaRateiRiscontiFattura.Count > 0 Then
                For Each RateoRiscontoRegistrazione As PWKernel.FunzioniFattureVendita.RateoRiscontoFatVen In ListaRateiRiscontiFattura
                    row = New TableRow()
                    cell = New TableCell()
                    cell.Width = Unit.Percentage(10)
                    drop = New DropDownList()
                    drop.ID = "DropRateoRisconto_" & i
                    drop.CssClass = "InputWhite"
                    drop.Width = Unit.Percentage(90)
                    ' Option values map to the type: -1 means none, 0 means rateo and 1 means
                    ' risconto. A stored Tipo is selected by its integer value, so it must be 0 or
                    ' 1.
                    drop.Items.Add(New ListItem(" ", -1))
                    drop.Items.Add(New ListItem(Language.Translate("rateo", ""), 0))
                    drop.Items.Add(New ListItem(Language.Translate("risconto", ""), 1))
                    ' Pattern repeated for every field: a non-blank posted "<field>_i" wins, and
                    ' otherwise the stored value is used only when Chiave > 0, i.e. the entry has
                    ' a saved key. Appending "" turns a missing request field (Nothing) into an
                    ' empty string, so Trim cannot fail on it.
                    If (Request("rateorisconto_" & i) & "").Trim <> "" Then
                        drop.SelectedValue = Request("rateorisconto_" & i)
                    ElseIf RateoRiscontoRegistrazione.Chiave > 0 Then
                        drop.SelectedValue = CInt(RateoRiscontoRegistrazione.Tipo)
                    End If

                    cell.Controls.Add(drop)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(16)
                    ' Both date pickers are created with the row index in their ID and the
                    ' control's "_Container5" client container. The same prefixes are used in all
                    ' three loops, so IDs stay unique only because the index never repeats.
                    selData = New SelezionaData.SelezionaData(Login, "SelDataCompIni_" & i, Me.ClientID & "_Container5", False)
                    selData.Width = Unit.Percentage(90)

                    ' The start date falls back to the stored value only when Utility.IsDate
                    ' accepts it; otherwise the picker stays empty rather than parsing a bad
                    ' value.
                    If (Request("datacompini_" & i) & "").Trim <> "" Then
                        selData.Parse((Request("datacompini_" & i) & "").Trim)
                    ElseIf RateoRiscontoRegistrazione.Chiave > 0 Then
                        If Utility.IsDate(RateoRiscontoRegistrazione.DataIniComp) Then
                            selData.Parse(RateoRiscontoRegistrazione.DataIniComp)
                        End If
                    End If


                    cell.Controls.Add(selData)
                    label = New Label()
                    label.Text = " - "
                    cell.Controls.Add(label)

                    selData = New SelezionaData.SelezionaData(Login, "SelDataCompFine_" & i, Me.ClientID & "_Container5", False)
                    selData.Width = Unit.Percentage(90)
                    If (Request("datacompfine_" & i) & "").Trim <> "" Then
                        selData.Parse((Request("datacompfine_" & i) & "").Trim)
                    ElseIf RateoRiscontoRegistrazione.Chiave > 0 Then
                        If Utility.IsDate(RateoRiscontoRegistrazione.DataFineComp) Then
                            selData.Parse(RateoRiscontoRegistrazione.DataFineComp)
                        End If
                    End If
                    cell.Controls.Add(selData)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(24)
                    ' The account lookup searches the "an_contige" source on the company database,
                    ' opening in "_Container4". It is bound to the CODICE and DESCRIZIONE columns.
                    c_Popup = New PopUpRicerca.PopupRicerca(Login, "RicercaConto_" & i, "an_contige", Me.ClientID & "_Container4", Login.DBAziendaString, Application, _
                                                            Me.ClientID & "_Container5", False, Nothing)
                    c_Popup.CodeField = "CODICE"
                    c_Popup.DescriptionField = "DESCRIZIONE"
                    ' ListaConti is inserted verbatim into an IN (...) filter, so the caller must
                    ' pass a list already formatted for that clause. An empty string leaves the
                    ' filter as "CODICE IN ()".
                    c_Popup.Filter = "CODICE IN (" & ListaConti & ")"
                    c_Popup.Width = Unit.Percentage(90)
                    If (Request("conto_" & i) & "").Trim <> "" Then
                        c_Popup.Value = (Request("conto_" & i) & "").Trim
                    ElseIf RateoRiscontoRegistrazione.Chiave > 0 AndAlso (RateoRiscontoRegistrazione.Conto & "").Trim <> "" Then
                        c_Popup.Value = (RateoRiscontoRegistrazione.Conto & "").Trim()
                    End If
                    cell.Controls.Add(c_Popup)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(15)

                    txt = New TextBox
                    txt.ID = "TextImporto_" & i
                    txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    txt.CssClass = "InputWhiteRight"
                    txt.Width = Unit.Percentage(90)

                    ' A posted amount has commas replaced with dots and is then parsed with
                    ' FormatoDecimali, so "12,50" is read as 12.50. Text that does not parse
                    ' throws, which ends the whole build in the Catch and returns Nothing.
                    If (Request("importo_" & i) & "").Trim <> "" Then
                        txt.Text = Decimal.Parse(Request("importo_" & i).Replace(",", "."), FormatoDecimali)
                    ElseIf RateoRiscontoRegistrazione.Chiave > 0 Then
                        ' Stored amounts are shown rounded to two decimals, so 123.456 displays as
                        ' 123.46.
                        txt.Text = Math.Round(RateoRiscontoRegistrazione.Importo, 2)
                    End If
                    cell.Controls.Add(txt)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(25)

                    txt = New TextBox
                    txt.ID = "TextDesc_" & i
                    txt.CssClass = "InputWhite"
                    txt.Width = Unit.Percentage(90)

                    If (Request("desc_" & i) & "").Trim <> "" Then
                        txt.Text = (Request("desc_" & i) & "").Trim
                    ElseIf RateoRiscontoRegistrazione.Chiave > 0 Then
                        txt.Text = RateoRiscontoRegistrazione.Descrizione
                    End If
                    cell.Controls.Add(txt)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(10)
                    cell.HorizontalAlign = HorizontalAlign.Center

                    checkanalitica = New HtmlControls.HtmlInputCheckBox()
                    checkanalitica.ID = "CheckAnalitica_" & i
                    checkanalitica.Attributes.Add("class", "inputcheck")

                    ' The posted checkbox value goes through Boolean.Parse, so only "true"/"false"
                    ' (any case) are accepted. Any other non-blank text throws and the method
                    ' returns Nothing.
                    If (Request("checkanalitica_" & i) & "").Trim <> "" Then
                        checkanalitica.Checked = Boolean.Parse((Request("checkanalitica_" & i) & "").Trim)
                    ElseIf RateoRiscontoRegistrazione.Chiave > 0 Then
                        checkanalitica.Checked = RateoRiscontoRegistrazione.UsaAnalitica
                    End If
                    cell.Controls.Add(checkanalitica)
                    row.Cells.Add(cell)

                    TableDettaglio.Rows.Add(row)
                    i += 1
                    ' The account is recorded even for entries with no saved key, so an unsaved
                    ' entry still stops a duplicate row for the same account in the next loop.
                    ListaContiInseriti.Add((RateoRiscontoRegistrazione.Conto & "").Trim())
                Next
            End If

            ' Hashtable enumeration order is not defined, so the order of these rows, and
            ' therefore their indexes, follows the table's internal order rather than insertion
            ' order.
            For Each Conti As DictionaryEntry In HashContoImporto
                ' Keys are trimmed before comparison, matching how the first loop stored the
                ' accounts. Each hash account gets at most one row, and only when no existing
                ' entry already uses it.
                If Not ListaContiInseriti.Contains((Conti.Key & "").trim) Then
                    row = New TableRow()
                    cell = New TableCell()
                    cell.Width = Unit.Percentage(10)
                    drop = New DropDownList()
                    drop.ID = "DropRateoRisconto_" & i
                    drop.CssClass = "InputWhite"
                    drop.Width = Unit.Percentage(90)
                    drop.Items.Add(New ListItem(" ", -1))
                    drop.Items.Add(New ListItem(Language.Translate("rateo", ""), 0))
                    drop.Items.Add(New ListItem(Language.Translate("risconto", ""), 1))
                    ' Rows from the hash have no stored type, date, description or checkbox. Only
                    ' posted values fill those fields, while the account and amount can come from
                    ' the hash.
                    If (Request("rateorisconto_" & i) & "").Trim <> "" Then
                        drop.SelectedValue = Request("rateorisconto_" & i)
                    End If

                    cell.Controls.Add(drop)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(16)
                    selData = New SelezionaData.SelezionaData(Login, "SelDataCompIni_" & i, Me.ClientID & "_Container5", False)
                    selData.Width = Unit.Percentage(90)
                    If (Request("datacompini_" & i) & "").Trim <> "" Then
                        selData.Parse((Request("datacompini_" & i) & "").Trim)
                    End If
                    cell.Controls.Add(selData)
                    label = New Label()
                    label.Text = " - "
                    cell.Controls.Add(label)

                    selData = New SelezionaData.SelezionaData(Login, "SelDataCompFine_" & i, Me.ClientID & "_Container5", False)
                    selData.Width = Unit.Percentage(90)
                    If (Request("datacompfine_" & i) & "").Trim <> "" Then
                        selData.Parse((Request("datacompfine_" & i) & "").Trim)
                    End If
                    cell.Controls.Add(selData)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(24)
                    c_Popup = New PopUpRicerca.PopupRicerca(Login, "RicercaConto_" & i, "an_contige", Me.ClientID & "_Container4", Login.DBAziendaString, Application, _
                                                            Me.ClientID & "_Container5", False, Nothing)
                    c_Popup.CodeField = "CODICE"
                    c_Popup.DescriptionField = "DESCRIZIONE"
                    c_Popup.Filter = "CODICE IN (" & ListaConti & ")"
                    c_Popup.Width = Unit.Percentage(90)
                    ' With nothing posted, the account is preset to the hash key, so the row is
                    ' tied to the account whose amount it carries.
                    If (Request("conto_" & i) & "").Trim <> "" Then
                        c_Popup.Value = (Request("conto_" & i) & "").Trim
                    ElseIf (Conti.Key & "").trim <> "" Then
                        c_Popup.Value = (Conti.Key & "").trim
                    End If
                    cell.Controls.Add(c_Popup)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(15)

                    txt = New TextBox
                    txt.ID = "TextImporto_" & i
                    txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    txt.CssClass = "InputWhiteRight"
                    txt.Width = Unit.Percentage(90)

                    ' Only a positive hash amount prefills the field, rounded to two decimals, so
                    ' an amount of 0 or less leaves the box empty.
                    If (Request("importo_" & i) & "").Trim <> "" Then
                        txt.Text = Decimal.Parse(Request("importo_" & i).Replace(",", "."), FormatoDecimali)
                    ElseIf Conti.Value > 0 Then
                        txt.Text = Math.Round(Conti.Value, 2)
                    End If
                    cell.Controls.Add(txt)
                    row.Cells.Add(cell)

                    cell = New TableCell()
                    cell.Width = Unit.Percentage(25)

                    txt = New TextBox
                    txt.ID = "TextDesc_" & i
                    txt.CssClass = "InputWhite"
                    txt.Width = Unit.Percentage(90)

                    If (Request("desc_" & i) & "").Trim <> "" Then
                        txt.Text = (Request("desc_" & i) & "").Trim
                    End If
                    cell.Controls.Add(txt)
                    row.Cells.Add(cell)


                    cell = New TableCell()
                    cell.Width = Unit.Percentage(10)
                    cell.HorizontalAlign = HorizontalAlign.Center

                    checkanalitica = New HtmlControls.HtmlInputCheckBox()
                    checkanalitica.ID = "CheckAnalitica_" & i
                    checkanalitica.Attributes.Add("class", "inputcheck")

                    If (Request("checkanalitica_" & i) & "").Trim <> "" Then
                        checkanalitica.Checked = Boolean.Parse((Request("checkanalitica_" & i) & "").Trim)
                    End If
                    cell.Controls.Add(checkanalitica)
                    row.Cells.Add(cell)

                    TableDettaglio.Rows.Add(row)
                    ' The index advances only for accounts that actually get a row, so skipped
                    ' accounts leave no gaps in the numbering.
                    i += 1
                End If
            Next

            ' The range 0 To NumeroRigheAggiuntive is inclusive, so it adds NumeroRigheAggiuntive
            ' + 1 blank rows. Passing 0 still yields one empty row.
            For j = 0 To NumeroRigheAggiuntive
                row = New TableRow()
                cell = New TableCell()
                cell.Width = Unit.Percentage(10)
                drop = New DropDownList()
                ' i is not changed in this loop. Each blank row's index is i + j, continuing
                ' straight after the last numbered row, e.g. 5 and 6 when i = 5 and
                ' NumeroRigheAggiuntive = 1.
                drop.ID = "DropRateoRisconto_" & i + j
                drop.CssClass = "InputWhite"
                drop.Width = Unit.Percentage(90)
                drop.Items.Add(New ListItem(" ", -1))
                drop.Items.Add(New ListItem(Language.Translate("rateo", ""), 0))
                drop.Items.Add(New ListItem(Language.Translate("risconto", ""), 1))
                ' Blank rows have no stored source at all. Every field is filled only from the
                ' matching posted value, so user input in extra rows survives a postback.
                If (Request("rateorisconto_" & i + j) & "").Trim <> "" Then
                    drop.SelectedValue = Request("rateorisconto_" & i + j)
                End If

                cell.Controls.Add(drop)
                row.Cells.Add(cell)

                cell = New TableCell()
                cell.Width = Unit.Percentage(16)
                selData = New SelezionaData.SelezionaData(Login, "SelDataCompIni_" & i + j, Me.ClientID & "_Container5", False)
                selData.Width = Unit.Percentage(90)
                If (Request("datacompini_" & i + j) & "").Trim <> "" Then
                    selData.Parse((Request("datacompini_" & i + j) & "").Trim)
                End If
                cell.Controls.Add(selData)
                label = New Label()
                label.Text = " - "
                cell.Controls.Add(label)

                selData = New SelezionaData.SelezionaData(Login, "SelDataCompFine_" & i + j, Me.ClientID & "_Container5", False)
                selData.Width = Unit.Percentage(90)
                If (Request("datacompfine_" & i + j) & "").Trim <> "" Then
                    selData.Parse((Request("datacompfine_" & i + j) & "").Trim)
                End If
                cell.Controls.Add(selData)
                row.Cells.Add(cell)

                cell = New TableCell()
                cell.Width = Unit.Percentage(24)
                c_Popup = New PopUpRicerca.PopupRicerca(Login, "RicercaConto_" & i + j, "an_contige", Me.ClientID & "_Container4", Login.DBAziendaString, Application, _
                                                        Me.ClientID & "_Container5", False, Nothing)
                c_Popup.CodeField = "CODICE"
                c_Popup.DescriptionField = "DESCRIZIONE"
                ' The same account filter is applied to blank rows, so a newly added line can only
                ' pick from the accounts in ListaConti.
                c_Popup.Filter = "CODICE IN (" & ListaConti & ")"
                c_Popup.Width = Unit.Percentage(90)
                If (Request("conto_" & i + j) & "").Trim <> "" Then
                    c_Popup.Value = (Request("conto_" & i + j) & "").Trim
                End If
                cell.Controls.Add(c_Popup)
                row.Cells.Add(cell)

                cell = New TableCell()
                cell.Width = Unit.Percentage(15)

                txt = New TextBox
                txt.ID = "TextImporto_" & i + j
                txt.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                txt.CssClass = "InputWhiteRight"
                txt.Width = Unit.Percentage(90)

                If (Request("importo_" & i + j) & "").Trim <> "" Then
                    ' The amount is parsed in the same way as in the other loops. A malformed
                    ' posted amount here also aborts the whole table.
                    txt.Text = Decimal.Parse(Request("importo_" & i + j).Replace(",", "."), FormatoDecimali)
                End If
                cell.Controls.Add(txt)
                row.Cells.Add(cell)

                cell = New TableCell()
                cell.Width = Unit.Percentage(25)

                txt = New TextBox
                txt.ID = "TextDesc_" & i + j
                txt.CssClass = "InputWhite"
                txt.Width = Unit.Percentage(90)

                If (Request("desc_" & i + j) & "").Trim <> "" Then
                    txt.Text = (Request("desc_" & i + j) & "").Trim
                End If
                cell.Controls.Add(txt)
                row.Cells.Add(cell)

                cell = New TableCell()
                cell.Width = Unit.Percentage(10)
                cell.HorizontalAlign = HorizontalAlign.Center

                checkanalitica = New HtmlControls.HtmlInputCheckBox()
                checkanalitica.ID = "CheckAnalitica_" & i + j
                checkanalitica.Attributes.Add("class", "inputcheck")

                If (Request("checkanalitica_" & i + j) & "").Trim <> "" Then
                    checkanalitica.Checked = Boolean.Parse((Request("checkanalitica_" & i + j) & "").Trim)
                End If
                cell.Controls.Add(checkanalitica)
                row.Cells.Add(cell)

                ' The row is added to the table only after all six cells are built, so a failure
                ' part-way never leaves a partial row in a table that gets returned.
                TableDettaglio.Rows.Add(row)
            Next

            ' Normal exit: the table has the existing-entry rows, then the hash-account rows, then
            ' the blank rows, in that order.
            Return TableDettaglio

        Catch ex As Exception
            ' Any exception in the build (bad posted number, bad boolean, an invalid
            ' SelectedValue, picker errors) is logged with the current user. The caller then
            ' receives Nothing, not a partial table, and must handle it.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
