' Builds parts of a sales-invoice PDF table with the Siberix report library. It adds the component
' rows that break an invoice line down by its bill of materials, a page divider that says the
' invoice continues, and the closing footer. The divider method builds a nested table and calls
' the footer method on it with a blank invoice header, so the same footer code fills both the
' divider and the end of the invoice. The footer method always calls the totals method before
' adding its own rows. Each method catches any exception and logs it with the current user, so a
' failure leaves a partly built table instead of stopping the document.
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports PWKernel.FunzioniCondivise
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniFattureVendita
Imports Siberix.Report
Imports Siberix.Graphics

Partial Public Class StampaFattura

    ''' <summary>
    ''' Reads the dt_fatven_rows_dis rows whose CHIAVERIGA equals the invoice line key, then writes
    ''' one header row and one row per component into Table. Each component row shows "code -
    ''' description", the unit of measure and the quantity needed for the invoiced amount. The other
    ''' cells stay empty but keep their borders so the grid continues.
    ''' </summary>
    Private Sub EvneLin_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal RigaFattura As RigaFattura)
        Try
            Dim StyleDescrizionePiccolo As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim sSQL As String
            sSQL = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA='" & RigaFattura.Chiave & "'"

            Dim oCmd As New OdbcDataAdapter(sSQL, DBData)
            Dim ODT As New DataTable
            oCmd.Fill(ODT)

            ' 5.06.0
            If ODT.Rows.Count > 0 Then
                Dim RowDT As Table.IRow
                Dim CellDT As Table.ICell
                Dim TextDT As Siberix.Report.Text.IText

                ' The "compostoda" header row is added only when components exist, so an invoice
                ' line without a bill of materials adds no rows at all.
                RowDT = Table.AddRow()

                CellDT = RowDT.AddCell()
                ' The seven relative widths 50+5+10+10+10+10+5 add up to 100, and the component
                ' rows below repeat them so the columns line up. Only the first cell has a left
                ' border and every cell has a right border, which draws the vertical rules of the
                ' grid.
                CellDT.Width = New Siberix.Report.RelativeWidth(50)
                CellDT.Borders.Left = New Border(Pens.Black)
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Paddings.Vertical = 3
                CellDT.Paddings.Horizontal = 3
                CellDT.Alignment.Vertical = Alignment.Stretch
                TextDT = CellDT.AddText()
                TextDT.Alignment.Horizontal = Alignment.Lower
                TextDT.Style = StyleDescrizionePiccolo
                TextDT.AddContent(Language("compostoda"))

                CellDT = RowDT.AddCell()
                CellDT.Paddings.Vertical = 3
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Width = New Siberix.Report.RelativeWidth(5)

                CellDT = RowDT.AddCell()
                CellDT.Paddings.Vertical = 3
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Width = New Siberix.Report.RelativeWidth(10)

                CellDT = RowDT.AddCell()
                CellDT.Paddings.Vertical = 3
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Width = New Siberix.Report.RelativeWidth(10)

                CellDT = RowDT.AddCell()
                CellDT.Paddings.Vertical = 3
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Width = New Siberix.Report.RelativeWidth(10)

                CellDT = RowDT.AddCell()
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Paddings.Vertical = 3
                CellDT.Width = New Siberix.Report.RelativeWidth(10)

                CellDT = RowDT.AddCell()
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Paddings.Vertical = 3
                CellDT.Width = New Siberix.Report.RelativeWidth(5)

            End If

            For Each RigaDT As DataRow In ODT.Rows
                Dim DescrizioneProdotto As String = ""
                Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto
                ' Every component row triggers its own product lookup on the same connection, one
                ' query per component.
                Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaDT("PRODOTTO"), True, True)

                ' Takes the first description, in list order, whose language matches the login
                ' language ignoring case and whose type is Estesa or Normale, whichever comes
                ' first. If none matches, DescrizioneProdotto stays "" and the cell shows only
                ' "code - ".
                For Each DescProdInLingua As DescrizioneProdotto In Prodotto.DescrizioniInLingua
                    If DescProdInLingua.Lingua.ToLower = Login.Lingua.ToLower AndAlso (DescProdInLingua.TipoDescrizione = TipoDesc.Estesa OrElse DescProdInLingua.TipoDescrizione = TipoDesc.Normale) Then
                        DescrizioneProdotto = DescProdInLingua.Valore
                        Exit For
                    End If
                Next

                ' SCRIVO LA RIGA
                Dim RowDT As Table.IRow
                Dim CellDT As Table.ICell
                Dim TextDT As Siberix.Report.Text.IText

                RowDT = Table.AddRow()

                CellDT = RowDT.AddCell()
                CellDT.Width = New Siberix.Report.RelativeWidth(50)
                CellDT.Borders.Left = New Border(Pens.Black)
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Paddings.Vertical = 3
                CellDT.Paddings.Horizontal = 3
                CellDT.Alignment.Vertical = Alignment.Stretch
                TextDT = CellDT.AddText()
                TextDT.Alignment.Horizontal = Alignment.Lower
                TextDT.Style = StyleDescrizionePiccolo
                TextDT.AddContent(RigaDT("PRODOTTO").ToString() & " - " & DescrizioneProdotto)

                CellDT = RowDT.AddCell()
                CellDT.Paddings.Vertical = 3
                CellDT.Paddings.Horizontal = 3
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Width = New Siberix.Report.RelativeWidth(5)
                TextDT = CellDT.AddText()
                TextDT.Alignment.Horizontal = Alignment.Upper
                TextDT.Style = StyleDescrizionePiccolo
                TextDT.AddContent(Prodotto.UnitaMisura)

                CellDT = RowDT.AddCell()
                CellDT.Paddings.Vertical = 3
                CellDT.Paddings.Horizontal = 3
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Width = New Siberix.Report.RelativeWidth(10)
                TextDT = CellDT.AddText()
                TextDT.Alignment.Horizontal = Alignment.Upper
                TextDT.Style = StyleDescrizionePiccolo
                ' The component quantity is the per-unit coefficient times the invoiced quantity,
                ' shown with two decimals. For example, a coefficient of 2.5 on an invoice line of
                ' 4 gives 10 and prints as 10.00, with the decimal separator of the current
                ' culture.
                TextDT.AddContent(Decimal.Parse((RigaDT("COEFFICIENTE") * RigaFattura.Quantita)).ToString("N2"))

                ' The last four cells carry no text. They only keep the right borders and the
                ' widths so that the columns stay aligned with the invoice line above.
                CellDT = RowDT.AddCell()
                CellDT.Paddings.Vertical = 3
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Width = New Siberix.Report.RelativeWidth(10)

                CellDT = RowDT.AddCell()
                CellDT.Paddings.Vertical = 3
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Width = New Siberix.Report.RelativeWidth(10)

                CellDT = RowDT.AddCell()
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Paddings.Vertical = 3
                CellDT.Width = New Siberix.Report.RelativeWidth(10)

                CellDT = RowDT.AddCell()
                CellDT.Borders.Right = New Border(Pens.Black)
                CellDT.Paddings.Vertical = 3
                CellDT.Width = New Siberix.Report.RelativeWidth(5)
            Next

        Catch ex As Exception
            ' A failure is logged and swallowed, so rows added before the error stay in the table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the main table's Divider to a fixed height of 70 and puts a nested table with no
    ''' spacing or padding inside it. That table holds a top-bordered, centered "continues on next
    ''' page" line, followed by the footer content.
    ''' </summary>
    Private Sub EvneLin_GeneraDocumentoPDF_Divider(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByVal Intestatario As AnagraficaElementi)
        Try
            Dim StyleDescrizionePiccolo As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)

            Dim Divider As Table.IDivider

            Divider = TablePrincipale.Divider
            Divider.Height = New Siberix.Report.FixedHeight(70)
            Divider.Inner = True

            Dim TabellaDividerCell As Table.ICell
            Dim TabellaDivider As Table.ITable

            TabellaDividerCell = Divider.AddCell()
            TabellaDivider = TabellaDividerCell.AddTable()
            TabellaDivider.Spacings.All = 0
            TabellaDivider.Paddings.All = 0

            Dim RowDivider As Table.IRow
            Dim CellDivider As Table.ICell
            RowDivider = TabellaDivider.AddRow()
            CellDivider = RowDivider.AddCell()
            CellDivider.Borders.Top = New Border(Pens.Black)
            CellDivider.Alignment.Vertical = Alignment.Stretch
            With CellDivider.AddText()
                .Style = StyleDescrizionePiccolo
                .Alignment = TextAlignment.Center
                .AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
            End With

            ' The footer receives a new header whose key is set to -1 and Nothing for the taxable
            ' amounts. Only Intestatario comes from the real invoice.
            Dim TestataFatturaVuoto As New TestataFatturaVendita
            TestataFatturaVuoto.Chiave = -1
            ' The footer rows are appended to the divider's nested table, below the "continues"
            ' line, not to the main table.
            EvneLin_GeneraDocumentoPDF_TabellaFooter(DBData, TabellaDivider, TestataFatturaVuoto, Nothing, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills Table in a fixed order. It first adds the totals through the totals method, then a
    ''' bordered annotations box made of two rows, then an unbordered row with the sales conditions.
    ''' Every row is one cell at full relative width 100.
    ''' </summary>
    Private Sub EvneLin_GeneraDocumentoPDF_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As AnagraficaElementi)
        Try
            Dim StyleDescrizionePiccolaGrassetto As New Siberix.Report.Text.Style(New Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim StyleDescrizionePiccola As New Siberix.Report.Text.Style(New Font("Arial", 9), Brushes.Black)
            ' The totals must be added first because rows are appended, so calling this later
            ' would place the totals below the sales conditions.
            EvneLin_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

            ' INSERISCO I BORDI DELLA TABELLA PRINCIPALE

            Dim StyleDescrizione As New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
            Dim StyleDescrizionePiccolissimo As New Siberix.Report.Text.Style(New Font("Arial", 5), Brushes.Black)
            Dim TabelleRigaCell As Table.ICell
            Dim TabelleRigaRow As Table.IRow
            Dim TabelleRigaText As Siberix.Report.Text.IText
            ' The caption row has top and side borders, and the next row has bottom and side
            ' borders. Together they draw one closed box.
            TabelleRigaRow = Table.AddRow
            TabelleRigaCell = TabelleRigaRow.AddCell
            TabelleRigaCell.Width = New Siberix.Report.RelativeWidth(100)
            TabelleRigaCell.Borders.Top = New Border(Pens.Black)
            TabelleRigaCell.Borders.Right = New Border(Pens.Black)
            TabelleRigaCell.Borders.Left = New Border(Pens.Black)
            TabelleRigaCell.Paddings.Vertical = 1
            TabelleRigaCell.Paddings.Horizontal = 3
            TabelleRigaCell.Alignment.Vertical = Alignment.Middle
            TabelleRigaText = TabelleRigaCell.AddText()
            TabelleRigaText.Alignment.Horizontal = Alignment.Lower
            ' The caption uses the 5-point style, smaller than the 8-point style of the box body.
            TabelleRigaText.Style = StyleDescrizionePiccolissimo
            TabelleRigaText.AddContent("ANNOTAZIONI / ANNOTATIONS")

            TabelleRigaRow = Table.AddRow
            TabelleRigaCell = TabelleRigaRow.AddCell
            TabelleRigaCell.Width = New Siberix.Report.RelativeWidth(100)
            TabelleRigaCell.Borders.Bottom = New Border(Pens.Black)
            TabelleRigaCell.Borders.Right = New Border(Pens.Black)
            TabelleRigaCell.Borders.Left = New Border(Pens.Black)
            TabelleRigaCell.Paddings.Vertical = 1
            TabelleRigaCell.Paddings.Horizontal = 3
            TabelleRigaCell.Alignment.Vertical = Alignment.Middle
            TabelleRigaText = TabelleRigaCell.AddText()
            TabelleRigaText.Alignment.Horizontal = Alignment.Lower
            TabelleRigaText.Style = StyleDescrizione
            ' A single space is written so the body row of the box holds a line of text in the
            ' 8-point style.
            TabelleRigaText.AddContent(" ")

            ' This row has no borders, so the sales conditions print outside and below the
            ' annotations box.
            TabelleRigaRow = Table.AddRow
            TabelleRigaCell = TabelleRigaRow.AddCell
            TabelleRigaCell.Width = New Siberix.Report.RelativeWidth(100)
            TabelleRigaCell.Paddings.Vertical = 1
            TabelleRigaCell.Paddings.Horizontal = 3
            TabelleRigaCell.Alignment.Vertical = Alignment.Middle
            TabelleRigaText = TabelleRigaCell.AddText()
            TabelleRigaText.Alignment.Horizontal = Alignment.Lower
            TabelleRigaText.Style = StyleDescrizionePiccolissimo
            TabelleRigaText.AddContent("CONDIZINI DI VENDITA :  La merce viaggia a rischio e pericolo del Committente anche se venduta franco destino. " &
        "Eventuali reclami devono essere fatti intro 8 giorni dal ricevimento della merce.")

        Catch ex As Exception
            ' As elsewhere, the exception is only logged, and rows already added, including the
            ' totals, remain in the table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


End Class
