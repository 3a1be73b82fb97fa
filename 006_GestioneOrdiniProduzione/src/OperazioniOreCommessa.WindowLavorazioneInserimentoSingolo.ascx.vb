' Builds the single-entry input block of the work-session window by appending four rows to a table
' supplied by the caller. The first row holds a separator label, and the second holds a barcode
' search box. The third and fourth rows hold the start and end moments, each as a date picker plus
' hour and minute boxes. Every label is looked up in the shared Language dictionary, falling back
' to the key itself. Every input is prefilled from a same-named request value, so a reposted or
' linked request restores what was typed.
Imports System.Web.UI

Partial Public Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl

#Region "Metodi Gestione interfaccia lavorazione"

    ''' <summary>
    ''' Appends rows to the end of Table without clearing it, so any rows the caller added earlier
    ''' stay above this block. Each cell and row object is created fresh before use and added only
    ''' after its settings are made. If any step throws, the empty Catch ends the build at that
    ''' point, and the rows already appended remain in the table.
    ''' </summary>
    Private Sub GeneraWindowLavorazione_Tabella_InserimentoSingolo(ByRef Table As Web.UI.WebControls.Table)
        Try
            Dim oTableRow As New Web.UI.WebControls.TableRow
            Dim oTableCell As New Web.UI.WebControls.TableCell

            ' This row has a single cell spanning two columns, while the rows below lay out up to
            ' seven cells.
            oTableCell.ColumnSpan = 2
            oTableCell.HorizontalAlign = WebControls.HorizontalAlign.Center
            ' Label pattern used throughout: take the localized text when the key exists in
            ' Language, otherwise show the raw key, so a missing translation still renders
            ' readable text. Here += lands on a new, empty cell and so acts like assignment.
            If Language.ContainsKey("oppure") Then
                oTableCell.Text += Language.Item("oppure")
            Else
                oTableCell.Text += "oppure"
            End If
            oTableRow.Cells.Add(oTableCell)
            Table.Rows.Add(oTableRow)

            oTableRow = New Web.UI.WebControls.TableRow

            '===============================
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(25)
            If Language.ContainsKey("barcode") Then
                oTableCell.Text += Language.Item("barcode")
            Else
                oTableCell.Text += "barcode"
            End If
            oTableRow.Cells.Add(oTableCell)

            Dim oTextBox As Web.UI.WebControls.TextBox

            oTableCell = New Web.UI.WebControls.TableCell()
            ' Spanning six columns puts the label plus this cell at seven columns, the same count
            ' as the start and end rows; the widths 25 and 75 fill the full 100 percent.
            oTableCell.ColumnSpan = 6
            oTableCell.Width = WebControls.Unit.Percentage(75)
            oTextBox = New Web.UI.WebControls.TextBox
            oTextBox.CssClass = "InputRed"
            oTextBox.Width = Web.UI.WebControls.Unit.Percentage(98.0)
            ' The fixed ID lets server code find this box by name on postback.
            oTextBox.ID = "RicercaChiaveComponente"

            ' Appending "" turns a missing request key (Nothing) into an empty string, so Trim
            ' cannot fail. A value made only of spaces counts as absent and leaves the box empty.
            If (Request.Item("chiavecomponente") & "").Trim <> "" Then
                oTextBox.Text = Request.Item("chiavecomponente") & ""
            End If

            oTableCell.Controls.Add(oTextBox)
            oTableRow.Cells.Add(oTableCell)

            Table.Rows.Add(oTableRow)

            '3 Riga =====================================
            oTableRow = New Web.UI.WebControls.TableRow

            '=============1 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            ' Cell widths in this row are 25, 5, 30, 5, 10, 3 and 10 percent, which adds up to 88
            ' percent of the table width.
            oTableCell.Width = WebControls.Unit.Percentage(25)
            If Language.ContainsKey("iniziolavorazione") Then
                oTableCell.Text = Language.Item("iniziolavorazione")
            Else
                oTableCell.Text = "iniziolavorazione"
            End If
            oTableRow.Cells.Add(oTableCell)

            '=================== 2 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(5)
            oTableCell.HorizontalAlign = WebControls.HorizontalAlign.Center
            If Language.ContainsKey("data") Then
                oTableCell.Text = Language.Item("data")
            Else
                oTableCell.Text = "data"
            End If
            oTableRow.Cells.Add(oTableCell)

            '============3 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(30)
            ' The picker receives Login, its own name, and a container ID built from this
            ' control's ClientID, so it stays distinct when the control appears more than once on
            ' a page.
            Dim oSelezionaDataI As New SelezionaData.SelezionaData(Login, "SelDataInizio", ClientID & "_Container5", False)
            oSelezionaDataI.Width = WebControls.Unit.Percentage(90)
            oSelezionaDataI.HighLight = True
            ' When the request value fails Utility.IsDate, or is missing, the picker falls back to
            ' today's date in yyyyMMdd form. For example, today on 7 March 2024 gives "20240307".
            If Utility.IsDate(Request.Item("datainizio") & "") Then
                oSelezionaDataI.Parse(Request.Item("datainizio"))
            Else
                oSelezionaDataI.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            oTableCell.Controls.Add(oSelezionaDataI)
            oTableRow.Cells.Add(oTableCell)

            '=========================== 4 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(5)
            oTableCell.HorizontalAlign = WebControls.HorizontalAlign.Center
            If Language.ContainsKey("ora") Then
                oTableCell.Text = Language.Item("ora")
            Else
                oTableCell.Text = "ora"
            End If
            oTableRow.Cells.Add(oTableCell)

            '======================== 5 Colonna
            oTextBox = New Web.UI.WebControls.TextBox
            oTextBox.ID = "TextOraInizio"
            oTextBox.CssClass = "InputRed"
            ' On every key release the client-side CheckTextBoxValue runs with the mode 'hour';
            ' the minute boxes pass 'minute' instead.
            oTextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(10)
            oTextBox.Width = WebControls.Unit.Percentage(90)
            ' The posted hour is copied as sent; only its emptiness is checked, and the client
            ' script alone constrains its range.
            If (Request.Item("orainizio") & "").Trim <> "" Then
                oTextBox.Text = Request.Item("orainizio")
            End If
            oTableCell.Controls.Add(oTextBox)
            oTableRow.Cells.Add(oTableCell)

            '==================== 6 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(3)
            oTableCell.HorizontalAlign = WebControls.HorizontalAlign.Center
            ' A plain text separator between the hour and minute boxes, with no input.
            oTableCell.Text = " : "
            oTableRow.Cells.Add(oTableCell)

            '=================== 7 Colonna
            oTextBox = New Web.UI.WebControls.TextBox
            oTextBox.ID = "TextMinutiInizio"
            oTextBox.CssClass = "InputRed"
            oTextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(10)
            oTextBox.Width = WebControls.Unit.Percentage(90)
            ' Same prefill rule as the hour box: the minutes are kept only when the trimmed
            ' request value is not empty.
            If (Request.Item("minutiinizio") & "").Trim <> "" Then
                oTextBox.Text = Request.Item("minutiinizio")
            End If
            oTableCell.Controls.Add(oTextBox)
            oTableRow.Cells.Add(oTableCell)

            ' The start row is added only after all seven of its cells are built, so an exception
            ' partway through leaves this row out.
            Table.Rows.Add(oTableRow)

            '4 Riga =====================================
            oTableRow = New Web.UI.WebControls.TableRow

            '=============1 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(25)
            ' The end row repeats the start row's layout and widths, with its own request keys and
            ' control IDs.
            If Language.ContainsKey("finelavorazione") Then
                oTableCell.Text = Language.Item("finelavorazione")
            Else
                oTableCell.Text = "finelavorazione"
            End If
            oTableRow.Cells.Add(oTableCell)

            '=================== 2 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(5)
            oTableCell.HorizontalAlign = WebControls.HorizontalAlign.Center
            If Language.ContainsKey("data") Then
                oTableCell.Text = Language.Item("data")
            Else
                oTableCell.Text = "data"
            End If
            oTableRow.Cells.Add(oTableCell)

            '============3 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(30)
            ' A second picker with its own name but the same container ID as the start picker.
            Dim oSelezionaDataF As New SelezionaData.SelezionaData(Login, "SelDataFine", ClientID & "_Container5", False)
            oSelezionaDataF.Width = WebControls.Unit.Percentage(90)
            oSelezionaDataF.HighLight = True
            ' The end date is independent of the start date and is not compared with it here. If
            ' the value is missing or invalid, it also defaults to today.
            If Utility.IsDate(Request.Item("datafine") & "") Then
                oSelezionaDataF.Parse(Request.Item("datafine"))
            Else
                oSelezionaDataF.Parse(Date.Now.ToString("yyyyMMdd"))
            End If
            oTableCell.Controls.Add(oSelezionaDataF)
            oTableRow.Cells.Add(oTableCell)

            '=========================== 4 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(5)
            oTableCell.HorizontalAlign = WebControls.HorizontalAlign.Center
            If Language.ContainsKey("ora") Then
                oTableCell.Text = Language.Item("ora")
            Else
                oTableCell.Text = "ora"
            End If
            oTableRow.Cells.Add(oTableCell)

            '======================== 5 Colonna
            oTextBox = New Web.UI.WebControls.TextBox
            ' The IDs TextOraFine and TextMinutiFine mirror the start IDs, so code reading the
            ' posted values can pair the start and end fields.
            oTextBox.ID = "TextOraFine"
            oTextBox.CssClass = "InputRed"
            oTextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(10)
            oTextBox.Width = WebControls.Unit.Percentage(90)
            If (Request.Item("orafine") & "").Trim <> "" Then
                oTextBox.Text = Request.Item("orafine")
            End If
            oTableCell.Controls.Add(oTextBox)
            oTableRow.Cells.Add(oTableCell)

            '==================== 6 Colonna
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(3)
            oTableCell.HorizontalAlign = WebControls.HorizontalAlign.Center
            oTableCell.Text = " : "
            oTableRow.Cells.Add(oTableCell)

            '=================== 7 Colonna
            oTextBox = New Web.UI.WebControls.TextBox
            oTextBox.ID = "TextMinutiFine"
            oTextBox.CssClass = "InputRed"
            oTextBox.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            oTableCell = New Web.UI.WebControls.TableCell()
            oTableCell.Width = WebControls.Unit.Percentage(10)
            oTextBox.Width = WebControls.Unit.Percentage(90)
            ' An empty or missing minutifine value leaves the box blank rather than filling in
            ' zero.
            If (Request.Item("minutifine") & "").Trim <> "" Then
                oTextBox.Text = Request.Item("minutifine")
            End If
            oTableCell.Controls.Add(oTextBox)
            oTableRow.Cells.Add(oTableCell)

            ' The end row is added last; the block ends with the barcode row above the start and
            ' end rows.
            Table.Rows.Add(oTableRow)

        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
