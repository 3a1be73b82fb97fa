' Adds two pieces to a PDF invoice table built with Siberix Report. The first sets the main
' table's divider to a fixed-height block holding a centred "continues on next page" notice. The
' second looks up the bill-of-materials children of one invoice line's product and appends them as
' rows under that line. These rows have a title row, then one row per child, using a seven-column
' grid whose relative widths sum to 100. Both methods log and swallow any exception, so a failure
' leaves whatever rows were already added in the table.
Imports System.Data.Odbc
Imports PWKernel.FunzioniFattureVendita
Imports Siberix.Report
Imports TelnoVan
Imports PWKernel
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Graphics


Partial Public Class StampaFattura

#Region "Funzioni"
    Private Sub DorvaVia_GeneraDocumentoPDF_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As TestataFatturaVendita)
        Try
            ' Arial 8 black, used only for the divider notice.
            Dim Style As New Text.Style(New Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Divider As Table.IDivider = TablePrincipale.Divider
            ' The divider block is 20 units high whatever its content.
            Divider.Height = New FixedHeight(20.0)
            Divider.Inner = True

            ' The divider holds one cell with a nested table of one row and no spacing or padding.
            ' The single inner cell therefore spans the full width.
            Dim cella As Table.ICell = Divider.AddCell()
            Dim TableInner As Table.ITable = cella.AddTable()
            TableInner.Spacings.All = 0
            TableInner.Paddings.All = 0
            Dim Row As Table.IRow = TableInner.AddRow

            cella = Row.AddCell
            ' Only a top border is drawn, giving a single rule above the notice text.
            cella.Borders.Top = New Border(Siberix.Graphics.Pens.Black)
            cella.Alignment.Vertical = 5
            Dim Text As Text.IText = cella.AddText()
            Text.Style = Style
            Text.Alignment = TextAlignment.Center
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch ex As Exception
            ' The error is logged with the current user and not rethrown, so the caller continues
            ' with the divider left as far as it got.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Aggiunge le righe in base ai dati della "Distinta Base Figlio"
    ''' </summary>
    Private Sub DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            ' A single bold 7-point style is shared by the title row and every child row.
            Dim Style As New Text.Style(New Font("Arial", 7, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim newRow As Table.IRow
            Dim newCell As Table.ICell
            Dim txt As Text.IText

            Dim Funzioni As New PWKernel.FunzioniProdotti(Login)
            Dim FunzioniDistinta As New PWKernel.FunzioniDistintaBase(Login)
            ' If this list is empty, the method adds no rows at all: neither the title nor any
            ' child rows.
            Dim ElencoFigliDistinta As ArrayList = FunzioniDistinta.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1, False)

            '--------[RIGA DI TITOLO]-------'
            If ElencoFigliDistinta.Count > 0 Then
                ' The title row has the same seven cell widths as the child rows (50, 5, 10, 10,
                ' 10, 10, 5). Only its first cell has text, a localized label.
                newRow = Table.AddRow
                newCell = newRow.AddCell
                newCell.Width = New RelativeWidth(50)
                ' The left border appears only on the first cell, and every cell has a right
                ' border. Together these close the row as a boxed grid.
                newCell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Paddings.Vertical = 3
                newCell.Paddings.Right = 3
                newCell.Paddings.Left = 8
                newCell.Alignment.Vertical = 5
                txt = newCell.AddText()
                txt.Alignment.Horizontal = 0
                txt.Style = Style
                txt.AddContent(Language("compostoda"))

                ' The six remaining cells are empty but bordered, so the vertical lines continue
                ' through the title row.
                newCell = newRow.AddCell
                newCell.Paddings.Vertical = 3
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Width = New RelativeWidth(5)

                newCell = newRow.AddCell
                newCell.Paddings.Vertical = 3
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Width = New RelativeWidth(10)

                newCell = newRow.AddCell
                newCell.Paddings.Vertical = 3
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Width = New RelativeWidth(10)

                newCell = newRow.AddCell
                newCell.Paddings.Vertical = 3
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Width = New RelativeWidth(10)

                newCell = newRow.AddCell
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Paddings.Vertical = 3
                newCell.Width = New RelativeWidth(10)

                newCell = newRow.AddCell
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Paddings.Vertical = 3
                newCell.Width = New RelativeWidth(5)
            End If


            '-----[RIGHE DI CORPO DESCRITTIVE PER I FIGLI DELLA DISTINTA DEL PRODOTTO]-----'
            For Each Child As PWKernel.FunzioniDistintaBase.DistintaBase In ElencoFigliDistinta
                Dim Descrizione As String = ""
                ' Each child costs one product lookup to get its description and unit of measure.
                Dim CurrentProdotto As PWKernel.FunzioniProdotti.Prodotto = Funzioni.PrelevaProdotto(DBData, Child.Codice, True, True)
                Descrizione = CurrentProdotto.Descrizione

                ' One row is added per child, in the order the children were returned.
                newRow = Table.AddRow
                newCell = newRow.AddCell
                newCell.Width = New RelativeWidth(50)

                newCell.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)

                newCell.Paddings.Vertical = 3
                newCell.Paddings.Right = 3
                newCell.Paddings.Left = 8
                newCell.Alignment.Vertical = 5
                txt = newCell.AddText()
                txt.Alignment.Horizontal = 0
                txt.Style = Style
                ' The first column shows the child code and its description joined by " - ".
                txt.AddContent(Child.Codice.ToString & " - " & Descrizione)

                newCell = newRow.AddCell
                newCell.Paddings.Vertical = 3
                newCell.Paddings.Horizontal = 3
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Width = New RelativeWidth(5)
                txt = newCell.AddText()
                txt.Alignment.Horizontal = 2
                txt.Style = Style
                txt.AddContent(CurrentProdotto.UnitaMisura)

                newCell = newRow.AddCell
                newCell.Paddings.Vertical = 3
                newCell.Paddings.Horizontal = 3
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Width = New RelativeWidth(10)
                txt = newCell.AddText()
                txt.Alignment.Horizontal = 2
                txt.Style = Style
                ' The child quantity is its coefficient times the invoice line quantity, shown
                ' with two decimals. For example, coefficient 2.5 and line quantity 4 give 10,
                ' printed as 10.00 (separators follow the current culture).
                txt.AddContent(Decimal.Parse(Child.Coefficiente * RigaFattura.Quantita).ToString("N2"))

                ' The last four cells carry no values for components. They only keep the borders
                ' aligned.
                newCell = newRow.AddCell
                newCell.Paddings.Vertical = 3
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Width = New RelativeWidth(10)

                newCell = newRow.AddCell
                newCell.Paddings.Vertical = 3
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Width = New RelativeWidth(10)

                newCell = newRow.AddCell
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Paddings.Vertical = 3
                newCell.Width = New RelativeWidth(10)

                newCell = newRow.AddCell
                newCell.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
                newCell.Paddings.Vertical = 3
                newCell.Width = New RelativeWidth(5)

            Next

        Catch ex As Exception
            ' Any exception, including one from a single child's lookup, ends the loop. Rows
            ' already added stay in the table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region


End Class
