' Builds the fixed block that TablePrincipale shows at its divider, as one nested table of four
' rows: a centred note, a header row of amount and tax labels, a row of blank value cells, and a
' row that holds a payment box beside a totals box. Labels come from the class's Language lookup,
' with the key name printed when a key is absent. Values are left blank throughout, so the block
' sets only structure, borders and line heights. Column widths are shared across rows, so the four
' rows have to be kept in step when any width changes. Any exception during construction goes to
' Utility.LogRecord with Login.Utente. The OdbcConnection import supplies the type of the DBData
' parameter.
Imports System.Data.Odbc
Imports Siberix.Report.Table
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Graphics

Partial Public Class StampaFattura


    ''' <summary>
    ''' Builds the block attached to TablePrincipale's divider. It holds a "continue on next page"
    ''' note, the amount and tax header row with empty value rows below it, and the payment, bank,
    ''' due-date and totals boxes. Every value cell holds a single space, so this block carries
    ''' labels and layout only, never figures.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_Divider(ByRef DBData As OdbcConnection, ByRef TablePrincipale As ITable)
        ' The Try opens before the styles and fonts are created, so a failure at any step,
        ' including font construction, ends in the Catch at the bottom rather than in the code
        ' that passed TablePrincipale in.
        Try
            ' TextBodyNormal is the bold 8 pt style for labels. TextBodyNormal2 is the regular 8
            ' pt style for the note and the blank value cells. TextBodyTotal is 12 pt bold and
            ' only used for the blank total cells.
            Dim TextBodyNormal As Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Brushes.Black)
            Dim TextBodyNormal2 As Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim TextBodyTotal As Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Brushes.Black)

            ' Cells go into the divider of TablePrincipale rather than into its rows. The block is
            ' rendered where the table continues onto the next page.
            Dim TableDivider As IDivider = TablePrincipale.Divider
            ' Inner is set once, before any cell is added. The rest of the method works only
            ' inside the single divider cell created next.
            TableDivider.Inner = True

            '-----------------------------------
            Dim Tabella2_CELLA0_Cell As ICell = TableDivider.AddCell
            ' The divider gets exactly one cell, and everything below is built in the table nested
            ' inside it. The relative widths that follow therefore describe the layout of this
            ' nested table, separate from the columns of TablePrincipale.
            Dim Tabella2_Cella0 As ITable = Tabella2_CELLA0_Cell.AddTable
            ' Zero spacing and padding on the outer table let the borders of the nested cells meet
            ' edge to edge.
            Tabella2_Cella0.Spacings.All = 0
            Tabella2_Cella0.Paddings.All = 0

            ' First of four rows added to this table, in print order: the note row, the header
            ' row, the value row, and the payment and totals row. Each comes from its own AddRow
            ' call, so moving a call block moves the row on the page.
            Dim Tabella2_Cella0_Riga0 As IRow = Tabella2_Cella0.AddRow
            '---------------------
            Dim Tabella2_Cella0_Riga0_Col0 As ICell = Tabella2_Cella0_Riga0.AddCell
            ' The note row's only border is on top, so the block opens with a horizontal line. The
            ' header row beneath draws its own top borders.
            Tabella2_Cella0_Riga0_Col0.Borders.Top = New Border(Pens.Black)
            ' Bottom alignment keeps the note close to the header row below it whenever the cell
            ' is taller than its text.
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Bottom
            ' This variable is reused for every text object in the method, whatever the text
            ' contains.
            Dim TextIdNumericoClienteFornitore As IText = Tabella2_Cella0_Riga0_Col0.AddText
            ' The regular weight sets the note apart from the bold column labels that follow.
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            ' This cell is alone in its row and has no width set, and its text is centred across
            ' that cell.
            TextIdNumericoClienteFornitore.Alignment = TextAlignment.Center
            ' Fixed text that is not looked up in Language. It prints the same whatever language
            ' the labels use.
            TextIdNumericoClienteFornitore.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            '-----------------------------------
            Tabella2_Cella0_Riga0 = Tabella2_Cella0.AddRow
            '-------------------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' The first header cell draws top, right and left borders. No header cell draws a
            ' bottom border, so no line separates a label from the value cell below it.
            Tabella2_Cella0_Riga0_Col0.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Left = New Border(Pens.Black)
            ' Only the first cell of the row draws a left border. Each later cell draws only its
            ' right border, so the edge shared by two neighbours is drawn once. Row 2 follows the
            ' same rule.
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(12)
            ' Label cells in the header row use padding 3 on every side, and the value cells below
            ' repeat it. Each value then sits at the same inset as the label above it.
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 3
            ' Middle alignment matters when a translated label wraps. The row grows to the tallest
            ' cell, and shorter labels are centred vertically instead of sitting at the top.
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0.AddText
            ' The four amount labels are right-aligned, as are the blank cells below them in the
            ' value row, so each column's header and value share one right edge.
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Right
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            ' This pattern repeats for every label below. A key missing from Language prints the
            ' key name itself. A missing translation then shows on the PDF instead of
            ' Language.Item throwing KeyNotFoundException.
            If Language.ContainsKey("scammdoc_importo") Then
                ' ContainsKey is checked first and Item then reads the same key, so every
                ' translated label costs two lookups in Language.
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_importo"))
            Else
                ' The fallback literal is the same string used in the ContainsKey test and the
                ' Item call. Renaming a key means changing all three, or the label falls back to
                ' printing a name.
                TextIdNumericoClienteFornitore.AddContent("scammdoc_importo")
            End If


            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            Tabella2_Cella0_Riga0_Col0.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            ' Second of the four equal amount columns. The value cell under it in the value row
            ' also has width 12.
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(12)
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Right
            TextIdNumericoClienteFornitore.Style = TextBodyNormal
            ' Same lookup-and-fallback sequence as the first label, with its own key for the
            ' second column.
            If Language.ContainsKey("scammdoc_sconto") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_sconto"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_sconto")
            End If


            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' Third amount column, set up like the second. Only the Language key differs.
            Tabella2_Cella0_Riga0_Col0.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(12)
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Right
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            If Language.ContainsKey("scammdoc_spesevarie") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_spesevarie"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_spesevarie")
            End If


            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' Fourth and last 12-wide column. Its right border is also the left edge of the tax
            ' section beside it.
            Tabella2_Cella0_Riga0_Col0.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(12)
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Right
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            If Language.ContainsKey("scammdoc_speseincasso") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_speseincasso"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_speseincasso")
            End If

            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' The tax section carries a top border like the amount cells, but its three labels
            ' live in a nested table instead of being added to this cell directly.
            Tabella2_Cella0_Riga0_Col0.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            ' The four 12-wide columns plus this 52-wide one add up to 100. Row 3 splits 48 + 52,
            ' so the tax box starts on the same vertical line as the totals box below it. Changing
            ' one of these widths without the others misaligns the borders between rows.
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(52)
            ' Padding 0 lets the nested table fill this cell completely. The nested cells add
            ' their own padding of 3, so the tax labels get the same inset as the amount labels
            ' beside them.
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 0
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 0
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle

            '-----
            Dim Tabella2_Cella0_Riga0_Col0_T As ITable = Tabella2_Cella0_Riga0_Col0.AddTable
            ' This nested table gets a single row of three header cells. The value row builds a
            ' separate nested table of its own rather than adding rows here.
            Dim Tabella2_Cella0_Riga0_Col0_TR As IRow = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Dim Tabella2_Cella0_Riga0_Col0_TR_C As ICell = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' Right borders on the first two nested cells draw the vertical lines between base,
            ' rate and tax.
            Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Right = New Border(Pens.Black)
            ' Taxable base, rate and tax split the 52-wide cell 40/20/40. The blank rows in row 2
            ' use the same ratios, so their right borders continue these header borders.
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            ' Tax labels are left-aligned, unlike the right-aligned amount labels. The blank cells
            ' under them in the value row are left-aligned too.
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal
            If Language.ContainsKey("scammdoc_imponibile") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_imponibile"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_imponibile")
            End If

            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Right = New Border(Pens.Black)
            ' The rate column is half as wide as each neighbour. Inside the 52-wide section this
            ' works out to 52 × 40/100 = 20.8, 52 × 20/100 = 10.4 and 20.8 units of the whole row
            ' width.
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(20)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            If Language.ContainsKey("scammdoc_aliquota") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_aliquota"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_aliquota")
            End If

            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' The last tax header cell draws no right border, because the enclosing 52-wide cell
            ' already draws a right border on that edge.
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            ' Third tax label. Its key follows the same fallback rule as the others.
            If Language.ContainsKey("scammdoc_imposta") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_imposta"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_imposta")
            End If

            '---------------------
            '---------------------
            ' RIGA 2
            '---------------------
            '---------------------
            Tabella2_Cella0_Riga0 = Tabella2_Cella0.AddRow
            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' Value cells in this row draw no top border. The header borders above already close
            ' the top of each column.
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            ' The left border on the first value cell continues the left border of the first
            ' header cell above, closing the left side of the block down to the payment box.
            Tabella2_Cella0_Riga0_Col0.Borders.Left = New Border(Pens.Black)
            ' Width 12 repeats the header cell above. Each of the five widths in this row has to
            ' match the width of the header cell above it, or the vertical lines break between the
            ' two rows.
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(12)
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0.AddText
            ' Right-aligned, like the amount label above it.
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Right
            ' Value cells use the regular 8 pt style, while the labels above them use the bold
            ' one.
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            ' A single space keeps an otherwise empty cell one line tall in its style. The boxes
            ' keep their height even though no value is printed.
            TextIdNumericoClienteFornitore.AddContent(" ")

            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' Second value column. It draws only a right border, like the header cell above it.
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(12)
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Right
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            ' Blank second value, kept one line tall by the space.
            TextIdNumericoClienteFornitore.AddContent(" ")

            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(12)
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 3
            ' Third value column, set up like the second.
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Right
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            TextIdNumericoClienteFornitore.AddContent(" ")

            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' Fourth value column. Its right border meets the tax section and continues the line
            ' drawn by the fourth header cell.
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(12)
            Tabella2_Cella0_Riga0_Col0.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Right
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            TextIdNumericoClienteFornitore.AddContent(" ")

            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' The tax value section sets only a right border and a width. With no top border, the
            ' header cells above close it from the top.
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(52)
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle

            '-----
            Tabella2_Cella0_Riga0_Col0_T = Tabella2_Cella0_Riga0_Col0.AddTable
            ' This adds two blank rows, for c = 0 and c = 1, under the tax headers. c is not used
            ' inside the loop. The 40/20/40 widths must stay equal to the header cells above, or
            ' the column lines break.
            For c As Integer = 0 To 1
                ' Each pass adds one row to the nested table created just above, so this section
                ' is two blank lines tall. Changing the loop's upper bound changes how many blank
                ' lines appear under the tax headers.
                Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
                Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
                Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
                Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
                ' First blank tax cell of the row. Its right border continues the line under the
                ' taxable-base label.
                Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Right = New Border(Pens.Black)
                Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
                TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
                TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
                TextIdNumericoClienteFornitore.Style = TextBodyNormal2
                TextIdNumericoClienteFornitore.AddContent(" ")

                Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
                Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
                Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
                Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Right = New Border(Pens.Black)
                ' Width 20 matches the rate header, so the line between rate and tax stays
                ' straight down the column.
                Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(20)
                TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
                TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
                TextIdNumericoClienteFornitore.Style = TextBodyNormal2
                TextIdNumericoClienteFornitore.AddContent(" ")

                Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
                Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
                Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
                Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Right = New Border(Pens.Black)
                ' Width 40 matches the tax header. The three widths in each row again add up to
                ' 100.
                Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
                TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
                TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
                TextIdNumericoClienteFornitore.Style = TextBodyNormal2
                TextIdNumericoClienteFornitore.AddContent(" ")

            Next

            '---------------------
            ' RIGA 3
            '---------------------
            Tabella2_Cella0_Riga0 = Tabella2_Cella0.AddRow
            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' The payment box draws all four borders. Its top border closes the bottom of the four
            ' amount value columns above, and its bottom border ends the block on the left side.
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Bottom = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Left = New Border(Pens.Black)
            ' 48 equals the four 12-wide columns of the rows above (4 × 12). This box therefore
            ' ends exactly where the 52-wide tax column begins.
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(48)
            ' Vertical middle alignment centres the nested label table when the totals box beside
            ' it is taller.
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle

            '-----
            Tabella2_Cella0_Riga0_Col0_T = Tabella2_Cella0_Riga0_Col0.AddTable
            ' The payment box is a nested table of label/value rows, one per AddRow call. The
            ' order of these calls is the order the groups print, from payment down to due dates.
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            ' Labels in this box are bold and left-aligned. The value cells beside them use the
            ' regular style.
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            ' Payment label. Its fallback prints the key name when Language lacks it.
            If Language.ContainsKey("scammdoc_pagamento") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_pagamento"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_pagamento")
            End If

            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' Label and value split 40/60 in every row of this box. Each row's pair must keep
            ' these ratios so the values start at the same position.
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(60)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            TextIdNumericoClienteFornitore.AddContent(" ")

            ' First row of the customer-bank group.
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' Top borders on the two bank rows and on the due-dates row split this box into
            ' groups: payment, customer bank with IBAN, our bank with IBAN, and due dates.
            Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            If Language.ContainsKey("scammdoc_vostrabanca") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_vostrabanca"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_vostrabanca")
            End If

            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' Both cells in a group's first row need the top border. Setting it only on the label
            ' cell would leave the dividing line broken under the value side.
            Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(60)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            TextIdNumericoClienteFornitore.AddContent(" ")

            ' IBAN row for the bank above. It has no top border, so it stays inside the same
            ' group.
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal
            ' The IBAN label key is looked up with the usual fallback.
            If Language.ContainsKey("scammdoc_iban") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_iban"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_iban")
            End If


            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(60)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            ' Blank IBAN value for the customer bank.
            TextIdNumericoClienteFornitore.AddContent(" ")

            ' First row of the second bank group. Its top border separates it from the
            ' customer-bank IBAN row.
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            ' Label for this group's bank. The fallback prints the key name when it is absent.
            If Language.ContainsKey("scammdoc_nostrabanca") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_nostrabanca"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_nostrabanca")
            End If

            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' The value cell repeats the top border so the separator runs the full width of the
            ' box.
            Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Top = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(60)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            TextIdNumericoClienteFornitore.AddContent(" ")

            ' IBAN row of the second bank group, with no top border so it stays grouped with the
            ' bank row above.
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(40)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            ' The same key is used a second time here. This IBAN row belongs to the "nostrabanca"
            ' group, and the earlier one belongs to the "vostrabanca" group.
            If Language.ContainsKey("scammdoc_iban") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_iban"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_iban")
            End If

            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' The value side keeps the 60 of the 40/60 split used by every label/value row in this
            ' box.
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(60)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            TextIdNumericoClienteFornitore.AddContent(" ")


            '-----
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            ' Due-dates heading row. It holds a single cell instead of a label/value pair.
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' Width 100 lets the due-dates heading run across the box. The two single-cell rows
            ' after it reserve blank lines under it.
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(100)
            ' The top border separates the due dates from the bank groups above.
            Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Top = New Border(Pens.Black)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal
            If Language.ContainsKey("scammdoc_scadenze") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_scadenze"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_scadenze")
            End If


            ' First of two blank due-date lines. Each is the only cell in its row, with width 20.
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(20)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            TextIdNumericoClienteFornitore.AddContent(" ")

            ' Second blank due-date line, set up exactly like the first. A third line would need
            ' another block like this one.
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Vertical = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(20)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Left
            TextIdNumericoClienteFornitore.Style = TextBodyNormal2
            TextIdNumericoClienteFornitore.AddContent(" ")


            '---------------------
            Tabella2_Cella0_Riga0_Col0 = Tabella2_Cella0_Riga0.AddCell
            ' No left border here, because the payment box's right border already draws the edge
            ' the two boxes share.
            Tabella2_Cella0_Riga0_Col0.Borders.Right = New Border(Pens.Black)
            Tabella2_Cella0_Riga0_Col0.Borders.Top = New Border(Pens.Black)
            ' Top and bottom borders match those of the payment box, so both boxes share the same
            ' top and bottom lines across the row.
            Tabella2_Cella0_Riga0_Col0.Borders.Bottom = New Border(Pens.Black)
            ' 52 matches the tax column above. Together with the 48-wide payment box, the row adds
            ' up to 100.
            Tabella2_Cella0_Riga0_Col0.Width = New RelativeWidth(52)
            ' Middle alignment centres the totals table vertically when the payment box is the
            ' taller of the two.
            Tabella2_Cella0_Riga0_Col0.Alignment.Vertical = Report.Alignment.Middle

            '-----
            Tabella2_Cella0_Riga0_Col0_T = Tabella2_Cella0_Riga0_Col0.AddTable
            ' The totals box is a nested table of four rows: the two total labels, their values,
            ' the amount-to-pay label, and its value.
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            ' Labels get 10 above and 3 below, and the values under them get 3 above and 10 below.
            ' Each label sits close to its own value, and the label/value pairs stay apart from
            ' each other.
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Top = 10
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Bottom = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' Base and tax totals split the box 50/50. The value row below repeats both widths so
            ' each value sits under its own label.
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(50)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            ' Totals are centred, unlike the left-aligned labels in the payment box.
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Center
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            ' Label for the total taxable base, with the usual key fallback.
            If Language.ContainsKey("scammdoc_totaleimponibile") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_totaleimponibile"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_totaleimponibile")
            End If

            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Top = 10
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Bottom = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(50)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Center
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            ' Label for the total tax, with the usual key fallback.
            If Language.ContainsKey("scammdoc_totaleimposta") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_totaleimposta"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_totaleimposta")
            End If

            '-----
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            ' Values for the two totals. The top padding of 3 here plus the labels' bottom padding
            ' of 3 gives 6 between a label and its value. This value's bottom padding of 10 plus
            ' the next label's top padding of 10 gives 20 between pairs.
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Top = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Bottom = 10
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(50)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Center
            ' TextBodyTotal, 12 pt bold, on the blank value cells gives them the line height of a
            ' printed total. The totals box keeps the size it would have with figures in it.
            TextIdNumericoClienteFornitore.Style = TextBodyTotal
            TextIdNumericoClienteFornitore.AddContent(" ")

            ' Second total value, padded like the first so both cells share one height.
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Top = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Bottom = 10
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(50)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Center
            TextIdNumericoClienteFornitore.Style = TextBodyTotal
            ' Blank tax total in the large bold style.
            TextIdNumericoClienteFornitore.AddContent(" ")

            '-----
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Top = 10
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Bottom = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            ' Width 100 in a single-cell row lets the amount-to-pay label span the width of the
            ' 50/50 rows above it.
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(100)
            ' The top border separates the amount to pay from the two totals above it.
            Tabella2_Cella0_Riga0_Col0_TR_C.Borders.Top = New Border(Pens.Black)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Center
            TextIdNumericoClienteFornitore.Style = TextBodyNormal

            ' Amount-to-pay label, using the usual lookup-and-fallback sequence.
            If Language.ContainsKey("scammdoc_totaleapagare") Then
                TextIdNumericoClienteFornitore.AddContent(Language.Item("scammdoc_totaleapagare"))
            Else
                TextIdNumericoClienteFornitore.AddContent("scammdoc_totaleapagare")
            End If

            '-----
            Tabella2_Cella0_Riga0_Col0_TR = Tabella2_Cella0_Riga0_Col0_T.AddRow
            ' Last row of the block, holding the blank amount-to-pay value. Its bottom padding of
            ' 10, together with the enclosing cell's bottom border, closes the totals box.
            Tabella2_Cella0_Riga0_Col0_TR_C = Tabella2_Cella0_Riga0_Col0_TR.AddCell
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Top = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Bottom = 10
            Tabella2_Cella0_Riga0_Col0_TR_C.Paddings.Horizontal = 3
            Tabella2_Cella0_Riga0_Col0_TR_C.Width = New RelativeWidth(100)
            TextIdNumericoClienteFornitore = Tabella2_Cella0_Riga0_Col0_TR_C.AddText
            TextIdNumericoClienteFornitore.Alignment.Horizontal = Report.Alignment.Center
            ' The large total style gives this last blank line the height of a printed amount to
            ' pay.
            TextIdNumericoClienteFornitore.Style = TextBodyTotal
            TextIdNumericoClienteFornitore.AddContent(" ")

        Catch ex As Exception
            ' Exceptions are logged with the current user and not rethrown. The divider keeps
            ' whatever cells were added before the failure, and TablePrincipale still renders with
            ' that partial block.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
