' Builds the totals row at the foot of a Spanish-layout sales invoice as one table row of four
' framed cells. The VAT cell lists each VAT code from ElencoImponibili with its taxable amount and
' the tax worked out from that code's rate, and sums those taxes into ImpostaTotale. The due-date
' cell takes its dates from the invoice's saved schedule, else from the ledger, else from a fresh
' calculation, and the last two cells print Totale plus ImpostaTotale.
' PelsaviaSpagna_GeneraDocumentoPDF_TabellaFooter calls this before it adds the notes box. The
' page divider calls it with key -1 and no taxable amounts, so that copy gets only headings and
' blank totals.
Imports System.Math
Imports Siberix.Graphics
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing

Partial Public Class StampaFattura

    ''' <summary>
    ''' This draws the footer row of a Spanish-layout invoice into Table: a VAT breakdown per rate,
    ''' up to nine due dates, and the invoice total. DBData must be an open connection, because it
    ''' is used for the VAT code lookups and the advance-payment query.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                                             ByRef Table As Siberix.Report.Table.ITable, _
                                                                             ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                                                             ByVal ElencoImponibili As Hashtable, _
                                                                             ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Every failure in building the footer is logged and swallowed. The caller still gets a
        ' document, but the row stops at the cell being built when the error happened. For
        ' example, a bad due date leaves the row without the total cells.
        Try
            ' All four styles are Arial in black. Bold 9 pt is for the total label, 8 pt for the
            ' total amount, 4 pt for the column headings of both nested tables, and 6 pt for every
            ' VAT and due-date entry. Changing one size changes every cell that shares that style.
            Dim stileValuta As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim stileDescrizioni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' The 4 pt heading style is used for the three VAT headings and for the due-date
            ' heading, so all four headings stay the same size.
            Dim stileIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim stileContenuto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            ' The footer is one row with four cells of relative width 30 (VAT), 45 (due dates), 10
            ' (total label) and 15 (total amount). Together they make up 100.
            Dim tableRow As Siberix.Report.Table.IRow = Table.AddRow
            ' The height is fixed at 40. It does not grow with the number of VAT codes or due-date
            ' lines added to the nested tables below.
            tableRow.Height = New Siberix.Report.FixedHeight(40)

            ' This first outer cell holds the VAT breakdown. Like the due-date and label cells, it
            ' draws only its top and left borders. No cell in this row draws a bottom border.
            Dim tableCell As Siberix.Report.Table.ICell = tableRow.AddCell
            tableCell.Width = New Siberix.Report.RelativeWidth(30)
            tableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            tableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' A padding of 1 keeps the nested table close to the frame. The two total cells
            ' further on use 3.
            tableCell.Paddings.Vertical = 1
            tableCell.Paddings.Horizontal = 1
            ' Middle alignment centres the nested VAT table vertically inside the fixed-height
            ' row.
            tableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' The VAT cell holds its own table with three columns of relative width 34, 33 and 33.
            ' The rate rows added below use the same widths so they line up under the headings.
            Dim tableNested As Siberix.Report.Table.ITable = tableCell.AddTable
            ' The first nested row holds the three column headings. Each VAT code then adds its
            ' own row below them, in the same nested table.
            Dim tableNestedRow As Siberix.Report.Table.IRow = tableNested.AddRow
            Dim tableNestedCell As Siberix.Report.Table.ICell = tableNestedRow.AddCell
            tableNestedCell.Paddings.Vertical = 1
            tableNestedCell.Paddings.Horizontal = 1
            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

            ' The headings are fetched through Language by key. The word Total in the label cell
            ' is written as fixed text instead.
            Dim text As Siberix.Report.Text.IText = tableNestedCell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = stileIntestazione
            text.AddContent(Language("pelsaviaspagna_iva"))

            tableNestedCell = tableNestedRow.AddCell
            tableNestedCell.Paddings.Vertical = 1
            tableNestedCell.Paddings.Horizontal = 1
            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

            text = tableNestedCell.AddText
            ' The taxable-amount heading is left aligned, while the amounts under it are right
            ' aligned, so heading and figures sit at opposite edges of the column.
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = stileIntestazione
            text.AddContent(Language("pelsaviaspagna_imponibile"))

            tableNestedCell = tableNestedRow.AddCell
            tableNestedCell.Paddings.Vertical = 1
            tableNestedCell.Paddings.Horizontal = 1
            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

            text = tableNestedCell.AddText
            ' The tax heading is centred. The tax figures under it are right aligned like the
            ' taxable amounts.
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = stileIntestazione
            text.AddContent(Language("pelsaviaspagna_imposta"))

            ' This holds the total VAT across all rates. It is used later both as the tax passed
            ' to the due-date calculation and in the printed total, so it must be complete before
            ' either one.
            Dim ImpostaTotale As Decimal = 0
            ' With no taxable amounts, only the heading line is drawn. ImpostaTotale stays 0, so
            ' the total printed is Totale alone.
            If Not ElencoImponibili Is Nothing Then
                ' ElencoImponibili maps a VAT code (the key) to its taxable amount (the value).
                ' Hashtable gives no fixed enumeration order, so the order of the VAT lines can
                ' vary between runs for the same invoice.
                For Each kpv As Object In ElencoImponibili
                    ' Each Hashtable entry gets one nested row. kpv is declared As Object, so its
                    ' key and value members are reached through late binding on the entry.
                    tableNestedRow = tableNested.AddRow
                    tableNestedCell = tableNestedRow.AddCell
                    tableNestedCell.Paddings.Vertical = 1
                    tableNestedCell.Paddings.Horizontal = 1
                    tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                    ' The first column shows the VAT code and its description from the an_assogiva
                    ' table, matched on the CODICE column and left aligned.
                    text = tableNestedCell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    ' stileContenuto is shared by every VAT value and every due-date entry, so
                    ' these figures all print at 6 pt.
                    text.Style = stileContenuto
                    ' Appending "" turns a Nothing result into an empty string, so only the blank
                    ' test below decides which form is printed.
                    Dim DescrAggiuntiva As String = Utility.GetCodeValue(DBData, "an_assogiva", kpv.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    ' After Trim, a description made only of spaces counts as blank, so that code
                    ' takes the one-line form.
                    If Not DescrAggiuntiva Is Nothing AndAlso DescrAggiuntiva.Trim <> "" Then
                        ' Only AddRichContent interprets the "<br>" markup. It puts the extra
                        ' description on its own line under the code and the extra text. The plain
                        ' branch prints code and description on one line.
                        text.AddRichContent(kpv.key.ToString & " - " & DescrAggiuntiva & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", kpv.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        ' In this lookup and the rate lookup, kpv.key is passed as the key object
                        ' itself. The extra-description lookup above passes it through ToString.
                        text.AddContent(kpv.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", kpv.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    End If

                    ' The taxable amount and the rate are converted with CDec. If the stored rate
                    ' is not numeric, the conversion throws, and the rest of the footer is skipped
                    ' by the catch below.
                    Dim ImpItem As Decimal = CDec(kpv.value)
                    ' The rate is read from ALIQUOTA on the same an_assogiva record that gave the
                    ' descriptions. The division by 100 below treats it as a percentage, so a rate
                    ' of 0 gives a tax of 0 for that code.
                    Dim aliqIVA As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", kpv.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                    ' Tax is rounded to cents for each rate, with midpoints rounded away from zero
                    ' rather than to even. For example, 1234.55 at 21 gives 12.3455 * 21 =
                    ' 259.2555, which becomes 259.26. A taxable 0.25 at 10 gives 0.025, which
                    ' becomes 0.03; banker's rounding would give 0.02.
                    Dim importoIvaItem As Decimal = Math.Round((ImpItem / 100) * aliqIVA, 2, MidpointRounding.AwayFromZero)

                    ' The invoice tax is the sum of the per-rate amounts after rounding. It can
                    ' differ by a few cents from rounding the tax on the grand total.
                    ImpostaTotale += importoIvaItem

                    ' The middle column holds the taxable amount exactly as stored in
                    ' ElencoImponibili, right aligned in width 33 so it sits under its heading.
                    tableNestedCell = tableNestedRow.AddCell
                    tableNestedCell.Paddings.Vertical = 1
                    tableNestedCell.Paddings.Horizontal = 1
                    tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                    text = tableNestedCell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    ' The figures in this column and the next are both right aligned, so across
                    ' VAT rows they line up on their last digit.
                    text.Style = stileContenuto
                    ' The "N" format uses the current culture's group separator, decimal separator
                    ' and default number of decimals.
                    text.AddContent(ImpItem.ToString("N"))

                    ' The last column holds the tax for this code. It prints the same rounded
                    ' value that was just added to ImpostaTotale.
                    tableNestedCell = tableNestedRow.AddCell
                    tableNestedCell.Paddings.Vertical = 1
                    tableNestedCell.Paddings.Horizontal = 1
                    tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                    text = tableNestedCell.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = stileContenuto
                    text.AddContent(importoIvaItem.ToString("N"))
                Next
            End If

            ' The second outer cell holds the due dates at width 45. Its left border is also the
            ' right edge of the VAT cell, which draws no right border of its own.
            tableCell = tableRow.AddCell
            tableCell.Width = New Siberix.Report.RelativeWidth(45)
            ' The top border continues the frame line started by the VAT cell.
            tableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            tableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            tableCell.Paddings.Vertical = 1
            tableCell.Paddings.Horizontal = 1
            tableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' tableNested now points to a new table inside the due-date cell. The VAT table is
            ' finished and is not reached again through this variable.
            tableNested = tableCell.AddTable
            tableNestedRow = tableNested.AddRow
            tableNestedCell = tableNestedRow.AddCell
            tableNestedCell.Paddings.Vertical = 1
            tableNestedCell.Paddings.Horizontal = 1
            ' The heading row has a single cell of width 100, while each date line below it has
            ' three cells.
            tableNestedCell.Width = New Siberix.Report.RelativeWidth(100)

            ' The due-date heading uses the same 4 pt style as the VAT headings, so both cells
            ' begin with a line of the same size.
            text = tableNestedCell.AddText
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            text.Style = stileIntestazione
            text.AddContent(Language("pelsaviaspagna_scadenze"))

            ' mdp is used only by the calculated-schedule branch.
            Dim mdp As New PWKernel.FunzioniModalitaPagamento(Login)

            Dim nRate As Integer = 1

            ' Due dates, advance payments and the total need a stored invoice key. When Chiave is
            ' zero or less, the due-date cell shows only its heading, and the total cells are
            ' drawn blank.
            If TestataFattura.Chiave > 0 Then
                ' SUM over no matching rows returns NULL rather than zero. The DBNull check below
                ' turns that into a total advance of 0.
                Dim sqlCommand As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                ' Acconti receives the single value of the SUM query. It is a number when advances
                ' exist and DBNull.Value when no row matches.
                Dim Acconti As Object
                ' The Using block disposes the command after the query, also when ExecuteScalar
                ' throws and control jumps to the catch at the end.
                Using objCommand As New System.Data.Odbc.OdbcCommand(sqlCommand, DBData)
                    ' ExecuteScalar runs on DBData, which must already be open, and returns the
                    ' first column of the first row.
                    Acconti = objCommand.ExecuteScalar
                End Using
                ' Only the calculated-schedule branch reads TotaleAcconti. The saved and ledger
                ' branches print stored amounts and never use it.
                Dim TotaleAcconti As Decimal = 0
                ' The test compares against DBNull.Value, the single object ADO.NET uses to stand
                ' for a database NULL.
                If Not Acconti Is DBNull.Value Then
                    ' CDec turns whatever numeric value the driver returns for SUM(VALORE) into a
                    ' Decimal, so it can be subtracted from Totale.
                    TotaleAcconti = CDec(Acconti)
                End If
                ' This helper is built with Login and used once, for the ledger lookup on the next
                ' statement.
                Dim objScadenziarioFatture As New PWKernel.FunzioniScadenziari(Login)
                ' The ledger schedule is always fetched. It is only read when the saved list below
                ' is empty.
                Dim scadenze As ArrayList = objScadenziarioFatture.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.FattureVendita)
                ' The saved schedule of the invoice takes precedence. The ledger entries fetched
                ' just above are used only when this list is Nothing or empty. The calculated
                ' schedule is used only when both are missing.
                Dim listaScadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' Nothing and an empty list both fall through to the ledger test. An invoice whose
                ' saved schedule is empty therefore uses ledger entries when there are any.
                If Not listaScadenze Is Nothing AndAlso listaScadenze.Count > 0 Then
                    ' Due dates are laid out three per line, filled down the columns. Line one
                    ' shows items 0, 3 and 6, line two shows 1, 4 and 7, and line three shows 2, 5
                    ' and 8. Reading down the first column and then the next gives the dates in
                    ' list order. The same pattern repeats in the ledger and calculated branches
                    ' below, so a change to the layout must be made in all three.
                    If listaScadenze.Count >= 1 Then
                        ' Line one starts with item 0. Once it exists it always gets three cells,
                        ' each either filled or blank.
                        tableNestedRow = tableNested.AddRow
                        tableNestedCell = tableNestedRow.AddCell
                        tableNestedCell.Paddings.Vertical = 1
                        tableNestedCell.Paddings.Horizontal = 1
                        ' All three cells of line one use width 34. Lines two and three use 33 for
                        ' each of their cells, in all three branches.
                        tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                        text = tableNestedCell.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ' Each entry is 6 pt text, left aligned, so dates line up at the left edge
                        ' of their column.
                        text.Style = stileContenuto

                        ' ArrayList items are Object, so this assignment casts. An item of another
                        ' type throws InvalidCastException, and the catch below ends the footer.
                        Dim scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(0)
                        ' Amounts in the saved schedule can be negative. They are printed with the
                        ' sign removed, so a stored -500.00 and a stored 500.00 both appear as
                        ' 500.00. The ledger and calculated branches print their amounts without
                        ' this step.
                        If scadenza.Importo < 0 Then
                            ' ParseExact requires DataScadenza to be exactly eight digits in
                            ' year-month-day order. Any other text throws, which ends the whole
                            ' footer at this point. When formatting, "/" in a custom format string
                            ' is replaced by the current culture's date separator, so the printed
                            ' separator can differ from a slash.
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza.Importo).ToString("N"))
                        Else
                            ' A zero amount takes this branch. The text is the date, three spaces,
                            ' then the amount, so an amount of 500 prints as 500.00 under a
                            ' two-decimal culture.
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza.Importo).ToString("N"))
                        End If


                        ' The second cell of line one is item 3, which exists only with four or
                        ' more dates. With five dates, line one reads item 0, item 3 and a blank
                        ' cell.
                        If listaScadenze.Count >= 4 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(3)
                            If scadenza2.Importo < 0 Then
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza2.Importo).ToString("N"))
                            Else
                                ' Item 3 gets the same sign handling as item 0, so its printed
                                ' amount is never negative.
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza2.Importo).ToString("N"))
                            End If


                        Else
                            ' A blank cell keeps three cells in each line when fewer dates exist.
                            ' This keeps the columns lined up under each other.
                            tableNestedCell = tableNestedRow.AddCell
                            ' The blank cell copies the padding and the width of 34 of a filled
                            ' cell, so the third column keeps its position.
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            ' Every blank cell in the due-date grid holds a single space rather
                            ' than an empty string.
                            text.AddContent(" ")
                        End If


                        ' The third cell of line one is item 6, which needs seven or more dates.
                        ' With six dates this cell stays blank.
                        If listaScadenze.Count >= 7 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza3 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(6)
                            If scadenza3.Importo < 0 Then
                                text.AddContent(DateTime.ParseExact(scadenza3.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza3.Importo).ToString("N"))
                            Else
                                text.AddContent(DateTime.ParseExact(scadenza3.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza3.Importo).ToString("N"))
                            End If


                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If
                    End If


                    ' The second line of due dates shows items 1, 4 and 7.
                    If listaScadenze.Count >= 2 Then
                        ' Line two is added only when there are at least two dates. With one date
                        ' the grid has a single line under the heading.
                        tableNestedRow = tableNested.AddRow
                        tableNestedCell = tableNestedRow.AddCell
                        tableNestedCell.Paddings.Vertical = 1
                        tableNestedCell.Paddings.Horizontal = 1
                        tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                        text = tableNestedCell.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = stileContenuto

                        ' Item 1 opens line two, directly under item 0 in the first column.
                        Dim scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(1)
                        If scadenza.Importo < 0 Then
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza.Importo).ToString("N"))
                        Else
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza.Importo).ToString("N"))
                        End If


                        ' Item 4 sits under item 3 in the second column and needs five or more
                        ' dates.
                        If listaScadenze.Count >= 5 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(4)
                            If scadenza2.Importo < 0 Then
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza2.Importo).ToString("N"))
                            Else
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza2.Importo).ToString("N"))
                            End If


                        Else
                            ' With two to four dates, the second cell of line two stays blank. For
                            ' example, with four dates item 3 has nothing beneath it.
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If


                        ' Item 7 sits under item 6 in the third column and needs eight or more
                        ' dates.
                        If listaScadenze.Count >= 8 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza3 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(7)
                            If scadenza3.Importo < 0 Then
                                text.AddContent(DateTime.ParseExact(scadenza3.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza3.Importo).ToString("N"))
                            Else
                                text.AddContent(DateTime.ParseExact(scadenza3.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza3.Importo).ToString("N"))
                            End If


                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If
                    End If


                    ' The third line of due dates shows items 2, 5 and 8.
                    If listaScadenze.Count >= 3 Then
                        ' Line three is added only with three or more dates. It starts with item
                        ' 2, the last entry of the first column.
                        tableNestedRow = tableNested.AddRow
                        tableNestedCell = tableNestedRow.AddCell
                        tableNestedCell.Paddings.Vertical = 1
                        tableNestedCell.Paddings.Horizontal = 1
                        tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                        text = tableNestedCell.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = stileContenuto

                        Dim scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(2)
                        If scadenza.Importo < 0 Then
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza.Importo).ToString("N"))
                        Else
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza.Importo).ToString("N"))
                        End If


                        ' Item 5 completes the second column. With six dates, columns one and two
                        ' hold three dates each and column three is blank on every line.
                        If listaScadenze.Count >= 6 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(5)
                            If scadenza2.Importo < 0 Then
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza2.Importo).ToString("N"))
                            Else
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza2.Importo).ToString("N"))
                            End If


                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If


                        ' At most nine due dates are shown. Items from the tenth onward are
                        ' ignored in all three branches.
                        If listaScadenze.Count >= 9 Then
                            ' Item 8 is the ninth and last date the grid can show. With exactly
                            ' nine dates every cell of the three lines is filled.
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza3 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = listaScadenze(8)
                            If scadenza3.Importo < 0 Then
                                text.AddContent(DateTime.ParseExact(scadenza3.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(-scadenza3.Importo).ToString("N"))
                            Else
                                text.AddContent(DateTime.ParseExact(scadenza3.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & CDec(scadenza3.Importo).ToString("N"))
                            End If


                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If
                    End If

                ElseIf Not scadenze Is Nothing AndAlso scadenze.Count <> 0 Then
                    ' Ledger amounts are printed with their sign as stored.
                    If scadenze.Count >= 1 Then
                        ' The ledger branch is reached only when the saved schedule is Nothing or
                        ' empty. It builds the same three-line grid from the ledger list.
                        tableNestedRow = tableNested.AddRow
                        tableNestedCell = tableNestedRow.AddCell
                        tableNestedCell.Paddings.Vertical = 1
                        tableNestedCell.Paddings.Horizontal = 1
                        tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                        text = tableNestedCell.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = stileContenuto

                        ' Ledger items are of type PWKernel.FunzioniScadenziari.Scadenza, a
                        ' different type from the saved entries, and are cast from Object in the
                        ' same way.
                        Dim scadenza As PWKernel.FunzioniScadenziari.Scadenza = scadenze(0)
                        ' No CDec is applied here. Importo is formatted with N directly under the
                        ' current culture.
                        text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))


                        ' Item 3 goes in the second column when the ledger has four or more
                        ' entries. Otherwise a blank cell of width 34 takes its place.
                        If scadenze.Count >= 4 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniScadenziari.Scadenza = scadenze(3)
                            text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza2.Importo.ToString("N"))
                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If


                        ' Item 6 fills the third column of line one when there are seven or more
                        ' entries.
                        If scadenze.Count >= 7 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniScadenziari.Scadenza = scadenze(6)
                            text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza2.Importo.ToString("N"))
                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If
                    End If


                    ' Line two of the ledger grid holds items 1, 4 and 7, under items 0, 3 and 6.
                    If scadenze.Count >= 2 Then
                        tableNestedRow = tableNested.AddRow
                        tableNestedCell = tableNestedRow.AddCell
                        tableNestedCell.Paddings.Vertical = 1
                        tableNestedCell.Paddings.Horizontal = 1
                        tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                        text = tableNestedCell.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = stileContenuto

                        Dim scadenza As PWKernel.FunzioniScadenziari.Scadenza = scadenze(1)
                        text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))


                        ' Five or more entries put item 4 in the middle cell of line two.
                        If scadenze.Count >= 5 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniScadenziari.Scadenza = scadenze(4)
                            text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza2.Importo.ToString("N"))
                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If


                        ' Eight or more entries put item 7 at the end of line two.
                        If scadenze.Count >= 8 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniScadenziari.Scadenza = scadenze(7)
                            text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza2.Importo.ToString("N"))
                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If
                    End If


                    ' Line three of the ledger grid holds items 2, 5 and 8.
                    If scadenze.Count >= 3 Then
                        tableNestedRow = tableNested.AddRow
                        tableNestedCell = tableNestedRow.AddCell
                        tableNestedCell.Paddings.Vertical = 1
                        tableNestedCell.Paddings.Horizontal = 1
                        tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                        text = tableNestedCell.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = stileContenuto

                        Dim scadenza As PWKernel.FunzioniScadenziari.Scadenza = scadenze(2)
                        text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza.Importo.ToString("N"))


                        ' Item 5 appears with six or more entries. Otherwise a blank cell keeps
                        ' the line at three cells.
                        If scadenze.Count >= 6 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniScadenziari.Scadenza = scadenze(5)
                            text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza2.Importo.ToString("N"))
                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If


                        ' Item 8 appears with nine or more entries. As in the saved branch, later
                        ' entries are not shown.
                        If scadenze.Count >= 9 Then
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza2 As PWKernel.FunzioniScadenziari.Scadenza = scadenze(8)
                            text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & scadenza2.Importo.ToString("N"))
                        Else
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto
                            text.AddContent(" ")
                        End If
                    End If


                Else
                    ' This runs only when the invoice has neither a saved schedule nor ledger
                    ' entries. Advance payments are taken off Totale, and the tax is passed
                    ' separately and in full. For example, Totale 1000.00, advances 200.00 and tax
                    ' 210.00 give CalcoloScadenze a base of 800.00 and a tax of 210.00.
                    ' ImpostaTotale must already hold the summed VAT here, so the VAT loop has to
                    ' run first.
                    scadenze = mdp.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotaleAcconti, ImpostaTotale, Intestatario.AttributiFinanziari, 0, 0)
                    ' scadenze held only an empty or missing ledger list, and it now holds the
                    ' calculated result. If the calculation returns Nothing or an empty list, the
                    ' due-date cell shows only its heading.
                    If Not scadenze Is Nothing AndAlso scadenze.Count > 0 Then
                        If scadenze.Count >= 1 Then
                            ' Line one of the calculated grid holds items 0, 3 and 6, with the
                            ' same widths and blank cells as the other two branches.
                            tableNestedRow = tableNested.AddRow
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(0)
                            ' Each calculated instalment is shown as its share of the base plus
                            ' its share of the tax.
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))


                            ' A calculation that returns three instalments fills items 0, 1 and 2
                            ' down the first column, so this cell and the next one stay blank.
                            If scadenze.Count >= 4 Then
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto

                                Dim scadenza2 As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(3)
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza2.ValoreRata + scadenza2.ValoreIva).ToString("N"))
                            Else
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto
                                text.AddContent(" ")
                            End If


                            ' Item 6 is shown when there are seven or more instalments.
                            If scadenze.Count >= 7 Then
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto

                                Dim scadenza2 As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(6)
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza2.ValoreRata + scadenza2.ValoreIva).ToString("N"))
                            Else
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(34)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto
                                text.AddContent(" ")
                            End If
                        End If


                        ' Line two of the calculated grid holds items 1, 4 and 7.
                        If scadenze.Count >= 2 Then
                            tableNestedRow = tableNested.AddRow
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            ' Item 1 adds its rata and VAT shares before formatting. For example,
                            ' a rata of 400.00 with VAT of 105.00 prints as 505.00.
                            Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(1)
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))


                            ' Item 4 is shown when there are five or more instalments.
                            If scadenze.Count >= 5 Then
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto

                                Dim scadenza2 As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(4)
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza2.ValoreRata + scadenza2.ValoreIva).ToString("N"))
                            Else
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto
                                text.AddContent(" ")
                            End If


                            ' Item 7 is shown when there are eight or more instalments.
                            If scadenze.Count >= 8 Then
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto

                                Dim scadenza2 As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(7)
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza2.ValoreRata + scadenza2.ValoreIva).ToString("N"))
                            Else
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto
                                text.AddContent(" ")
                            End If
                        End If


                        ' Line three of the calculated grid holds items 2, 5 and 8.
                        If scadenze.Count >= 3 Then
                            tableNestedRow = tableNested.AddRow
                            tableNestedCell = tableNestedRow.AddCell
                            tableNestedCell.Paddings.Vertical = 1
                            tableNestedCell.Paddings.Horizontal = 1
                            tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                            text = tableNestedCell.AddText
                            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            text.Style = stileContenuto

                            Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(2)
                            text.AddContent(DateTime.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))


                            ' Item 5 is shown when there are six or more instalments.
                            If scadenze.Count >= 6 Then
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto

                                Dim scadenza2 As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(5)
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza2.ValoreRata + scadenza2.ValoreIva).ToString("N"))
                            Else
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto
                                text.AddContent(" ")
                            End If


                            ' Item 8 is shown when there are nine or more instalments. Any further
                            ' instalments are not shown.
                            If scadenze.Count >= 9 Then
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto

                                Dim scadenza2 As PWKernel.FunzioniModalitaPagamento.Scadenza = scadenze(8)
                                text.AddContent(DateTime.ParseExact(scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza2.ValoreRata + scadenza2.ValoreIva).ToString("N"))
                            Else
                                tableNestedCell = tableNestedRow.AddCell
                                tableNestedCell.Paddings.Vertical = 1
                                tableNestedCell.Paddings.Horizontal = 1
                                tableNestedCell.Width = New Siberix.Report.RelativeWidth(33)

                                text = tableNestedCell.AddText
                                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                text.Style = stileContenuto
                                text.AddContent(" ")
                            End If
                        End If
                    End If

                End If
            End If

            ' This is the same key test as for the due dates. A stored invoice gets the label and
            ' the amount, and any other key gets two blank cells of the same shape. The divider
            ' passes -1, so its copy of the footer always takes the blank path.
            If TestataFattura.Chiave > 0 Then
                ' The third outer cell, width 10, holds only the label. Its left border closes the
                ' right side of the due-date cell.
                tableCell = tableRow.AddCell
                tableCell.Width = New Siberix.Report.RelativeWidth(10)
                tableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                tableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' These cells use a padding of 3, against 1 in the VAT and due-date cells.
                tableCell.Paddings.Vertical = 3
                tableCell.Paddings.Horizontal = 3
                tableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' The two AddContent calls print Total followed by a colon and a space. The text
                ' is right aligned toward the amount cell.
                text = tableCell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = stileValuta
                text.AddContent("Total")
                text.AddContent(": ")

                ' The fourth and last cell, width 15, holds the currency and the amount. The four
                ' widths add up to 100.
                tableCell = tableRow.AddCell
                tableCell.Width = New Siberix.Report.RelativeWidth(15)
                tableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' Only the last cell draws a right border. The other cells draw top and left
                ' borders, so together they close the frame.
                tableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                tableCell.Paddings.Vertical = 3
                tableCell.Paddings.Horizontal = 3
                tableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' The amount is centred in plain 8 pt, while the label uses the bold 9 pt style.
                text = tableCell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                text.Style = stileDescrizioni
                ' The printed total is Totale plus the VAT computed above. Advance payments are
                ' not subtracted here, unlike the calculated due dates. For example, Totale
                ' 1000.00 and ImpostaTotale 210.00 print as Valuta followed by 1,210.00 under an
                ' en-US culture. CStr and Decimal.Parse both use the current culture, so the value
                ' goes to a string and back under the same culture settings.
                text.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(CStr(TestataFattura.Totale + ImpostaTotale)).ToString("N2"))
            Else
                ' An invoice without a key still gets two blank total cells. This keeps the row at
                ' four cells, so the top border and the right edge of the frame are still drawn.
                tableCell = tableRow.AddCell
                ' Width, borders, padding and alignment match the label cell above. Only the text
                ' is different.
                tableCell.Width = New Siberix.Report.RelativeWidth(10)
                tableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                tableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                tableCell.Paddings.Vertical = 3
                tableCell.Paddings.Horizontal = 3
                tableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' A single space replaces the label, written in the same bold style as the real
                ' label.
                text = tableCell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = stileValuta
                text.AddContent(" ")

                tableCell = tableRow.AddCell
                tableCell.Width = New Siberix.Report.RelativeWidth(15)
                tableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                tableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                tableCell.Paddings.Vertical = 3
                tableCell.Paddings.Horizontal = 3
                tableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' Centre alignment and the 8 pt style copy the amount cell, though the text is
                ' only a space.
                text = tableCell.AddText
                text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                text.Style = stileDescrizioni
                text.AddContent(" ")
            End If
        Catch ex As Exception
            ' The error is logged here and the Sub returns normally. The footer routine that
            ' called it therefore still adds the notes box and the terms of sale below this row.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
