' Builds the line-item section of a sales invoice PDF with the Siberix report library, inside a
' row of the caller's main table. The main routine nests a table in that row and hands it to the
' header builder first, which sets up a repeating seven-column label row. It then hands the table
' to the line-data and divider routines. Last, it appends a closing row of empty bordered cells.
' The header and closing rows use the same relative widths, 50, 5, 10, 10, 10, 10 and 5, which sum
' to 100. Header failures are only logged, while failures in the main routine are logged and
' rethrown.
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniElementi
Imports System.Data.Odbc
Imports Siberix

Partial Public Class StampaFattura

#Region "Dichiarazioni"
#End Region
#Region "Generazione PDF"
    ''' <summary>
    ''' Adds one row to TablePrincipale and builds the line-item table inside its single cell. Steps
    ''' run in a fixed order: repeating header, invoice lines, divider, then a closing row that
    ''' fills the remaining height. Any exception is logged and then rethrown to the caller.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As System.Collections.Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim RowDoc As Siberix.Report.Table.IRow
            Dim CellPadre As Siberix.Report.Table.ICell
            Dim TablePadre As Siberix.Report.Table.ITable
            ' The section is laid out in its own nested table inside the single cell of the new
            ' row, so its column widths are independent of TablePrincipale's columns.
            RowDoc = TablePrincipale.AddRow
            CellPadre = RowDoc.AddCell
            TablePadre = CellPadre.AddTable
            ' Vertical spacing of 3 separates the rows of the nested table, and the top border
            ' draws one black line above the whole section.
            TablePadre.Spacings.Vertical = 3
            TablePadre.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            'Header riga documento
            Pelsavia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(TablePadre)


            'Dati Riga Documento
            Pelsavia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, TablePadre, TestataFattura, ListaImponibili)
            ' The same nested table goes to the line-data and divider routines, after the header
            ' is configured and before the closing row, so their rows fall between those two.
            Pelsavia_GeneraDocumentoPDF_Divider(DBData, TablePadre, TestataFattura, Intestatario)

            'creo l'ultima riga
            RowDoc = TablePadre.AddRow

            ' Widths run 50, 5, 10, 10, 10, 10, 5 as in the header row, for a total of 100, so
            ' each empty cell below sits under the matching header label.
            CellPadre = RowDoc.AddCell
            CellPadre.Width = New Siberix.Report.RelativeWidth(50)

            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Only this first cell gets a Left border, and every cell gets a Right border, so each
            ' vertical rule is drawn once, matching the header's border pattern.
            CellPadre.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The group with 100% relative height and a stretcher is the only content in the
            ' closing row, and it is what lets the row grow downward.
            Dim GroupPadre As Siberix.Report.IGroup = CellPadre.AddGroup
            GroupPadre.Height = New Siberix.Report.RelativeHeight(100)
            Dim StretcherPadre As Siberix.Report.IStretcher = GroupPadre.AddStretcher


            ' This and the next five cells hold nothing and exist only for their right and bottom
            ' borders, so the column lines and the bottom edge reach the end of the section.
            CellPadre = RowDoc.AddCell
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(5)

            CellPadre = RowDoc.AddCell
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(10)


            CellPadre = RowDoc.AddCell
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(10)

            CellPadre = RowDoc.AddCell
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(10)

            CellPadre = RowDoc.AddCell
            CellPadre.Width = New Siberix.Report.RelativeWidth(10)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            CellPadre = RowDoc.AddCell
            CellPadre.Width = New Siberix.Report.RelativeWidth(5)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

        Catch ex As Exception
            ' Errors are logged for the current user and then rethrown to the caller.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the same exception object with its original stack trace,
            ' rather than a new one.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Fills the Header of the table passed in and reads the reference without reassigning it.
    ''' Unlike the caller, it logs any exception and returns normally, so the document keeps being
    ''' built even if the header is missing or incomplete.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim RowDoc As Siberix.Report.Table.IRow
            Dim CellPadre As Siberix.Report.Table.ICell
            Dim TablePadre As Siberix.Report.Table.ITable

            Dim Text As Siberix.Report.Text.IText
            Dim Style As Siberix.Report.Text.Style
            ' One style, Arial 8 bold in black, is shared by all seven labels.
            Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold),
                   Siberix.Graphics.Brushes.Black)
            ' This one brush is reused as the background of every header cell.
            Dim BrushGrayLine As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(0, 158, 200))

            'impostazione delle celle di intestazione del DettaglioDoc
            Dim HeaderStampa As Siberix.Report.Table.IHeader
            ' With Repeat set, the header row is printed again at the top of each page that the
            ' table spans.
            HeaderStampa = TablePrincipale.Header
            HeaderStampa.Repeat = True

            '+-------+---+----+------+------+------+---+
            '| ART   |UM |Qt. |PREZZO|SCONTI|TOTALE|IVA|
            '+-------+---+----+------+------+------+---+
            CellPadre = HeaderStampa.AddCell
            ' The header holds a single cell with its own table. With spacing 0, the seven label
            ' cells sit edge to edge and their borders touch.
            TablePadre = CellPadre.AddTable
            TablePadre.Spacings.All = 0

            RowDoc = TablePadre.AddRow
            CellPadre = RowDoc.AddCell
            CellPadre.Background.Brush = BrushGrayLine
            ' The article column takes 50 of the 100 relative units, which is half the row width.
            CellPadre.Width = New Siberix.Report.RelativeWidth(50)

            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Each label cell gets 3 units of padding on every side and is vertically centred, so
            ' the labels line up across cells of equal height.
            CellPadre.Paddings.Vertical = 3
            CellPadre.Paddings.Horizontal = 3
            CellPadre.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellPadre.AddText()
            ' Only the article label is aligned to the start edge, while the other six labels are
            ' centred.
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Start
            Text.Style = Style
            Text.AddContent("articolo")
            CellPadre = RowDoc.AddCell
            CellPadre.Background.Brush = BrushGrayLine
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The UM and iva columns get 5 units each and the four numeric columns get 10 units
            ' each, so 50 + 5 + 4×10 + 5 = 100.
            CellPadre.Width = New Siberix.Report.RelativeWidth(5)
            CellPadre.Paddings.Vertical = 3
            CellPadre.Paddings.Horizontal = 3
            CellPadre.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellPadre.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Style
            Text.AddContent("UM")
            CellPadre = RowDoc.AddCell
            CellPadre.Background.Brush = BrushGrayLine
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(10)
            CellPadre.Paddings.Vertical = 3
            CellPadre.Paddings.Horizontal = 3
            CellPadre.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellPadre.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Style
            Text.AddContent("Qt")
            CellPadre = RowDoc.AddCell
            CellPadre.Background.Brush = BrushGrayLine
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(10)
            CellPadre.Paddings.Vertical = 3
            CellPadre.Paddings.Horizontal = 3
            CellPadre.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellPadre.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Style
            Text.AddContent("prezzo")
            CellPadre = RowDoc.AddCell
            CellPadre.Background.Brush = BrushGrayLine
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(10)
            CellPadre.Paddings.Vertical = 3
            CellPadre.Paddings.Horizontal = 3
            CellPadre.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellPadre.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Style
            Text.AddContent("sconti")
            CellPadre = RowDoc.AddCell
            CellPadre.Background.Brush = BrushGrayLine
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(10)
            CellPadre.Paddings.Vertical = 3
            CellPadre.Paddings.Horizontal = 3
            CellPadre.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellPadre.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Style
            Text.AddContent("totale")
            CellPadre = RowDoc.AddCell
            CellPadre.Background.Brush = BrushGrayLine
            CellPadre.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellPadre.Width = New Siberix.Report.RelativeWidth(5)
            CellPadre.Paddings.Vertical = 3
            CellPadre.Paddings.Horizontal = 3
            CellPadre.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellPadre.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Style
            Text.AddContent("iva")


            HeaderStampa.Repeat = True
        Catch ex As Exception
            ' The exception is recorded for the current user and then discarded, so the caller
            ' carries on with the line-data rows.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
End Class
