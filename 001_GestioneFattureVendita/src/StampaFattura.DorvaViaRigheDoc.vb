' Builds the line-items block of a sales invoice PDF with the Siberix report library. The entry
' method adds a single row to the outer table and puts a nested table in its only cell, so the
' whole block sits in one outer row. It then fills the nested table in a fixed order: the
' repeating column header, the item rows from the data method (which gets the ODBC connection,
' invoice header and tax base table), a divider, and an empty bordered closing row. Header and
' closing row use the same seven relative widths (50/5/10/10/10/10/5, totalling 100), so their
' column borders line up. Both methods log any error with the current user and rethrow.
Imports PWKernel.FunzioniFattureVendita
Imports TelnoVan.TelnoVan
Imports Siberix.Report.Table
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Graphics
Imports Siberix.Report.Util
Imports Siberix.Report.Portable.Util
Imports Siberix.Report.Portable
Imports System.Collections.Generic
Imports System.Drawing.Imaging

Partial Public Class StampaFattura

#Region "CODICE RELATIVO A TABELLONE PRINCIPALE"
    ''' <summary>
    ''' DBData and ListaImponibili are only passed on to the data method; this method neither reads
    ''' nor changes them, so any changes to the tax base table come from that call.
    ''' </summary>
    Private Sub DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal TablePrincipale As ITable, ByVal TestataFattura As TestataFatturaVendita, ByRef ListaImponibili As Hashtable)
        Try
            'Creazione Riga della Tabella
            Dim CurrentRow As IRow = TablePrincipale.AddRow
            'Creazione Cella
            Dim CurrentCell As ICell = CurrentRow.AddCell()
            ' Every later call writes into this nested table rather than into TablePrincipale. The
            ' header, data, divider and closing rows therefore share one set of columns and one
            ' top border.
            Dim TableInterna As ITable = CurrentCell.AddTable()
            TableInterna.Spacings.Vertical = 3 'Default 5 per riga. Lo abbasso a 3

            '******************************************
            '*  Lunghezza righe successive MM
            '*  01 = 50
            '*  02 = 05
            '*  03 = 10
            '*  04 = 10
            '*  05 = 10
            '*  06 = 10
            '*  07 = 05
            '******************************************
            TableInterna.Borders.Top = New Siberix.Report.Border(Pens.Black)


            'CARICO LA RIGA DI HEADER

            DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(TableInterna)

            'RIGA DI DETTAGLIO "DATI"
            DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, TableInterna, TestataFattura, ListaImponibili)


            'DIVIDER
            DorvaVia_GeneraDocumentoPDF_Divider(TableInterna, TestataFattura)

            ' The closing row has seven empty cells with the header's widths and borders. It
            ' carries the column lines down below the last item and closes the block with a bottom
            ' border.
            CurrentRow = TableInterna.AddRow()
            CurrentCell = CurrentRow.AddCell()

            ' Relative widths are shares of the row's total. The seven values sum to 100, so this
            ' first column takes half the width and each 10 column takes a tenth.
            CurrentCell.Width = New Siberix.Report.RelativeWidth(50)
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            ' Only the leftmost cell draws a left border. Every other cell draws only its right
            ' edge, so two borders never meet on a shared edge.
            CurrentCell.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ' The stretcher is the only content of the closing row. It lets the row grow into the
            ' free vertical space while its Clearance of 70 keeps that much room unused. This
            ' stops the empty columns from stopping right after the last item.
            Dim CurrentGroup As Siberix.Report.IGroup = CurrentCell.AddGroup()
            Dim CurrentStretcher As IStretcher = CurrentGroup.AddStretcher()
            CurrentStretcher.Clearance = 70

            ' Cells two to seven match the header widths 5, 10, 10, 10, 10 and 5 in the same
            ' order. A changed width here must also change in the header, or the vertical lines
            ' will not line up.
            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(5)

            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(10)

            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(10)


            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(10)

            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Width = New Siberix.Report.RelativeWidth(10)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)


            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Width = New Siberix.Report.RelativeWidth(5)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)

        Catch ex As Exception
            ' The exception is logged for the current user and then rethrown, so the caller does
            ' not carry on with a partly built table.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the same exception with its original stack trace after
            ' logging.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The labels go into the table's Header rather than into an ordinary row. With Repeat set,
    ''' Siberix draws them again at the top of each page when the item rows run onto more than one
    ''' page.
    ''' </summary>
    Private Sub DorvaVia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As ITable)
        Try
            ' One bold 8-point Arial style and one background brush are built once here. All seven
            ' header cells share them, so they all look the same.
            Dim styleInteintResa As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim backgroundBrush As New SolidColorBrush(New Color(170, 221, 187))
            Dim CurrentHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
            CurrentHeader.Repeat = True
            'Creazione Cella
            Dim CurrentCell As ICell = CurrentHeader.AddCell()
            ' The header holds a single cell containing its own inner table. The seven column
            ' cells below live in that inner table's one row.
            Dim TableInterna As ITable = CurrentCell.AddTable()

            '***********************************************************************************
            '*  MARGINI INTERNI 
            '***********************************************************************************
            TableInterna.Spacings.All = 0

            ' Because the inner table's spacing is zero, the padding of 3 on each cell is the only
            ' gap between text and borders.
            Dim CurrentRow As IRow = TableInterna.AddRow
            ' Only this first column is left-aligned. The other six are right-aligned, matching
            ' the numbers printed under them.
            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Background.Brush = backgroundBrush
            CurrentCell.Width = New Siberix.Report.RelativeWidth(50)
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Paddings.Vertical = 3
            CurrentCell.Paddings.Horizontal = 3
            CurrentCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim CellText1 As IText = CurrentCell.AddText()
            CellText1.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText1.Style = styleInteintResa
            ' Column titles are looked up by key through Language, so they follow the current
            ' language. The unit-of-measure title below is a literal and stays the same in every
            ' language.
            CellText1.AddContent(Language("jalvevio_articolo"))
            '**** NUOVO ****
            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Background.Brush = backgroundBrush
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ' This width and the others in this row must match the closing row built by the
            ' caller, or the columns will not line up.
            CurrentCell.Width = New Siberix.Report.RelativeWidth(5)
            CurrentCell.Paddings.Vertical = 3
            CurrentCell.Paddings.Horizontal = 3
            CurrentCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellText1 = CurrentCell.AddText()
            CellText1.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText1.Style = styleInteintResa
            CellText1.AddContent("um")

            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Background.Brush = backgroundBrush
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(10)
            CurrentCell.Paddings.Vertical = 3
            CurrentCell.Paddings.Horizontal = 3
            CurrentCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellText1 = CurrentCell.AddText()
            CellText1.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText1.Style = styleInteintResa
            CellText1.AddContent(Language("jalvevio_quantordine"))

            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Background.Brush = backgroundBrush
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(10)
            CurrentCell.Paddings.Vertical = 3
            CurrentCell.Paddings.Horizontal = 3
            CurrentCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellText1 = CurrentCell.AddText()
            CellText1.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText1.Style = styleInteintResa
            CellText1.AddContent(Language("jalvevio_prezzo"))

            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Background.Brush = backgroundBrush
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(10)
            CurrentCell.Paddings.Vertical = 3
            CurrentCell.Paddings.Horizontal = 3
            CurrentCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellText1 = CurrentCell.AddText()
            CellText1.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText1.Style = styleInteintResa
            CellText1.AddContent(Language("jalvevio_sconti"))

            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Background.Brush = backgroundBrush
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(10)
            CurrentCell.Paddings.Vertical = 3
            CurrentCell.Paddings.Horizontal = 3
            CurrentCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellText1 = CurrentCell.AddText()
            CellText1.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText1.Style = styleInteintResa
            CellText1.AddContent(Language("jalvevio_importonetto"))

            CurrentCell = CurrentRow.AddCell()
            CurrentCell.Background.Brush = backgroundBrush
            CurrentCell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CurrentCell.Width = New Siberix.Report.RelativeWidth(5)
            CurrentCell.Paddings.Vertical = 3
            CurrentCell.Paddings.Horizontal = 3
            CurrentCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellText1 = CurrentCell.AddText()
            CellText1.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText1.Style = styleInteintResa
            CellText1.AddContent(Language("jalvevio_iva"))

            ' Repeat is set again after the cells are added. It already holds True from the start
            ' of the method, so the header still repeats on every page.
            CurrentHeader.Repeat = True
        Catch ex As Exception
            ' As in the caller, the error is logged and then rethrown, so a partly built header
            ' does not end up in the document.
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrowing lets the caller's handler log the same exception again and stop building
            ' the document.
            Throw
        End Try
    End Sub


#End Region

End Class
