' Builds the pause and defect sections of the window that edits a time detection. Each section is
' a fieldset holding a ScrollTable, which takes its header and its body as two separate tables.
' For pauses, the body holds one editable row per stored pause, then NumNuovePause rows for pauses
' not yet saved, then blank rows to pad the grid. Each input is filled first from the posted
' request value, then from the stored pause, and finally from a default. This keeps values typed
' before an add or delete round trip, since every button posts the form through AjaxExecute to Url
' with a confermato action.
#Region " Imports "

Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici
Imports PWKernel

#End Region

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region " Dichiarazione Variabili "

#End Region

#Region " Metodi "

    ''' <summary>
    ''' Adds the pause fieldset to CellPrincipale. DBData and ChiaveRilevazione are only passed on
    ''' to the body builder. Any exception is logged and swallowed, so on failure the cell is left
    ''' without the fieldset and the caller gets no sign of it.
    ''' </summary>
    Private Sub GeneraWindowModificaRilevazione_Tabella_Pause(ByRef DBData As OdbcConnection, ByRef CellPrincipale As TableCell, ByVal ChiaveRilevazione As Integer, ByVal ListaPause As ArrayList, ByVal NumNuovePause As Integer, ByRef Url As String)
        Try
            Dim NewFieldset As New HtmlControls.HtmlGenericControl("FieldSet")
            Dim NewLegend As New HtmlControls.HtmlGenericControl("Legend") With {.InnerText = Language.Translate("elencopause", "")}

            NewFieldset.Controls.Add(NewLegend)

            ' The ScrollTable keeps the header and body in separate tables, so the header widths
            ' below must match the body cell widths in
            ' GeneraWindowModificaRilevazione_Tabella_Pause_Dati (20/15/20/15/25/5 percent), or
            ' the columns will not line up.
            Dim ScrollTable As New ScrollTable(Login, Me.ClientID, "ScrollTablePause", 155, True, 0, True, True)
            Dim NewTable As New Table With {.Width = Unit.Percentage(100), .CssClass = "CoolGrid"}

            ' Intestazione
            Dim NewRow As New TableRow With {.CssClass = "HeaderRow"}

            Dim NewCell As New TableHeaderCell With {.Text = Language.Translate("datainizio", ""), .Width = Unit.Percentage(20)}
            NewRow.Cells.Add(NewCell)

            NewCell = New TableHeaderCell With {.Text = Language.Translate("orainizio", ""), .Width = Unit.Percentage(15)}
            NewRow.Cells.Add(NewCell)

            NewCell = New TableHeaderCell With {.Text = Language.Translate("datafine", ""), .Width = Unit.Percentage(20)}
            NewRow.Cells.Add(NewCell)

            NewCell = New TableHeaderCell With {.Text = Language.Translate("orafine", ""), .Width = Unit.Percentage(15)}
            NewRow.Cells.Add(NewCell)

            NewCell = New TableHeaderCell With {.Text = Language.Translate("motivo", ""), .Width = Unit.Percentage(25)}
            NewRow.Cells.Add(NewCell)

            ' The last column has no title text; it holds the button that asks the server for one
            ' more unsaved pause row.
            NewCell = New TableHeaderCell With {.Width = Unit.Percentage(5)}
            Dim AddButton As New HtmlControls.HtmlInputButton
            AddButton.Attributes.Add("class", "ButtonAdd")
            AddButton.Attributes.Add("title", Language.Translate("aggiungipausa", ""))
            ' The click first disables the key lists of the window and its toolbar, then posts to
            ' Url with confermato=aggiungipausa. The result goes into the container named by the
            ' posted container2 value, which is JavaScript-encoded so a quote cannot end the
            ' script literal. Url is inserted as it stands inside single quotes.
            AddButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificarilevazione');DeActivateFunctionKeyList('toolwindowmodificarilevazione');AjaxExecute('" & Url & "&confermato=aggiungipausa','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificarilevazione');")
            NewCell.Controls.Add(AddButton)
            NewRow.Cells.Add(NewCell)

            NewTable.Rows.Add(NewRow)
            ScrollTable.Header = NewTable
            ' If the body builder fails it returns Nothing, and that Nothing becomes the body
            ' here.
            ScrollTable.Body = GeneraWindowModificaRilevazione_Tabella_Pause_Dati(DBData, ChiaveRilevazione, ListaPause, NumNuovePause, Url)
            NewFieldset.Controls.Add(ScrollTable)

            ' The fieldset is attached only at the end, so an exception anywhere above leaves
            ' CellPrincipale unchanged.
            CellPrincipale.Controls.Add(NewFieldset)
        Catch ex As Exception
            ' Logged against the current user and not rethrown.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the body table: existing pauses, then new pauses, then padding, with the same column
    ''' widths as the header. It logs and returns Nothing on any exception. Control IDs and request
    ''' keys carry a per-row suffix, either the pause key or "Nuo" plus an index, so posted values
    ''' can be matched back to their row.
    ''' </summary>
    Private Function GeneraWindowModificaRilevazione_Tabella_Pause_Dati(ByRef DBData As OdbcConnection, ByVal ChiaveRilevazione As Integer, ByVal ListaPause As ArrayList, ByVal NumNuovePause As Integer, ByRef Url As String) As Table
        Try
            Dim Tabella As New Table With {.Width = Unit.Percentage(100), .CssClass = "CoolGrid"}
            ' Keeps the borders of the empty padding cells visible.
            Tabella.Style.Add("empty-cells", "show")

            ' Counts every rendered data row, stored and new, so the padding loop knows how many
            ' blank rows to add.
            Dim NumButton As Integer = 0

            ' Crea la tabella per le pause esistenti
            For Each Pausa As PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre In ListaPause
                ' Each ArrayList element is cast to PausaRilevazioneOre; an element of any other
                ' type throws and ends in the Catch, which returns Nothing.
                Dim NewRow As New TableRow
                NewRow.Style.Add("height", "25px")

                Dim NewCell As TableCell = New TableCell With {.Width = Unit.Percentage(20), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}
                NewRow.Cells.Add(NewCell)

                ' The start date comes from the posted datapausaini<key> if it parses as a date,
                ' then from the stored start, and otherwise from today.
                Dim Data As New SelezionaData.SelezionaData(Login, "SelDataPausaIni" & Pausa.Chiave, Me.ClientID & "_Container5", False)
                Data.HighLight = True
                ' Appending an empty string turns a missing request value (Nothing) into a string
                ' before the date check.
                If Utility.IsDate(Request("datapausaini" & Pausa.Chiave) & "") Then
                    Data.Parse(Request("datapausaini" & Pausa.Chiave))
                ElseIf Pausa.DataOraInizio.Year <> 1 OrElse Pausa.DataOraInizio.Month <> 1 OrElse Pausa.DataOraInizio.Day <> 1 Then
                    Data.Date(Pausa.DataOraInizio)
                Else
                    Data.Date(Date.Now)
                End If
                NewCell.Controls.Add(Data)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(15), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                Dim NewSplitCell As New SplitCell With {.SeparatorText = ":"}

                ' Hour box for the start. The onkeyup check validates the text as an hour. It is
                ' filled from the posted orapausaini<key>, else from the stored hour, and is left
                ' empty if neither exists.
                Dim OraInizio As New TextBox With {.ID = "TextOraPausaIni" & Pausa.Chiave, .CssClass = "InputRed", .Width = Unit.Pixel(20)}
                OraInizio.Style.Add("text-align", "center")
                OraInizio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                If Request("orapausaini" & Pausa.Chiave).IsNotEmpty Then
                    OraInizio.Text = Request("orapausaini" & Pausa.Chiave)
                ElseIf Pausa.DataOraInizio.Year <> 1 OrElse Pausa.DataOraInizio.Month <> 1 OrElse Pausa.DataOraInizio.Day <> 1 Then
                    ' The hour is written without padding, so 9 shows as "9".
                    OraInizio.Text = Pausa.DataOraInizio.Hour
                End If
                NewSplitCell.LeftControl = OraInizio

                OraInizio = New TextBox With {.ID = "TextMinutiPausaIni" & Pausa.Chiave, .CssClass = "InputRed", .Width = Unit.Pixel(20)}
                OraInizio.Style.Add("text-align", "center")
                OraInizio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                If Request("minutipausaini" & Pausa.Chiave).IsNotEmpty Then
                    ' Minutes are always padded to two digits: a posted "5" shows as "05", and a
                    ' stored minute of 7 also shows as "07".
                    OraInizio.Text = Request("minutipausaini" & Pausa.Chiave).ToString.PadLeft(2, "0")
                ElseIf Pausa.DataOraInizio.Year <> 1 OrElse Pausa.DataOraInizio.Month <> 1 OrElse Pausa.DataOraInizio.Day <> 1 Then
                    OraInizio.Text = Pausa.DataOraInizio.Minute.ToString.PadLeft(2, "0")
                End If
                NewSplitCell.RightControl = OraInizio

                NewCell.Controls.Add(NewSplitCell)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(20), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                ' The end date follows the same order as the start date: posted
                ' datapausafine<key>, then DataOraFine unless it is the default date, then today.
                Data = New SelezionaData.SelezionaData(Login, "SelDataPausaFine" & Pausa.Chiave, Me.ClientID & "_Container5", False)
                Data.HighLight = True
                If Utility.IsDate(Request("datapausafine" & Pausa.Chiave) & "") Then
                    Data.Parse(Request("datapausafine" & Pausa.Chiave))
                ElseIf Pausa.DataOraFine.Year <> 1 OrElse Pausa.DataOraFine.Month <> 1 OrElse Pausa.DataOraFine.Day <> 1 Then
                    Data.Date(Pausa.DataOraFine)
                Else
                    Data.Date(Date.Now)
                End If
                NewCell.Controls.Add(Data)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(15), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                NewSplitCell = New SplitCell With {.SeparatorText = ":"}

                ' The end hour and minute boxes repeat the start pattern, using the orapausafine
                ' and minutipausafine request keys and DataOraFine.
                Dim OraFine As New TextBox With {.ID = "TextOraPausaFine" & Pausa.Chiave, .CssClass = "InputRed", .Width = Unit.Pixel(20)}
                OraFine.Style.Add("text-align", "center")
                OraFine.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                If Request("orapausafine" & Pausa.Chiave).IsNotEmpty Then
                    OraFine.Text = Request("orapausafine" & Pausa.Chiave)
                ElseIf Pausa.DataOraFine.Year <> 1 OrElse Pausa.DataOraFine.Month <> 1 OrElse Pausa.DataOraFine.Day <> 1 Then
                    OraFine.Text = Pausa.DataOraFine.Hour
                End If
                NewSplitCell.LeftControl = OraFine

                OraFine = New TextBox With {.ID = "TextMinutiPausaFine" & Pausa.Chiave, .CssClass = "InputRed", .Width = Unit.Pixel(20)}
                OraFine.Style.Add("text-align", "center")
                OraFine.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                If Request("minutipausafine" & Pausa.Chiave).IsNotEmpty Then
                    OraFine.Text = Request("minutipausafine" & Pausa.Chiave).ToString.PadLeft(2, "0")
                ElseIf Pausa.DataOraFine.Year <> 1 OrElse Pausa.DataOraFine.Month <> 1 OrElse Pausa.DataOraFine.Day <> 1 Then
                    OraFine.Text = Pausa.DataOraFine.Minute.ToString.PadLeft(2, "0")
                End If
                NewSplitCell.RightControl = OraFine

                NewCell.Controls.Add(NewSplitCell)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(25), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                ' Lookup field for the pause reason, bound to "an_prz_pause" on the company
                ' database. It takes the posted motivazpausa<key>, else the stored Motivazione,
                ' and is otherwise left blank.
                Dim Ricerca As New PopUpRicerca.PopupRicerca(Login, "RicercaMotivazPausa" & Pausa.Chiave, "an_prz_pause", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                Ricerca.Width = Unit.Percentage(90)
                Ricerca.HighLight = True
                If Request("motivazpausa" & Pausa.Chiave).IsNotEmpty Then
                    Ricerca.Value = Request("motivazpausa" & Pausa.Chiave)
                ElseIf Pausa.Motivazione.IsNotEmpty Then
                    Ricerca.Value = Pausa.Motivazione
                End If
                NewCell.Controls.Add(Ricerca)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(5), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}
                Dim DeleteButton As New HtmlControls.HtmlInputButton
                DeleteButton.Attributes.Add("class", "ButtonDelete")
                DeleteButton.Attributes.Add("title", Language.Translate("eliminapausa", ""))
                ' The delete button for a stored pause adds chiavepausa with the pause key, so the
                ' server knows which pause to remove.
                DeleteButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificarilevazione');DeActivateFunctionKeyList('toolwindowmodificarilevazione');AjaxExecute('" & Url & "&confermato=eliminapausa&chiavepausa=" & Pausa.Chiave & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificarilevazione');")
                NewCell.Controls.Add(DeleteButton)

                NewRow.Cells.Add(NewCell)

                Tabella.Rows.Add(NewRow)

                NumButton += 1
            Next

            'Crea la tabella per le nuove pause
            For i As Integer = 1 To NumNuovePause
                ' Unsaved rows are numbered 1 to NumNuovePause; zero or a negative count skips
                ' this loop. With no stored data, each field comes only from the request, and
                ' dates default to today.
                Dim NewRow As New TableRow
                NewRow.Style.Add("height", "25px")

                Dim NewCell As TableCell = New TableCell With {.Width = Unit.Percentage(20), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                ' Uses "Nuo" plus the index in both the control IDs and the request keys, so these
                ' rows never clash with stored pauses, whose suffix is their key.
                Dim Data As New SelezionaData.SelezionaData(Login, "SelDataPausaIniNuo" & i, Me.ClientID & "_Container5", False)
                Data.HighLight = True
                If Utility.IsDate(Request("datapausaininuo" & i) & "") Then
                    Data.Parse(Request("datapausaininuo" & i))
                Else
                    Data.Date(Date.Now)
                End If
                NewCell.Controls.Add(Data)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(15), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                Dim NewSplitCell As New SplitCell With {.SeparatorText = ":"}

                Dim OraInizio As New TextBox With {.ID = "TextOraPausaIniNuo" & i, .CssClass = "InputRed", .Width = Unit.Pixel(20)}
                OraInizio.Style.Add("text-align", "center")
                OraInizio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                ' For new rows, hours are filled only when posted; minutes are padded to two
                ' digits like the stored rows.
                If Request("orapausaininuo" & i).IsNotEmpty Then OraInizio.Text = Request("orapausaininuo" & i)
                NewSplitCell.LeftControl = OraInizio

                OraInizio = New TextBox With {.ID = "TextMinutiPausaIniNuo" & i, .CssClass = "InputRed", .Width = Unit.Pixel(20)}
                OraInizio.Style.Add("text-align", "center")
                OraInizio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                If Request("minutipausaininuo" & i).IsNotEmpty Then OraInizio.Text = Request("minutipausaininuo" & i).ToString.PadLeft(2, "0")
                NewSplitCell.RightControl = OraInizio

                NewCell.Controls.Add(NewSplitCell)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(20), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                Data = New SelezionaData.SelezionaData(Login, "SelDataPausaFineNuo" & i, Me.ClientID & "_Container5", False)
                Data.HighLight = True
                If Utility.IsDate(Request("datapausafinenuo" & i) & "") Then
                    Data.Parse(Request("datapausafinenuo" & i))
                Else
                    Data.Date(Date.Now)
                End If
                NewCell.Controls.Add(Data)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(15), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                NewSplitCell = New SplitCell With {.SeparatorText = ":"}

                Dim OraFine As New TextBox With {.ID = "TextOraPausaFineNuo" & i, .CssClass = "InputRed", .Width = Unit.Pixel(20)}
                OraFine.Style.Add("text-align", "center")
                OraFine.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                If Request("orapausafinenuo" & i).IsNotEmpty Then OraFine.Text = Request("orapausafinenuo" & i)
                NewSplitCell.LeftControl = OraFine

                OraFine = New TextBox With {.ID = "TextMinutiPausaFineNuo" & i, .CssClass = "InputRed", .Width = Unit.Pixel(20)}
                OraFine.Style.Add("text-align", "center")
                OraFine.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                If Request("minutipausafinenuo" & i).IsNotEmpty Then OraFine.Text = Request("minutipausafinenuo" & i).ToString.PadLeft(2, "0")
                NewSplitCell.RightControl = OraFine

                NewCell.Controls.Add(NewSplitCell)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(25), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}

                ' A new row's reason starts blank unless a value was posted for
                ' motivazpausanuo<index>.
                Dim Ricerca As New PopUpRicerca.PopupRicerca(Login, "RicercaMotivazPausaNuo" & i, "an_prz_pause", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                Ricerca.Width = Unit.Percentage(90)
                Ricerca.HighLight = True
                If Request("motivazpausanuo" & i).IsNotEmpty Then Ricerca.Value = Request("motivazpausanuo" & i)
                NewCell.Controls.Add(Ricerca)

                NewRow.Cells.Add(NewCell)

                NewCell = New TableCell With {.Width = Unit.Percentage(5), .CssClass = "CellaBordataInferiore", .HorizontalAlign = HorizontalAlign.Center}
                ' Only the last new row gets a delete button, and its action eliminapausanuo
                ' carries no index, so unsaved rows are removed from the end one at a time. For
                ' example, with NumNuovePause = 3 only row 3 shows the button.
                If i = NumNuovePause Then
                    Dim DeleteButton As New HtmlControls.HtmlInputButton
                    DeleteButton.Attributes.Add("class", "ButtonDelete")
                    DeleteButton.Attributes.Add("title", Language.Translate("eliminapausa", ""))
                    ' The parameters are the same as the add button's, with the
                    ' confermato=eliminapausanuo action.
                    DeleteButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificarilevazione');DeActivateFunctionKeyList('toolwindowmodificarilevazione');AjaxExecute('" & Url & "&confermato=eliminapausanuo','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificarilevazione');")
                    NewCell.Controls.Add(DeleteButton)
                End If
                NewRow.Cells.Add(NewCell)

                Tabella.Rows.Add(NewRow)

                ' Counted like the stored rows, so unsaved rows also reduce the padding.
                NumButton += 1
            Next

            ' Riempio il resto delle righe
            For i As Integer = NumButton To 5
                Dim NewRow As New TableRow
                NewRow.Style.Add("height", "25px")

                ' Blank cells keep the data column widths but hold no controls, so the padding
                ' lines up with the header.
                Dim NewCell As New TableCell With {.Width = Unit.Percentage(20), .CssClass = "CellaBordataInferiore"}
                NewRow.Cells.Add(NewCell)
                NewCell = New TableCell With {.Width = Unit.Percentage(15), .CssClass = "CellaBordataInferiore"}
                NewRow.Cells.Add(NewCell)
                NewCell = New TableCell With {.Width = Unit.Percentage(20), .CssClass = "CellaBordataInferiore"}
                NewRow.Cells.Add(NewCell)
                NewCell = New TableCell With {.Width = Unit.Percentage(15), .CssClass = "CellaBordataInferiore"}
                NewRow.Cells.Add(NewCell)
                NewCell = New TableCell With {.Width = Unit.Percentage(25), .CssClass = "CellaBordataInferiore"}
                NewRow.Cells.Add(NewCell)
                NewCell = New TableCell With {.Width = Unit.Percentage(5), .CssClass = "CellaBordataInferiore"}
                NewRow.Cells.Add(NewCell)

                Tabella.Rows.Add(NewRow)
            Next

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The caller then sets Nothing as the ScrollTable body.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the defect fieldset to CellPrincipale with the same layout as the pause section: a
    ''' fixed header table in a ScrollTable, plus a body built from the stored list and
    ''' NumNuoveDifettosita unsaved rows. Exceptions are logged and swallowed, leaving the cell
    ''' unchanged.
    ''' </summary>
    Private Sub GeneraWindowModificaRilevazione_Tabella_Difettosita(ByRef DBData As OdbcConnection, ByRef CellPrincipale As TableCell, ByVal ChiaveRilevazione As Integer, ByVal ListaDifettostia As ArrayList, ByVal NumNuoveDifettosita As Integer, ByVal Url As String)
        Try
            Dim NewFieldset As New HtmlControls.HtmlGenericControl("FieldSet")
            Dim NewLegend As New HtmlControls.HtmlGenericControl("Legend") With {.InnerText = Language.Translate("elencodifettosita", "")}

            NewFieldset.Controls.Add(NewLegend)

            ' Its own ScrollTable id keeps it apart from the pause table in the same control.
            Dim ScrollTable As New ScrollTable(Login, Me.ClientID, "ScrollTableDifettosita", 155, True, 0, True, True)
            Dim NewTable As New Table With {.Width = Unit.Percentage(100), .CssClass = "CoolGrid"}

            ' Intestazione
            Dim NewRow As New TableRow With {.CssClass = "HeaderRow"}

            ' The header widths (75/15/10 percent) must match the cells that the body builder
            ' produces, because header and body are separate tables.
            Dim NewCell As New TableHeaderCell With {.Text = Language.Translate("difettosita", ""), .Width = Unit.Percentage(75)}
            NewRow.Cells.Add(NewCell)

            NewCell = New TableHeaderCell With {.Text = Language.Translate("num", ""), .Width = Unit.Percentage(15)}
            NewRow.Cells.Add(NewCell)

            NewCell = New TableHeaderCell With {.Width = Unit.Percentage(10)}
            Dim AddButton As New HtmlControls.HtmlInputButton
            AddButton.Attributes.Add("class", "ButtonAdd")
            AddButton.Attributes.Add("title", Language.Translate("aggiungidifettosita", ""))
            ' Posts confermato=aggiungidifettosita in the same way as the pause add button, after
            ' disabling the window's key lists.
            AddButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificarilevazione');DeActivateFunctionKeyList('toolwindowmodificarilevazione');AjaxExecute('" & Url & "&confermato=aggiungidifettosita','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificarilevazione');")
            NewCell.Controls.Add(AddButton)
            NewRow.Cells.Add(NewCell)

            NewTable.Rows.Add(NewRow)
            ScrollTable.Header = NewTable
            ' The body comes from the defect body builder, which receives the stored defects and
            ' the number of extra unsaved rows to render.
            ScrollTable.Body = GeneraWindowModificaRilevazione_Tabella_Difettosita_Dati(DBData, ChiaveRilevazione, ListaDifettostia, NumNuoveDifettosita, Url)
            NewFieldset.Controls.Add(ScrollTable)

            ' The fieldset is attached only once it is complete, so a failure above leaves
            ' CellPrincipale untouched.
            CellPrincipale.Controls.Add(NewFieldset)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
