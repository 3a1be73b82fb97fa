' Appends the footer of a sales-invoice PDF to a report table. It adds a first row with a VAT
' summary on the left, up to six payment due dates in the middle and the invoice totals on the
' right, then a second full-width row with the bank details. The VAT section must run first,
' because its loop sums the computed tax amounts into TotaleImponibile, and the due-date
' calculation and the grand total both read that sum afterwards. Due dates come from the invoice's
' stored schedule when one exists; otherwise they are computed from the payment method. Option
' Strict Off lets the loop read key and value from the untyped Hashtable entries through late
' binding.
Option Strict Off

Imports PWKernel.FunzioniElementi.EnumTipoAttributi
Imports System.Globalization
Imports Siberix.Report.Table
Imports Siberix
Imports Siberix.Report

Partial Public Class StampaFattura
    'REPORT FATTURA AZIENDALE
    Private Sub DorvaVia_GeneraDocumentoPDF_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' If any step below throws, the exception is logged and the method returns, so the
        ' caller's table keeps whatever rows and cells were already added up to that point.
        Try
            ' Four text styles are shared by all sections: bold 9 pt for total labels, 8 pt for
            ' total amounts, 4 pt for column headers and 6 pt for data lines. Horizontal alignment
            ' is set on each text separately, whatever the style name says.
            Dim StileH4Center As New Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileH5Center As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileH1 As New Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim StilePiccolo As New Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            'FOOTER
            Dim RowFooter As IRow = Table.AddRow
            ' The footer row has a fixed height of 40 rather than one driven by its content, so it
            ' does not grow with the number of VAT lines or due dates.
            RowFooter.Height = New Siberix.Report.FixedHeight(40)
            ' The left section has relative width 45. With the middle section at 30 and the right
            ' side at 25 (or 10 plus 15 when the invoice has no key), the row always adds up to
            ' 100. Each section draws top, left and bottom borders and only the last one adds a
            ' right border, so neighbouring cells share a single vertical line.
            Dim CellBanca As ICell = RowFooter.AddCell
            CellBanca.Width = New Siberix.Report.RelativeWidth(45)
            CellBanca.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            CellBanca.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellBanca.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellBanca.Paddings.Vertical = 1
            CellBanca.Paddings.Horizontal = 1
            CellBanca.Alignment.Vertical = Alignment.Middle
            ' The VAT summary is a nested table inside this cell: one header row, then one row per
            ' VAT code.
            Dim TableBanca As ITable = CellBanca.AddTable

            ' The header row has three columns at relative widths 50/25/25: the VAT label, the
            ' taxable amount and the tax.
            Dim rowJalvevioIva As IRow = TableBanca.AddRow
            Dim CellIva As ICell = rowJalvevioIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(50)
            Dim TextJalvevioIva As Text.IText = CellIva.AddText
            TextJalvevioIva.Alignment.Horizontal = Alignment.Left
            TextJalvevioIva.Style = StileH1
            ' Header labels are read from Language directly, without the ContainsKey fallback used
            ' for the totals labels further down; only this first label is upper-cased.
            TextJalvevioIva.AddContent(Language("jalvevio_iva").ToUpper)
            CellIva = rowJalvevioIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(25)
            TextJalvevioIva = CellIva.AddText
            TextJalvevioIva.Alignment.Horizontal = Alignment.Center
            TextJalvevioIva.Style = StileH1
            TextJalvevioIva.AddContent(Language("jalvevio_imponibile"))
            CellIva = rowJalvevioIva.AddCell
            CellIva.Paddings.Vertical = 1
            CellIva.Paddings.Horizontal = 1
            CellIva.Width = New Siberix.Report.RelativeWidth(25)
            TextJalvevioIva = CellIva.AddText
            TextJalvevioIva.Alignment.Horizontal = Alignment.Center
            TextJalvevioIva.Style = StileH1
            TextJalvevioIva.AddContent(Language("jalvevio_imposta"))
            ' Despite its name, this accumulator sums the tax amounts (Imposta) of all VAT rows,
            ' not the taxable bases. It starts at zero and stays zero when there are no VAT rows.
            Dim TotaleImponibile As New Decimal
            TotaleImponibile = 0D

            ' ElencoImponibili maps a VAT code (key) to its taxable amount (value). Enumerating a
            ' Hashtable yields DictionaryEntry items in no guaranteed order, so the printed order
            ' of VAT rows can differ from insertion order. When the table is Nothing, no data rows
            ' are added and the tax total stays 0.
            If ElencoImponibili IsNot Nothing Then
                For Each Valore As Object In ElencoImponibili
                    ' Data rows use widths 60/20/20 while the header uses 50/25/25; relative
                    ' widths are applied row by row.
                    rowJalvevioIva = TableBanca.AddRow
                    CellIva = rowJalvevioIva.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New Siberix.Report.RelativeWidth(60)
                    TextJalvevioIva = CellIva.AddText
                    TextJalvevioIva.Alignment.Horizontal = Alignment.Left
                    TextJalvevioIva.Style = StilePiccolo
                    ' Looks up the additional description for this VAT code in an_assogiva by
                    ' CODICE. Concatenating "" turns a Nothing result into an empty string, so the
                    ' Trim test below cannot fail on null.
                    Dim DesAgg As String = Utility.GetCodeValue(DBData, "an_assogiva", Valore.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    If (DesAgg & "").Trim <> "" Then
                        ' When an additional description exists, the cell shows two lines through
                        ' rich content: code and additional description, a <br> break, then the
                        ' standard description from the same an_assogiva row.
                        TextJalvevioIva.AddRichContent(Valore.key.ToString & " - " & DesAgg & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Valore.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        ' Without an additional description the cell shows "code - description";
                        ' an empty key prints a single space instead.
                        If Valore.key.ToString <> "" Then
                            TextJalvevioIva.AddContent(Valore.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Valore.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                        Else
                            TextJalvevioIva.AddContent(" ")
                        End If
                    End If
                    ' The value is converted to Decimal through late binding, and the rate comes
                    ' from the ALIQUOTA column of the same an_assogiva row.
                    Dim ImponibileTemp As Decimal = Valore.value
                    Dim AliquotaIva As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", Valore.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                    ' Tax is the base divided by 100 times the rate, rounded to two decimals with
                    ' midpoints away from zero. Example: base 1000 at rate 22 gives 220.00, and
                    ' base 123.45 at rate 22 gives 27.159, stored as 27.16. An exact half such as
                    ' 0.125 becomes 0.13, not the banker's 0.12.
                    Dim Imposta As Decimal = Math.Round(((ImponibileTemp / 100) * AliquotaIva), 2, MidpointRounding.AwayFromZero)
                    ' This running tax total feeds both the computed due dates and the grand total
                    ' shown in the right-hand cell.
                    TotaleImponibile += Imposta
                    CellIva = rowJalvevioIva.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New Siberix.Report.RelativeWidth(20)
                    TextJalvevioIva = CellIva.AddText
                    TextJalvevioIva.Alignment.Horizontal = Alignment.Right
                    TextJalvevioIva.Style = StilePiccolo
                    ' "N" formats with the current culture's group and decimal separators.
                    TextJalvevioIva.AddContent(ImponibileTemp.ToString("N"))
                    CellIva = rowJalvevioIva.AddCell
                    CellIva.Paddings.Vertical = 1
                    CellIva.Paddings.Horizontal = 1
                    CellIva.Width = New Siberix.Report.RelativeWidth(20)
                    TextJalvevioIva = CellIva.AddText
                    TextJalvevioIva.Alignment.Horizontal = Alignment.Right
                    TextJalvevioIva.Style = StilePiccolo
                    TextJalvevioIva.AddContent(Imposta.ToString("N"))
                Next
            End If

            'Jalvevio scadenze
            Dim CellScadenze As ICell = RowFooter.AddCell
            ' The middle section has relative width 30. It holds a nested table with a header row
            ' and up to three rows of two due dates each.
            CellScadenze.Width = New Siberix.Report.RelativeWidth(30)
            CellScadenze.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            CellScadenze.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellScadenze.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellScadenze.Paddings.Vertical = 1
            CellScadenze.Paddings.Horizontal = 1
            CellScadenze.Alignment.Vertical = Alignment.Middle
            ' In the nested due-date table, the first row is a single full-width header cell with
            ' relative width 100.
            Dim TableScadenze As ITable = CellScadenze.AddTable
            Dim RowJalvevioScadenze As IRow = TableScadenze.AddRow
            Dim CellJalvevioScadenze As ICell = RowJalvevioScadenze.AddCell
            CellJalvevioScadenze.Paddings.Vertical = 1
            CellJalvevioScadenze.Paddings.Horizontal = 1
            CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(100)
            Dim TextJalvevioScadenze As Text.IText = CellJalvevioScadenze.AddText
            TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
            TextJalvevioScadenze.Style = StileH1
            TextJalvevioScadenze.AddContent(Language("jalvevio_scadenze"))

            ' This payment-method helper is built from the class's Login and is used only when the
            ' invoice has no stored schedule.
            Dim FunctionModPag As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim i As Integer = 1
            ' Due dates are produced only for an invoice with a positive key; otherwise this
            ' section keeps just its header row.
            If TestataFattura.Chiave > 0 Then
                ' Sums VALORE over all dt_fatven_acco rows tied to this invoice key. The result is
                ' subtracted from the invoice total before due dates are computed.
                Dim QryTot As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                Dim TotFattura As Object
                ' Using disposes the command after the single scalar read; the connection itself
                ' is not closed here and stays with the caller.
                Using CmdTot As New Odbc.OdbcCommand(QryTot, DBData)
                    TotFattura = CmdTot.ExecuteScalar
                End Using
                Dim TotaleFattura As New Decimal
                TotaleFattura = 0D
                ' SUM over no matching rows returns NULL, which arrives as DBNull, so the amount
                ' to subtract stays 0.
                If TotFattura IsNot DBNull.Value Then
                    TotaleFattura = CType(TotFattura, Decimal)
                End If
                ' A stored schedule, when present, takes priority over any calculation; it is read
                ' through the same connection.
                Dim ScadenzeFatturaRecuperata As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' Stored due dates are laid out column by column in a 3×2 grid: row 1 holds items
                ' 0 and 3, row 2 holds items 1 and 4, and row 3 holds items 2 and 5. Example: with
                ' four due dates, row 1 shows the first and the fourth, and rows 2 and 3 show the
                ' second and third beside a blank cell. Items after the sixth are not printed.
                If ScadenzeFatturaRecuperata IsNot Nothing AndAlso ScadenzeFatturaRecuperata.Count > 0 Then
                    If ScadenzeFatturaRecuperata.Count >= 1 Then
                        ' The first row shows the first due date in its left cell.
                        RowJalvevioScadenze = TableScadenze.AddRow
                        CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                        CellJalvevioScadenze.Paddings.Vertical = 1
                        CellJalvevioScadenze.Paddings.Horizontal = 1
                        CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        TextJalvevioScadenze = CellJalvevioScadenze.AddText
                        TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                        TextJalvevioScadenze.Style = StilePiccolo
                        Dim Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadenzeFatturaRecuperata.Item(0)
                        ' DataScadenza is a yyyyMMdd string, parsed with culture-independent
                        ' format info and printed as dd/MM/yyyy, followed by three spaces and the
                        ' amount. A string in any other form throws, and the Catch then ends the
                        ' whole footer.
                        TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        ' The right-hand cell of the first row holds the fourth due date when
                        ' there is one.
                        If ScadenzeFatturaRecuperata.Count >= 4 Then
                            CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                            CellJalvevioScadenze.Paddings.Vertical = 1
                            CellJalvevioScadenze.Paddings.Horizontal = 1
                            CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextJalvevioScadenze = CellJalvevioScadenze.AddText
                            TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                            TextJalvevioScadenze.Style = StilePiccolo
                            Scadenza = ScadenzeFatturaRecuperata.Item(3)
                            TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            ' When the matching later due date is missing, a blank cell keeps the
                            ' two-column shape of the row.
                            CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                            CellJalvevioScadenze.Paddings.Vertical = 1
                            CellJalvevioScadenze.Paddings.Horizontal = 1
                            CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextJalvevioScadenze = CellJalvevioScadenze.AddText
                            TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                            TextJalvevioScadenze.Style = StilePiccolo
                            TextJalvevioScadenze.AddContent(" ")
                        End If
                    End If
                    ' The second row shows the second due date, with the fifth beside it when
                    ' present.
                    If ScadenzeFatturaRecuperata.Count >= 2 Then
                        RowJalvevioScadenze = TableScadenze.AddRow
                        CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                        CellJalvevioScadenze.Paddings.Vertical = 1
                        CellJalvevioScadenze.Paddings.Horizontal = 1
                        CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        TextJalvevioScadenze = CellJalvevioScadenze.AddText
                        TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                        TextJalvevioScadenze.Style = StilePiccolo
                        Dim Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadenzeFatturaRecuperata.Item(1)
                        TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        If ScadenzeFatturaRecuperata.Count >= 5 Then
                            CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                            CellJalvevioScadenze.Paddings.Vertical = 1
                            CellJalvevioScadenze.Paddings.Horizontal = 1
                            CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextJalvevioScadenze = CellJalvevioScadenze.AddText
                            TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                            TextJalvevioScadenze.Style = StilePiccolo
                            Scadenza = ScadenzeFatturaRecuperata.Item(4)
                            TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                            CellJalvevioScadenze.Paddings.Vertical = 1
                            CellJalvevioScadenze.Paddings.Horizontal = 1
                            CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextJalvevioScadenze = CellJalvevioScadenze.AddText
                            TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                            TextJalvevioScadenze.Style = StilePiccolo
                            TextJalvevioScadenze.AddContent(" ")
                        End If
                    End If
                    ' The third row shows the third due date, with the sixth beside it when
                    ' present.
                    If ScadenzeFatturaRecuperata.Count >= 3 Then
                        RowJalvevioScadenze = TableScadenze.AddRow
                        CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                        CellJalvevioScadenze.Paddings.Vertical = 1
                        CellJalvevioScadenze.Paddings.Horizontal = 1
                        CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        TextJalvevioScadenze = CellJalvevioScadenze.AddText
                        TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                        TextJalvevioScadenze.Style = StilePiccolo
                        Dim Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ScadenzeFatturaRecuperata.Item(2)
                        TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        If ScadenzeFatturaRecuperata.Count >= 6 Then
                            CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                            CellJalvevioScadenze.Paddings.Vertical = 1
                            CellJalvevioScadenze.Paddings.Horizontal = 1
                            CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextJalvevioScadenze = CellJalvevioScadenze.AddText
                            TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                            TextJalvevioScadenze.Style = StilePiccolo
                            Scadenza = ScadenzeFatturaRecuperata.Item(5)
                            TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                            CellJalvevioScadenze.Paddings.Vertical = 1
                            CellJalvevioScadenze.Paddings.Horizontal = 1
                            CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextJalvevioScadenze = CellJalvevioScadenze.AddText
                            TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                            TextJalvevioScadenze.Style = StilePiccolo
                            TextJalvevioScadenze.AddContent(" ")
                        End If
                    End If
                Else
                    ' With no stored schedule, due dates are computed from five inputs: the
                    ' invoice date, the payment method, the invoice total minus the dt_fatven_acco
                    ' sum, the tax total summed above, and the holder's financial attributes.
                    ' Example: a total of 1000, a sum of 300 and tax of 220 pass 700 and 220. The
                    ' last two arguments are fixed zeros.
                    Dim ScadenzeFattura As ArrayList = FunctionModPag.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, (TestataFattura.Totale - TotaleFattura), TotaleImponibile, Intestatario.AttributiFinanziari, 0, 0)
                    If ScadenzeFattura IsNot Nothing Then
                        If ScadenzeFattura.Count > 0 Then
                            ' Computed due dates use the same column-by-column 3×2 layout as the
                            ' stored ones, with blanks filling the missing right-hand slots.
                            If ScadenzeFattura.Count >= 1 Then
                                RowJalvevioScadenze = TableScadenze.AddRow
                                CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                CellJalvevioScadenze.Paddings.Vertical = 1
                                CellJalvevioScadenze.Paddings.Horizontal = 1
                                CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                TextJalvevioScadenze.Style = StilePiccolo
                                Dim Scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeFattura.Item(0)
                                ' Each computed instalment prints its rate value plus its VAT
                                ' value; for example, 350 plus 110 is shown as 460.00 in the
                                ' current culture format.
                                TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                                If ScadenzeFattura.Count >= 4 Then
                                    CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                    CellJalvevioScadenze.Paddings.Vertical = 1
                                    CellJalvevioScadenze.Paddings.Horizontal = 1
                                    CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                    TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                    TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                    TextJalvevioScadenze.Style = StilePiccolo
                                    Scadenza = ScadenzeFattura.Item(3)
                                    TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                                Else
                                    CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                    CellJalvevioScadenze.Paddings.Vertical = 1
                                    CellJalvevioScadenze.Paddings.Horizontal = 1
                                    CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                    TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                    TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                    TextJalvevioScadenze.Style = StilePiccolo
                                    TextJalvevioScadenze.AddContent(" ")
                                End If
                            End If
                            ' The second row shows the second computed instalment, with the fifth
                            ' beside it when present.
                            If ScadenzeFattura.Count >= 2 Then
                                RowJalvevioScadenze = TableScadenze.AddRow
                                CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                CellJalvevioScadenze.Paddings.Vertical = 1
                                CellJalvevioScadenze.Paddings.Horizontal = 1
                                CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                TextJalvevioScadenze.Style = StilePiccolo
                                Dim Scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeFattura.Item(1)
                                TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                                If ScadenzeFattura.Count >= 5 Then
                                    CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                    CellJalvevioScadenze.Paddings.Vertical = 1
                                    CellJalvevioScadenze.Paddings.Horizontal = 1
                                    CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                    TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                    TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                    TextJalvevioScadenze.Style = StilePiccolo
                                    Scadenza = ScadenzeFattura.Item(4)
                                    TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                                Else
                                    CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                    CellJalvevioScadenze.Paddings.Vertical = 1
                                    CellJalvevioScadenze.Paddings.Horizontal = 1
                                    CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                    TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                    TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                    TextJalvevioScadenze.Style = StilePiccolo
                                    TextJalvevioScadenze.AddContent(" ")
                                End If
                            End If
                            ' The third row shows the third computed instalment, with the sixth
                            ' beside it when present.
                            If ScadenzeFattura.Count >= 3 Then
                                RowJalvevioScadenze = TableScadenze.AddRow
                                CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                CellJalvevioScadenze.Paddings.Vertical = 1
                                CellJalvevioScadenze.Paddings.Horizontal = 1
                                CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                TextJalvevioScadenze.Style = StilePiccolo
                                Dim Scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeFattura.Item(2)
                                TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                                If ScadenzeFattura.Count >= 6 Then
                                    CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                    CellJalvevioScadenze.Paddings.Vertical = 1
                                    CellJalvevioScadenze.Paddings.Horizontal = 1
                                    CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                    TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                    TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                    TextJalvevioScadenze.Style = StilePiccolo
                                    Scadenza = ScadenzeFattura.Item(5)
                                    TextJalvevioScadenze.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                                Else
                                    CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                                    CellJalvevioScadenze.Paddings.Vertical = 1
                                    CellJalvevioScadenze.Paddings.Horizontal = 1
                                    CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                    TextJalvevioScadenze = CellJalvevioScadenze.AddText
                                    TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
                                    TextJalvevioScadenze.Style = StilePiccolo
                                    TextJalvevioScadenze.AddContent(" ")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Only an invoice with a positive key gets the totals cell, at width 25 with all four
            ' borders; the nested table reuses the TableScadenze variable.
            If TestataFattura.Chiave > 0 Then
                CellScadenze = RowFooter.AddCell
                CellScadenze.Width = New Siberix.Report.RelativeWidth(25)
                CellScadenze.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Paddings.Vertical = 3
                CellScadenze.Paddings.Horizontal = 3
                CellScadenze.Alignment.Vertical = Alignment.Middle
                TableScadenze = CellScadenze.AddTable

                'DISPLAY TOTALE RITENUTA
                If TestataFattura.TotRitenuta <> 0 Then
                    RowJalvevioScadenze = TableScadenze.AddRow
                    CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                    CellJalvevioScadenze.Paddings.Vertical = 1
                    CellJalvevioScadenze.Paddings.Horizontal = 1
                    CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(40)
                    TextJalvevioScadenze = CellJalvevioScadenze.AddText
                    TextJalvevioScadenze.Alignment.Horizontal = Alignment.Right
                    TextJalvevioScadenze.Style = StileH4Center
                    ' When the label key is missing from Language, the key text itself is printed
                    ' instead of failing the lookup.
                    If Language.ContainsKey("jalvevio_totritenuta") Then
                        TextJalvevioScadenze.AddContent(Language("jalvevio_totritenuta"))
                    Else
                        TextJalvevioScadenze.AddContent("jalvevio_totritenuta")
                    End If
                    CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                    CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(60)
                    CellJalvevioScadenze.Paddings.Vertical = 3
                    CellJalvevioScadenze.Paddings.Horizontal = 3
                    CellJalvevioScadenze.Alignment.Vertical = Alignment.Middle
                    TextJalvevioScadenze = CellJalvevioScadenze.AddText
                    TextJalvevioScadenze.Alignment.Horizontal = Alignment.Right
                    TextJalvevioScadenze.Style = StileH5Center
                    ' The amount is the invoice's Valuta, a space, and the withholding formatted
                    ' with two decimals.
                    TextJalvevioScadenze.AddContent(TestataFattura.Valuta & " " & CStr(TestataFattura.TotRitenuta.ToString("N2")))
                End If

                'DISPLAY TOTALE FATTURA
                RowJalvevioScadenze = TableScadenze.AddRow
                CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                CellJalvevioScadenze.Paddings.Vertical = 1
                CellJalvevioScadenze.Paddings.Horizontal = 1
                CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(40)
                TextJalvevioScadenze = CellJalvevioScadenze.AddText
                TextJalvevioScadenze.Alignment.Horizontal = Alignment.Right
                TextJalvevioScadenze.Style = StileH4Center
                ' The total label uses the same fallback as the withholding label, but only this
                ' label gets a colon appended.
                If Language.ContainsKey("jalvevio_totale") Then
                    TextJalvevioScadenze.AddContent(Language("jalvevio_totale"))
                Else
                    TextJalvevioScadenze.AddContent("jalvevio_totale")
                End If
                TextJalvevioScadenze.AddContent(": ")
                CellJalvevioScadenze = RowJalvevioScadenze.AddCell
                CellJalvevioScadenze.Width = New Siberix.Report.RelativeWidth(60)
                CellJalvevioScadenze.Paddings.Vertical = 3
                CellJalvevioScadenze.Paddings.Horizontal = 3
                CellJalvevioScadenze.Alignment.Vertical = Alignment.Middle
                TextJalvevioScadenze = CellJalvevioScadenze.AddText
                TextJalvevioScadenze.Alignment.Horizontal = Alignment.Right
                TextJalvevioScadenze.Style = StileH5Center
                ' The grand total is the invoice total plus the tax sum from the VAT loop minus
                ' the withholding. Example: a total of 1000, tax of 220 and withholding of 200
                ' give 1020.00. The sum is turned into text and parsed back with the current
                ' culture before formatting.
                TextJalvevioScadenze.AddContent(TestataFattura.Valuta & " " & (Decimal.Parse(CStr(TestataFattura.Totale + TotaleImponibile - TestataFattura.TotRitenuta)).ToString("N2")))
            Else
                'Cella vuota
                CellScadenze = RowFooter.AddCell
                ' Without a key, two empty cells of widths 10 and 15 replace the totals cell so
                ' the row still adds up to 100; only the second cell draws the right border.
                CellScadenze.Width = New Siberix.Report.RelativeWidth(10)
                CellScadenze.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Paddings.Vertical = 3
                CellScadenze.Paddings.Horizontal = 3
                CellScadenze.Alignment.Vertical = Alignment.Middle
                TextJalvevioScadenze = CellScadenze.AddText
                TextJalvevioScadenze.Alignment.Horizontal = Alignment.Right
                TextJalvevioScadenze.Style = StileH4Center
                TextJalvevioScadenze.AddContent(" ")

                CellScadenze = RowFooter.AddCell
                CellScadenze.Width = New Siberix.Report.RelativeWidth(15)
                CellScadenze.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
                CellScadenze.Paddings.Vertical = 3
                CellScadenze.Paddings.Horizontal = 3
                CellScadenze.Alignment.Vertical = Alignment.Middle
                TextJalvevioScadenze = CellScadenze.AddText
                TextJalvevioScadenze.Alignment.Horizontal = Alignment.Center
                TextJalvevioScadenze.Style = StileH5Center
                TextJalvevioScadenze.AddContent(" ")
            End If


            ' The second footer row spans the full width. It draws no top border of its own
            ' because the first row's cells already draw their bottom borders.
            RowFooter = Table.AddRow
            Dim CellNoty As ICell = RowFooter.AddCell
            CellNoty.Width = New Siberix.Report.RelativeWidth(100)
            CellNoty.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            CellNoty.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            CellNoty.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            CellNoty.Paddings.Vertical = 3
            CellNoty.Paddings.Horizontal = 3
            CellNoty.Alignment.Vertical = Alignment.Middle
            TextJalvevioScadenze = CellNoty.AddText
            TextJalvevioScadenze.Alignment.Horizontal = Alignment.Left
            TextJalvevioScadenze.Style = StilePiccolo
            ' When the invoice names a bank, the IBAN and bank name are read from an_aziende_bank
            ' by CODICEBANCA, filtered on the current company through CODICEAZIENDA. This lookup
            ' goes through Login.DBString rather than the DBData connection.
            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then
                Dim ArrayFiltri As New Collections.Specialized.StringCollection
                ArrayFiltri.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                ' A line break comes before the IBAN line, but only in this branch.
                TextJalvevioScadenze.AddContent(Environment.NewLine)
                TextJalvevioScadenze.AddContent("IBAN : " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "IBAN", False, ArrayFiltri, "") & "").ToString)
                ' The bank name follows on the same line after a run of spaces; & "" turns a
                ' missing value into empty text.
                TextJalvevioScadenze.AddContent("               BANCA: " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", False, ArrayFiltri, "") & "").ToString)
            Else
                ' When the invoice names no bank, a fixed IBAN and bank text is printed instead.
                TextJalvevioScadenze.AddContent("IBAN : IT00X0000000000000000000000    BANCA : BANCA ESEMPIO FILIALE CENTRO")
            End If

        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown, so the caller
            ' receives no signal that the footer may be incomplete.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
