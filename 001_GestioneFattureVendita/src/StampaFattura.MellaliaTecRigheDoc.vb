' Builds the line-items block of an invoice PDF with the Siberix report library. The row-block
' method adds one row to the caller's main table and nests a bordered lines table inside it. It
' then fills that table in this order: a repeating column header, the invoice lines, a divider,
' and a final empty row. The empty row's bordered cells reuse the header's relative widths (50, 5,
' 10, 10, 10, 10, 5), so the column lines carry on below the last item. Both methods catch every
' exception and only log it with the current user, so a failure leaves whatever was already added
' in the table and the caller carries on.
Imports System.Data.Odbc
Imports Siberix.Report.Text
Imports Siberix.Report.Text.Style
Imports Siberix.Report
Imports Siberix.Report.Table
Imports Siberix.Graphics
Imports Siberix.Report.Formats.Pdf
Imports Siberix.Report.Sections

Partial Public Class StampaFattura
#Region "Stampa Fattura MELLALIA TEC"
    ''' <summary>
    ''' Rows are appended in call order, so data rows always come before the divider and the closing
    ''' notes row. ListaImponibili is handed by reference to the data step, so whatever that step
    ''' stores in it stays visible to this method's caller.
    ''' </summary>
    Private Sub MellaliaTec_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As OdbcConnection,
                                                TablePrincipale As ITable,
                                                TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita,
                                                ByRef ListaImponibili As Hashtable,
                                                Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim Row As IRow
            Dim Cell As ICell

            Dim Color As Color
            Dim SolidColorBrush As SolidColorBrush

            ' The lines block lives in a single cell of a new main-table row. Its spacing and
            ' borders therefore apply only to the nested table, not to the outer layout.
            Row = TablePrincipale.AddRow()
            Cell = Row.AddCell()
            Dim TableRighe As Siberix.Report.Table.ITable
            TableRighe = Cell.AddTable()
            ' Adds 3 units of vertical spacing between the nested rows, and a black top line that
            ' closes the block above the header.
            TableRighe.Spacings.Vertical = 3
            TableRighe.Borders.Top = New Border(Pens.Black)
            ' The header is set on the table's Header object rather than appended as a row, so it
            ' is not part of the row order that the later calls build.
            MellaliaTec_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(TableRighe)
            MellaliaTec_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, TableRighe, TestataFattura, ListaImponibili)

            ' The divider comes after all item rows and before the closing row, so it sits between
            ' the last item and the empty column area.
            MellaliaTec_GeneraDocumentoPDF_Divider(DBData, TableRighe, TestataFattura, Intestatario)

            ' The closing row has seven cells whose widths sum to 100, the same as the header's:
            ' 50+5+10+10+10+10+5. Each vertical border here lines up with a header column, and
            ' changing one width without the other breaks the alignment.
            Dim RowNote As IRow
            Dim CellNote As Siberix.Report.Table.ICell
            RowNote = TableRighe.AddRow
            CellNote = RowNote.AddCell()
            CellNote.Width = New Siberix.Report.RelativeWidth(50)
            CellNote.Borders.Right = New Border(Pens.Black)
            CellNote.Borders.Left = New Border(Pens.Black)
            CellNote.Borders.Bottom = New Border(Pens.Black)

            Dim GroupNote As Siberix.Report.IGroup

            ' The group has relative height 100 and holds a stretcher, which lets this otherwise
            ' empty row grow into the leftover vertical space so the column borders extend
            ' downward.
            GroupNote = CellNote.AddGroup()
            GroupNote.Height = New RelativeHeight(100)
            Dim Stretcher As Siberix.Report.IStretcher
            Stretcher = GroupNote.AddStretcher()

            ' Only the first cell draws a left border. Every other cell draws just its right and
            ' bottom edges, so two neighbouring cells share one line instead of doubling it.
            CellNote = RowNote.AddCell()
            CellNote.Borders.Right = New Border(Pens.Black)
            CellNote.Borders.Bottom = New Border(Pens.Black)
            CellNote.Width = New Siberix.Report.RelativeWidth(5)

            CellNote = RowNote.AddCell()
            CellNote.Borders.Right = New Border(Pens.Black)
            CellNote.Borders.Bottom = New Border(Pens.Black)
            CellNote.Width = New Siberix.Report.RelativeWidth(10)

            CellNote = RowNote.AddCell()
            CellNote.Borders.Right = New Border(Pens.Black)
            CellNote.Borders.Bottom = New Border(Pens.Black)
            CellNote.Width = New Siberix.Report.RelativeWidth(10)

            CellNote = RowNote.AddCell()
            CellNote.Borders.Right = New Border(Pens.Black)
            CellNote.Borders.Bottom = New Border(Pens.Black)
            CellNote.Width = New Siberix.Report.RelativeWidth(10)

            CellNote = RowNote.AddCell()
            CellNote.Width = New Siberix.Report.RelativeWidth(10)
            CellNote.Borders.Bottom = New Border(Pens.Black)
            CellNote.Borders.Right = New Border(Pens.Black)

            CellNote = RowNote.AddCell()
            CellNote.Width = New Siberix.Report.RelativeWidth(5)
            CellNote.Borders.Bottom = New Border(Pens.Black)
            CellNote.Borders.Right = New Border(Pens.Black)
        Catch ex As Exception
            ' The exception is logged and swallowed. The caller gets no signal and goes on
            ' building the document with a partly filled lines table.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' The parameter named TablePrincipale here is the nested lines table passed from the row-block
    ''' method, not the outer main table.
    ''' </summary>
    Private Sub MellaliaTec_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As ITable)
        Try
            Dim Row As IRow
            Dim Cell As ICell
            Dim Text As IText
            Dim Style As Style
            Dim Color As Color
            Dim SolidColorBrush As SolidColorBrush

            ' One bold 8-point Arial style and one solid fill brush are shared by all seven header
            ' cells, so a change here restyles the whole header row.
            Style = New Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)

            Color = New Color(255, 205, 100)
            SolidColorBrush = New SolidColorBrush(Color)

            Dim Header As Siberix.Report.Table.IHeader
            Header = TablePrincipale.Header
            ' Repeat makes the header print again at the top of each page when the lines table
            ' breaks across pages.
            Header.Repeat = True
            Cell = Header.AddCell
            Dim rowHeader As Siberix.Report.Table.IRow
            Dim ColumHeader As Siberix.Report.Table.ICell
            Dim TableHeader As Siberix.Report.Table.ITable
            ' The labels go in a nested table with zero spacing inside the single header cell, so
            ' the seven cells sit edge to edge and their borders meet.
            TableHeader = Cell.AddTable
            TableHeader.Spacings.All = 0
            rowHeader = TableHeader.AddRow()

            ' The item column is the widest (50) and the only one with a left border and
            ' left-aligned text. Every later column is centred and draws only right and bottom
            ' borders.
            ColumHeader = rowHeader.AddCell()
            ColumHeader.Background.Brush = SolidColorBrush
            ColumHeader.Width = New Siberix.Report.RelativeWidth(50)
            ColumHeader.Borders.Right = New Border(Pens.Black)
            ColumHeader.Borders.Left = New Border(Pens.Black)
            ColumHeader.Borders.Bottom = New Border(Pens.Black)

            ColumHeader.Paddings.Vertical = 3
            ColumHeader.Paddings.Horizontal = 3
            ColumHeader.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Text = ColumHeader.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = Style
            Text.AddContent("articolo / item")
            ' The unit column is 5 wide, matching the second cell of the closing row.
            ColumHeader = rowHeader.AddCell
            ColumHeader.Background.Brush = SolidColorBrush
            ColumHeader.Borders.Right = New Border(Pens.Black)
            ColumHeader.Borders.Bottom = New Border(Pens.Black)
            ColumHeader.Width = New Siberix.Report.RelativeWidth(5)
            ColumHeader.Paddings.Vertical = 3
            ColumHeader.Paddings.Horizontal = 3

            ColumHeader.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Text = ColumHeader.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Centre
            Text.Style = Style
            Text.AddContent("UM")

            ColumHeader = rowHeader.AddCell
            ColumHeader.Background.Brush = SolidColorBrush
            ColumHeader.Borders.Right = New Border(Pens.Black)
            ColumHeader.Borders.Bottom = New Border(Pens.Black)
            ColumHeader.Width = New Siberix.Report.RelativeWidth(10)
            ColumHeader.Paddings.Vertical = 3
            ColumHeader.Paddings.Horizontal = 3

            ColumHeader.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Text = ColumHeader.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Centre
            Text.Style = Style
            Text.AddContent("Qt")

            ColumHeader = rowHeader.AddCell
            ColumHeader.Background.Brush = SolidColorBrush
            ColumHeader.Borders.Right = New Border(Pens.Black)
            ColumHeader.Borders.Bottom = New Border(Pens.Black)
            ColumHeader.Width = New Siberix.Report.RelativeWidth(10)
            ColumHeader.Paddings.Vertical = 3
            ColumHeader.Paddings.Horizontal = 3

            ColumHeader.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Text = ColumHeader.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Centre
            Text.Style = Style
            Text.AddContent("prezzo/price")

            ColumHeader = rowHeader.AddCell
            ColumHeader.Background.Brush = SolidColorBrush
            ColumHeader.Borders.Right = New Border(Pens.Black)
            ColumHeader.Borders.Bottom = New Border(Pens.Black)
            ColumHeader.Width = New Siberix.Report.RelativeWidth(10)
            ColumHeader.Paddings.Vertical = 3
            ColumHeader.Paddings.Horizontal = 3

            ColumHeader.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Text = ColumHeader.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Centre
            Text.Style = Style
            Text.AddContent("sconti")

            ColumHeader = rowHeader.AddCell
            ColumHeader.Background.Brush = SolidColorBrush
            ColumHeader.Borders.Bottom = New Border(Pens.Black)
            ColumHeader.Borders.Right = New Border(Pens.Black)
            ColumHeader.Width = New Siberix.Report.RelativeWidth(10)
            ColumHeader.Paddings.Vertical = 3
            ColumHeader.Paddings.Horizontal = 3

            ColumHeader.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Text = ColumHeader.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Centre
            Text.Style = Style
            Text.AddContent("importo netto/total")

            ' The VAT column is 5 wide and is the last of the seven, bringing the total width to
            ' 100.
            ColumHeader = rowHeader.AddCell
            ColumHeader.Background.Brush = SolidColorBrush
            ColumHeader.Borders.Bottom = New Border(Pens.Black)
            ColumHeader.Borders.Right = New Border(Pens.Black)
            ColumHeader.Width = New Siberix.Report.RelativeWidth(5)
            ColumHeader.Paddings.Vertical = 3
            ColumHeader.Paddings.Horizontal = 3

            ColumHeader.Alignment.Vertical = Siberix.Report.Alignment.VerticalMiddle
            Text = ColumHeader.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Centre
            Text.Style = Style
            Text.AddContent("iva")

            Header.Repeat = True

        Catch ex As Exception
            ' The failure is logged only, so a partly built header may still be rendered while row
            ' building continues in the caller.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
#End Region
End Class
