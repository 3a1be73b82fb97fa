' Builds the last row of an invoice PDF table: one row of four cells holding a VAT summary, a grid
' of up to nine due dates, a total label and the total amount. The VAT cell turns the hashtable of
' taxable amounts per VAT code into rows, looking up descriptions and rates in an_assogiva and
' summing the rounded tax into TotaleIva. That sum feeds two readers: the schedule computed from
' payment terms, used only when no recorded instalments or receivables entries exist, and the
' printed total of Totale plus VAT. DBData must be open for the scalar query and the lookups, and
' the class's Login and Language members are read along the way.
Imports System.Data.Odbc
Imports Siberix.Report
Imports Siberix.Report.Text
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniDocumentiElettronici

Imports System.Data.SqlClient
Imports PWKernel.FunzioniFattureVendita


Partial Public Class StampaFattura

    ''' <summary>
    ''' Tabella Footer: Calcolo Importi IVA
    ''' </summary>
    ''' <param name="DBData">Connessione ODBC</param>
    ''' <param name="Table">Tabella</param>
    ''' <param name="TestataFattura">Struttura TestataFattura</param>
    ''' <param name="ElencoImponibili">Hashtable del Quadro IVA</param>
    Private Sub Pelsavia_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Any failure here is logged and then rethrown to the caller, so a footer row with only
        ' the cells added before the error does not end up in a finished document.
        Try

            ' Bold 9-point Arial. It is used only by the total label cell, and by the blank cell
            ' of the same width when the invoice key is not positive.
            Dim StileDati1Grassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' Regular 8-point Arial. It is used only by the amount cell, and by the matching blank
            ' cell in the non-positive-key case.
            Dim StileDati1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' The column headings use a 4-point font, smaller than the 6-point data text, so they
            ' fit the narrow cells.
            Dim StileIntestazioneConCorni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            ' 6-point Arial for every data entry in both nested tables. That covers the VAT code,
            ' taxable and tax cells, every due-date cell and the single-space padding cells.
            Dim StileDati1Piccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            ' The footer is a single row with a fixed height of 40, whatever the number of VAT
            ' codes or instalments. Its cell widths are 30 for VAT, 45 for due dates, 10 for the
            ' label and 15 for the amount, adding up to 100.
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            ' Table.AddRow is the only row this method adds to the caller's table. Every later row
            ' goes into tables nested inside this row's cells, so each call appends exactly one
            ' footer row, however many VAT codes or instalments there are.
            Row.Height = New Siberix.Report.FixedHeight(40)
            ' Cell and Text are reassigned for each of the four outer cells in turn. Text is used
            ' only by the label and amount cells, because the first two outer cells hold nested
            ' tables instead of text.
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' These three are shared by both nested tables. Each use reassigns them from the table
            ' or row being built, so when the VAT loop ends they move on to the due-date table
            ' with no value carried over.
            Dim rowIVA As Siberix.Report.Table.IRow
            Dim CellIva As Siberix.Report.Table.ICell
            Dim TextIva As Siberix.Report.Text.IText

            'Quadro IVA
            Cell = Row.AddCell
            ' Relative widths are shares of the sum of all four outer widths. Changing one of them
            ' shifts the share of the others, and adding a fifth cell would shrink all four.
            Cell.Width = New RelativeWidth(30)
            ' Only top and left borders are drawn here. The left border of the next outer cell
            ' closes this one on its right, so no right border is set.
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' One unit of padding keeps the nested table close to the borders. The label and
            ' amount cells use 3 units instead.
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            ' Middle vertical alignment keeps the nested VAT table centred in the row when it
            ' needs less height than the row offers.
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ' The VAT summary is a nested table inside the first cell. Its columns of 34, 33 and
            ' 33 relative units fill the cell.
            Dim QuadroIva As Siberix.Report.Table.ITable = Cell.AddTable()

            ' The heading row is added before the Nothing check, so the VAT cell shows IVA,
            ' IMPONIBILE and IMPOSTA even when there are no VAT codes at all.
            rowIVA = QuadroIva.AddRow()

            CellIva = rowIVA.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            ' The data rows added in the loop repeat the same 34, 33 and 33 widths, so each value
            ' sits under its heading.
            CellIva.Width = New RelativeWidth(34)
            TextIva = CellIva.AddText
            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextIva.Style = StileIntestazioneConCorni
            ' The heading texts are fixed strings, not read from Language. They print the same
            ' whatever the lookup for the total label returns.
            TextIva.AddContent("IVA")

            CellIva = rowIVA.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New RelativeWidth(33)
            TextIva = CellIva.AddText
            ' The IMPONIBILE heading is left aligned while the amounts under it are right aligned.
            ' The other two headings are centred.
            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextIva.Style = StileIntestazioneConCorni
            TextIva.AddContent("IMPONIBILE")

            CellIva = rowIVA.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New RelativeWidth(33)
            TextIva = CellIva.AddText
            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextIva.Style = StileIntestazioneConCorni
            TextIva.AddContent("IMPOSTA")

            ' Decimal accumulator for the tax of all VAT codes. It is read after the loop by the
            ' computed schedule and by the printed total, and stays 0 when the hashtable is
            ' Nothing or empty.
            Dim TotaleIva As Decimal = CDec(0)

            ' When there is no VAT summary, only the heading row is drawn and TotaleIva stays 0.
            ' The computed schedule then gets no tax, and the printed total equals Totale.
            If Not ElencoImponibili Is Nothing Then

                ' Hashtable enumeration order is not defined, so the VAT rows are not guaranteed
                ' to follow code order. Each item is late-bound, so key and value are resolved at
                ' run time.
                For Each item In ElencoImponibili

                    ' Each hashtable entry adds one row below the heading, with three cells: code
                    ' and description, taxable amount, and tax. An empty hashtable adds none and
                    ' leaves the heading alone, just as Nothing does.
                    rowIVA = QuadroIva.AddRow()

                    'Dati

                    CellIva = rowIVA.AddCell
                    ' The paddings match the heading cells, so text in every row of the nested
                    ' table starts at the same inset.
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New RelativeWidth(34)
                    TextIva = CellIva.AddText
                    ' The description is left aligned. It holds the VAT code, a dash and the
                    ' an_assogiva description, on one or two lines.
                    TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextIva.Style = StileDati1Piccolo
                    ' Appending "" turns a missing lookup value into an empty string, so Trim
                    ' below does not fail on Nothing.
                    Dim percentualeIva As String = Utility.GetCodeValue(DBData, "an_assogiva", item.key.ToString(), "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    ' With an additional description the cell shows two lines, using a rich-text
                    ' line break. Otherwise the code and description go on one line.
                    If percentualeIva.Trim() <> "" Then
                        'Stampa Desck-Aggiuntiva con a capo
                        TextIva.AddRichContent(item.key.ToString() & " - " & percentualeIva & "<br>" & (Utility.GetCodeValue(DBData, "an_assogiva", item.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)).ToString())
                    Else
                        ' The plain form passes the key itself to the DESCRIZIONE lookup, while
                        ' the additional-description lookup passes key.ToString(). For example, a
                        ' code K whose description is D prints as "K - D" on a single line.
                        TextIva.AddContent(item.key.ToString() & " - " & (Utility.GetCodeValue(DBData, "an_assogiva", item.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1)).ToString())
                    End If


                    ' The taxable amount must convert to Decimal. A value that fails to convert
                    ' ends the whole footer in the Catch.
                    Dim Imponibile As Decimal = CDec(item.value)
                    ' The rate is read from the ALIQUOTA column of the same VAT code table used
                    ' for the descriptions.
                    Dim Aliquota As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", item.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                    ' Tax is rounded per VAT code to two decimals, with midpoints going away from
                    ' zero. For example, 1234.56 at 22 gives 12.3456 * 22 = 271.6032, which prints
                    ' as 271.60. Likewise 12.50 at 1 gives 0.125, which becomes 0.13 where
                    ' banker's rounding would give 0.12.
                    Dim Iva As Decimal = Math.Round((Imponibile / 100) * Aliquota, 2, MidpointRounding.AwayFromZero)
                    ' The tax is summed after rounding each code, so this total can differ by a
                    ' few cents from rounding the grand sum once. The same figure feeds the
                    ' computed schedule and the printed total.
                    TotaleIva += Iva

                    ' The second column shows the taxable amount exactly as the hashtable value
                    ' converted to Decimal, without any rounding.
                    CellIva = rowIVA.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New RelativeWidth(33)
                    TextIva = CellIva.AddText
                    TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    ' Right alignment keeps the amounts flush right. Because the taxable amount is
                    ' not rounded first, in an English culture with two default decimal digits
                    ' 1234.567 prints as 1,234.57. Its tax is still computed from the full value,
                    ' 12.34567 * 22 = 271.60474, and prints as 271.60.
                    TextIva.Style = StileDati1Piccolo
                    ' "N" uses the current culture's grouping and decimal separators.
                    TextIva.AddContent(Imponibile.ToString("N"))


                    ' The third column holds the tax already rounded to two decimals. With two
                    ' default decimal digits, the printed figure is exactly what was added to
                    ' TotaleIva.
                    CellIva = rowIVA.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New RelativeWidth(33)
                    TextIva = CellIva.AddText
                    TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TextIva.Style = StileDati1Piccolo
                    TextIva.AddContent(Iva.ToString("N"))

                Next

            End If



            'Tabella Scadenze
            Cell = Row.AddCell
            ' At 45 units this is the widest outer cell. It holds up to three dated amounts side
            ' by side on each line.
            Cell.Width = New RelativeWidth(45)
            ' Its left border is the divider between the VAT summary and the due dates. Like the
            ' VAT cell, it draws no right border.
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            ' Middle alignment as for the VAT cell, so a short schedule sits centred in the row
            ' height.
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            ' The due dates are a nested table inside the second cell. A single full-width heading
            ' is followed by up to three rows of three entries.
            Dim Table1 As Siberix.Report.Table.ITable = Cell.AddTable()

            ' The SCADENZE heading row is added before the key test, so it appears even when no
            ' schedule is looked up.
            rowIVA = Table1.AddRow()

            CellIva = rowIVA.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            ' A single cell of width 100 spans the heading row. Each data row below it has three
            ' cells.
            CellIva.Width = New RelativeWidth(100)
            TextIva = CellIva.AddText
            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextIva.Style = StileIntestazioneConCorni
            ' The heading uses the same fixed text and small 4-point style as the VAT headings.
            TextIva.AddContent("SCADENZE")

            ' This is only used when the schedule has to be computed from the payment terms.
            Dim FRModalitaPagamento As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim NumeroScadenze As Integer = 1

            ' The schedule is looked up only for an invoice with a positive key. Otherwise the
            ' cell shows just the SCADENZE heading.
            If TestataFattura.Chiave > 0 Then

                'Devo calcolare lo scaduto della fattura e sottrarlo al totalefattura
                Dim SqlScaduto As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
                ' ODBC binds "?" placeholders by position, so the parameter name is ignored and
                ' the order of added parameters is what matters.
                Dim dbCommandScaduto As New OdbcCommand(SqlScaduto, DBData)
                ' The invoice key is sent as text.
                dbCommandScaduto.Parameters.AddWithValue("@CHIAVEFATTURA", CStr(TestataFattura.Chiave))
                ' SUM returns exactly one row, so ExecuteScalar yields either the total or DBNull.
                ' If it ever returned no row at all, the result would be Nothing, which passes the
                ' DBNull test and converts with CDec to 0.
                Dim valoreScadutoObj As Object = dbCommandScaduto.ExecuteScalar()
                ' The command is released as soon as its single value is read, because nothing
                ' else runs on it.
                dbCommandScaduto.Dispose()
                ' valoreScaduto is read only by the computed-schedule branch, where it is
                ' subtracted from Totale before the split.
                Dim valoreScaduto As Decimal = CDec(0)
                ' SUM over no matching rows yields DBNull, so an invoice with no recorded
                ' instalments keeps a value of 0.
                If valoreScadutoObj IsNot System.DBNull.Value Then
                    ' CDec converts whatever numeric type the driver returns for SUM(VALORE) into
                    ' Decimal.
                    valoreScaduto = CDec(valoreScadutoObj)
                End If

                ' FunzioniScadenziari is built with Login, in the same way as
                ' FunzioniModalitaPagamento.
                Dim Scadenziario As New PWKernel.FunzioniScadenziari(Login)
                ' Only receivables entries for this invoice are requested.
                Dim ElencoScadenziario As ArrayList = Scadenziario.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Attivo)
                ' ArrayList holds Object, so each element is converted when assigned to a typed
                ' Scadenza variable below. An element of another type throws at that point and
                ' ends the footer in the Catch.
                Dim ElencoScaduto As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' The sources are tried in a fixed order. Recorded instalments come first, then
                ' the receivables schedule, and only when both are empty is a schedule computed
                ' from the payment terms. Both lists are fetched before the choice is made, even
                ' when only the first is used.
                If ElencoScaduto IsNot Nothing AndAlso ElencoScaduto.Count > 0 Then
                    'C'è lo scaduto


                    Dim Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita
                    ' This test is always true here, since the branch requires at least one entry.
                    If ElencoScaduto.Count >= 1 Then

                        'RIGA 1 coppiaScadenze
                        rowIVA = Table1.AddRow()

                        ' The first cell of grid row one always gets entry 0, which exists because
                        ' this branch needs at least one entry.
                        CellIva = rowIVA.AddCell
                        CellIva.Paddings.Vertical = 1
                        CellIva.Paddings.Horizontal = 1
                        CellIva.Width = New RelativeWidth(34)
                        TextIva = CellIva.AddText
                        TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        ' Every filled and blank cell in the grid shares this left alignment and
                        ' small style, so the three columns read as lists.
                        TextIva.Style = StileDati1Piccolo
                        ' Recorded instalments are laid out column by column in a three by three
                        ' grid: row one holds entries 0, 3 and 6, row two holds 1, 4 and 7, and
                        ' row three holds 2, 5 and 8. With five entries, row one shows 0 and 3 and
                        ' a blank, row two shows 1 and 4 and a blank, and row three shows 2 and
                        ' two blanks. Entries after the ninth are never printed.
                        Scadenza = ElencoScaduto(0)
                        ' Negative instalment amounts are printed without their sign, so -150.00
                        ' appears as 150.00. Only this branch flips the sign; the receivables
                        ' branch prints its amounts as stored.
                        If Scadenza.Importo < 0 Then
                            ' DataScadenza must be exactly eight digits, year then month then day,
                            ' or ParseExact throws. The exception ends the whole method in the
                            ' Catch, so the total cells are never added. The output is
                            ' day/month/year.
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                        Else
                            ' Zero and positive amounts print unchanged, three spaces after the
                            ' date. Because "dd/MM/yyyy" is given no format provider, each slash
                            ' becomes the current culture's date separator, so a culture with a
                            ' dot separator prints the date with dots.
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        End If


                        ' The middle of row one holds entry 3, which exists only when there are at
                        ' least four entries. With three or fewer, a blank cell takes its place.
                        If ElencoScaduto.Count >= 4 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Index 3 is within range here because Count is at least four.
                            Scadenza = ElencoScaduto(3)
                            ' The same sign rule applies as for entry 0, so a negative amount
                            ' prints its absolute value.
                            If Scadenza.Importo < 0 Then
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                            Else
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                            End If
                        Else
                            ' The blank cell has the same width, padding and style as a filled one
                            ' and holds a single space.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' A blank cell keeps three cells in the row, so the columns stay
                            ' aligned when fewer entries exist.
                            TextIva.AddContent(" ")
                        End If

                        ' The last cell of row one holds entry 6, which needs at least seven
                        ' entries. With one to six entries it is blank.
                        If ElencoScaduto.Count >= 7 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Index 6 is within range since Count is at least seven.
                            Scadenza = ElencoScaduto(6)
                            If Scadenza.Importo < 0 Then
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                            Else
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                            End If
                        Else
                            ' With one to six entries this blank cell closes row one.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If
                    End If
                    ' Row two exists only when there are at least two entries, so a single entry
                    ' leaves the heading and row one. The test sits outside the first block, but
                    ' Count >= 2 implies Count >= 1, so rows are always added in the order one,
                    ' two, three.
                    If ElencoScaduto.Count >= 2 Then
                        'RIGA 2 coppiaScadenze
                        rowIVA = Table1.AddRow()

                        CellIva = rowIVA.AddCell
                        CellIva.Paddings.Vertical = 1
                        CellIva.Paddings.Horizontal = 1
                        ' Cells in rows two and three are 33 units wide, where row one uses 34.
                        CellIva.Width = New RelativeWidth(33)
                        TextIva = CellIva.AddText
                        TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextIva.Style = StileDati1Piccolo
                        ' Entry 1 heads row two, continuing the column-by-column order.
                        Scadenza = ElencoScaduto(1)
                        If Scadenza.Importo < 0 Then
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                        Else
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        End If

                        ' The middle of row two holds entry 4 when there are five or more entries.
                        If ElencoScaduto.Count >= 5 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Index 4 is within range because Count is at least five.
                            Scadenza = ElencoScaduto(4)
                            If Scadenza.Importo < 0 Then
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                            Else
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                            End If
                        Else
                            ' With two to four entries the middle of row two is blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If

                        ' The last cell of row two holds entry 7, which needs eight or more
                        ' entries.
                        If ElencoScaduto.Count >= 8 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Index 7 is within range because Count is at least eight.
                            Scadenza = ElencoScaduto(7)
                            If Scadenza.Importo < 0 Then
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                            Else
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                            End If
                        Else
                            ' With two to seven entries the last cell of row two is blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If
                    End If
                    ' Row three exists only when there are at least three entries. Its first cell
                    ' shows entry 2.
                    If ElencoScaduto.Count >= 3 Then
                        'RIGA 3 coppiaScadenze
                        rowIVA = Table1.AddRow()

                        CellIva = rowIVA.AddCell
                        CellIva.Paddings.Vertical = 1
                        CellIva.Paddings.Horizontal = 1
                        CellIva.Width = New RelativeWidth(33)
                        TextIva = CellIva.AddText
                        TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextIva.Style = StileDati1Piccolo
                        ' Index 2 is within range because Count is at least three.
                        Scadenza = ElencoScaduto(2)
                        If Scadenza.Importo < 0 Then
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                        Else
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        End If

                        ' The middle of row three holds entry 5, which needs six or more entries.
                        If ElencoScaduto.Count >= 6 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Index 5 is within range because Count is at least six.
                            Scadenza = ElencoScaduto(5)
                            If Scadenza.Importo < 0 Then
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                            Else
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                            End If
                        Else
                            ' With three to five entries the middle of row three is blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If

                        ' A count of nine or more fills the grid's last cell with entry 8, the
                        ' highest index any cell reads.
                        If ElencoScaduto.Count >= 9 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Index 8 is within range because Count is at least nine.
                            Scadenza = ElencoScaduto(8)
                            If Scadenza.Importo < 0 Then
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(-Scadenza.Importo).ToString("N"))
                            Else
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                            End If
                        Else
                            ' With three to eight entries the grid's last cell is blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If
                    End If
                ElseIf ElencoScadenziario IsNot Nothing AndAlso ElencoScadenziario.Count <> 0 Then

                    ' Receivables schedule entries print their date and amount as stored, with no
                    ' sign change and no VAT added.
                    Dim Scadenza As PWKernel.FunzioniScadenziari.Scadenza
                    ' Always true here, since this branch is reached only with a non-zero count.
                    If ElencoScadenziario.Count >= 1 Then

                        'RIGA 1 coppiaScadenze
                        rowIVA = Table1.AddRow()

                        ' The receivables grid follows the same three-by-three column order and
                        ' the same 34, then 33, cell widths as the recorded-instalment grid.
                        CellIva = rowIVA.AddCell
                        CellIva.Paddings.Vertical = 1
                        CellIva.Paddings.Horizontal = 1
                        CellIva.Width = New RelativeWidth(34)
                        TextIva = CellIva.AddText
                        TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextIva.Style = StileDati1Piccolo
                        ' Elements are converted to FunzioniScadenziari.Scadenza, a different type
                        ' from ScadenzaFatturaVendita, though both expose DataScadenza and
                        ' Importo.
                        Scadenza = ElencoScadenziario(0)
                        ' DataScadenza must again be eight digits in year, month, day order. A
                        ' negative Importo keeps its minus sign here, so -150.00 prints as -150.00
                        ' in an English culture.
                        TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))


                        ' The middle of row one holds entry 3 when four or more receivables
                        ' entries exist.
                        If ElencoScadenziario.Count >= 4 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Index 3 is within range because Count is at least four.
                            Scadenza = ElencoScadenziario(3)
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        Else
                            ' With one to three receivables entries the middle of row one is
                            ' blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If

                        ' The last cell of row one holds entry 6 when at least seven entries
                        ' exist.
                        If ElencoScadenziario.Count >= 7 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            Scadenza = ElencoScadenziario(6)
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        Else
                            ' With one to six entries this blank cell closes row one.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If
                    End If
                    ' The second row of the receivables grid needs at least two entries.
                    If ElencoScadenziario.Count >= 2 Then
                        'RIGA 2 coppiaScadenze
                        rowIVA = Table1.AddRow()

                        CellIva = rowIVA.AddCell
                        CellIva.Paddings.Vertical = 1
                        CellIva.Paddings.Horizontal = 1
                        CellIva.Width = New RelativeWidth(33)
                        TextIva = CellIva.AddText
                        TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextIva.Style = StileDati1Piccolo
                        ' Entry 1 heads row two.
                        Scadenza = ElencoScadenziario(1)
                        TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))

                        ' Entry 4 fills the middle of row two with five or more entries.
                        If ElencoScadenziario.Count >= 5 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            Scadenza = ElencoScadenziario(4)
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        Else
                            ' With two to four entries the middle of row two is blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If

                        ' Entry 7 fills the end of row two with eight or more entries.
                        If ElencoScadenziario.Count >= 8 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            Scadenza = ElencoScadenziario(7)
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        Else
                            ' With two to seven entries the end of row two is blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If
                    End If
                    ' The third row of the receivables grid needs at least three entries and
                    ' starts with entry 2.
                    If ElencoScadenziario.Count >= 3 Then
                        'RIGA 3 coppiaScadenze
                        rowIVA = Table1.AddRow()

                        CellIva = rowIVA.AddCell
                        CellIva.Paddings.Vertical = 1
                        CellIva.Paddings.Horizontal = 1
                        CellIva.Width = New RelativeWidth(33)
                        TextIva = CellIva.AddText
                        TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextIva.Style = StileDati1Piccolo
                        Scadenza = ElencoScadenziario(2)
                        TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))

                        ' Entry 5 fills the middle of row three with six or more entries.
                        If ElencoScadenziario.Count >= 6 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            Scadenza = ElencoScadenziario(5)
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        Else
                            ' With three to five entries the middle of row three is blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If

                        ' Entry 8 fills the grid's last cell with nine or more entries. Later
                        ' entries are not shown.
                        If ElencoScadenziario.Count >= 9 Then
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            Scadenza = ElencoScadenziario(8)
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.Importo).ToString("N"))
                        Else
                            ' With three to eight entries the grid's last cell is blank.
                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            TextIva.AddContent(" ")
                        End If
                    End If
                Else
                    'Non ho lo scaduto e totale è lo stesso
                    Dim Scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza
                    ' Computed from the payment terms. The amount split is the invoice total minus
                    ' the sum of recorded instalments, for example 1000.00 - 200.00 = 800.00, and
                    ' the VAT summed above is passed alongside it. The element type here differs
                    ' from the receivables branch, although the list variable is reused.
                    ElencoScadenziario = FRModalitaPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, CDec(TestataFattura.Totale - valoreScaduto), TotaleIva, Intestatario.AttributiFinanziari, 0, 0)

                    ' If the payment terms yield no instalments, only the heading remains in the
                    ' cell.
                    If ElencoScadenziario IsNot Nothing AndAlso ElencoScadenziario.Count > 0 Then

                        ' Always true after the test just above, which needs at least one computed
                        ' instalment.
                        If ElencoScadenziario.Count >= 1 Then

                            'RIGA 1 coppiaScadenze
                            rowIVA = Table1.AddRow()

                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(34)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Elements here are FunzioniModalitaPagamento.Scadenza values, which
                            ' carry ValoreRata and ValoreIva instead of Importo.
                            Scadenza = ElencoScadenziario(0)
                            ' Each computed instalment shows its share of the amount plus its
                            ' share of VAT.
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))

                            ' Each of the nine positions prints the same sum. For example, parts
                            ' of 400.00 and 88.00 show as 488.00, and no absolute value is taken.
                            If ElencoScadenziario.Count >= 4 Then
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(34)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                Scadenza = ElencoScadenziario(3)
                                ' Index 3 is within range because Count is at least four.
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' With one to three computed instalments the middle of row one is
                                ' blank.
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(34)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                TextIva.AddContent(" ")
                            End If

                            ' Entry 6 ends row one when seven or more instalments were computed.
                            If ElencoScadenziario.Count >= 7 Then
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(34)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                Scadenza = ElencoScadenziario(6)
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' With one to six computed instalments the end of row one is
                                ' blank.
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(34)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                TextIva.AddContent(" ")
                            End If
                        End If
                        ' Row two of the computed grid needs at least two instalments.
                        If ElencoScadenziario.Count >= 2 Then
                            'RIGA 2 coppiaScadenze
                            rowIVA = Table1.AddRow()

                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            ' Entry 1 heads row two, the instalment after the first in list order.
                            Scadenza = ElencoScadenziario(1)
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))

                            ' Entry 4 fills the middle of row two with five or more instalments.
                            If ElencoScadenziario.Count >= 5 Then
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(33)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                Scadenza = ElencoScadenziario(4)
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' With two to four instalments the middle of row two is blank.
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(33)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                TextIva.AddContent(" ")
                            End If

                            ' Entry 7 ends row two with eight or more instalments.
                            If ElencoScadenziario.Count >= 8 Then
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(33)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                Scadenza = ElencoScadenziario(7)
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' With two to seven instalments the end of row two is blank.
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(33)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                TextIva.AddContent(" ")
                            End If
                        End If
                        ' Row three of the computed grid needs at least three instalments and
                        ' starts with entry 2.
                        If ElencoScadenziario.Count >= 3 Then
                            'RIGA 3 coppiaScadenze
                            rowIVA = Table1.AddRow()

                            CellIva = rowIVA.AddCell
                            CellIva.Paddings.Vertical = 1
                            CellIva.Paddings.Horizontal = 1
                            CellIva.Width = New RelativeWidth(33)
                            TextIva = CellIva.AddText
                            TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextIva.Style = StileDati1Piccolo
                            Scadenza = ElencoScadenziario(2)
                            TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))

                            ' Entry 5 fills the middle of row three with six or more instalments.
                            If ElencoScadenziario.Count >= 6 Then
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(33)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                Scadenza = ElencoScadenziario(5)
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' With three to five instalments the middle of row three is blank.
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(33)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                TextIva.AddContent(" ")
                            End If

                            ' Entry 8 ends the computed grid with nine or more instalments.
                            ' Further instalments are not shown.
                            If ElencoScadenziario.Count >= 9 Then
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(33)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                Scadenza = ElencoScadenziario(8)
                                TextIva.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "   " & CDec(Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                ' With three to eight instalments the grid's last cell is blank.
                                CellIva = rowIVA.AddCell
                                CellIva.Paddings.Vertical = 1
                                CellIva.Paddings.Horizontal = 1
                                CellIva.Width = New RelativeWidth(33)
                                TextIva = CellIva.AddText
                                TextIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextIva.Style = StileDati1Piccolo
                                TextIva.AddContent(" ")
                            End If
                        End If
                    End If

                End If

            End If

            ' The total is printed only for an invoice with a positive key. Otherwise two blank
            ' cells with the same widths and borders keep the four-cell layout of the row.
            If TestataFattura.Chiave > 0 Then
                ' The label cell takes 10 of the 100 units. For a key of zero or less, TotaleIva
                ' is computed but never read, since both its readers need a positive key.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' Three units of padding leave more space around the total than the one unit used
                ' by the nested tables.
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' The label is right aligned and bold, so it sits against the amount cell that
                ' follows.
                Text.Style = StileDati1Grassetto
                ' The localized label is used when present. Otherwise the key itself, "totale", is
                ' printed.
                If Language.ContainsKey("totale") Then
                    ' Language.Item returns the localized label stored under the key "totale".
                    Text.AddContent(Language.Item("totale"))
                Else
                    Text.AddContent("totale")
                End If
                ' The colon and space are added in both cases, so an unlocalized label prints as
                ' "totale: ".
                Text.AddContent(": ")

                ' The amount cell is last in the row and takes 15 of the 100 units.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' Only the last cell draws a right border. The other cells draw top and left
                ' borders, so the row is boxed on three sides.
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                ' The amount is centred in its cell, unlike the right-aligned label beside it.
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StileDati1
                ' Totale plus TotaleIva goes through a string and is parsed back, so both steps
                ' use the current culture. The result is formatted with two decimals, for example
                ' Totale 1000.00 and TotaleIva 220.00 with Valuta "EUR" give "EUR 1,220.00" in an
                ' English culture. The sum of recorded instalments is not subtracted from this
                ' total.
                Text.AddContent(TestataFattura.Valuta & " " & Decimal.Parse((TestataFattura.Totale + TotaleIva)).ToString("N2"))
            Else
                ' This blank label cell has the same width, borders, padding and style as the
                ' labelled one, so the row's outline looks the same for any key.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileDati1Grassetto
                ' A single space gives the cell content without printing anything visible.
                Text.AddContent(" ")

                ' The blank amount cell still draws the right border that closes the row on that
                ' side.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StileDati1
                Text.AddContent(" ")
            End If

        Catch exception As Exception
            ' The exception is logged with the current user and rethrown, so document
            ' generation stops.
            Utility.LogRecord(exception, Login.Utente)
            ' Throw with no operand rethrows the same exception and keeps its original stack
            ' trace, after LogRecord has written it with Login.Utente.
            Throw
        End Try
    End Sub


End Class
