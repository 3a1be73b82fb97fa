' Builds the line-items section of a sales invoice PDF with the Siberix report library. The main
' routine adds one row and cell to the caller's table and nests an inner table in it. It then
' fills that table in a fixed order: a repeating coloured header, the item rows with their taxable
' amounts, a divider, and a closing row of empty bordered cells. The header and the closing row
' use the same seven column widths (50, 5, 10, 10, 10, 10, 5, summing to 100). Their vertical
' borders therefore line up with the item columns. Both routines catch any exception and log it
' with the current user, so the caller keeps whatever was added before the failure.
Imports PWKernel.FunzioniFattureVendita
Imports Siberix
Imports Siberix.Report

Partial Public Class StampaFattura

#Region "Funzioni di servizio"
#Region "PDF"
#Region "Documento"
#Region "Dati Doc"
#Region "Righe Doc"
    ''' <summary>
    ''' DBData and ListaImponibili are passed unchanged to the data routine, which receives
    ''' ListaImponibili by reference. Only that routine and the divider use the connection; this
    ''' method does no database work itself.
    ''' </summary>
    Private Sub Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByRef ListaImponibili As Hashtable)
        ' The order matters: the header must exist before the rows, and the closing row is added
        ' last so it renders below every item and the divider.
        Try
            'Definisco la riga principale
            Dim Row As Table.IRow = TablePrincipale.AddRow

            'Cella
            Dim Cell As Table.ICell = Row.AddCell

            'Definisco la tabella delle righe
            Dim TableRighe As Table.ITable = Cell.AddTable
            ' Vertical spacing of 3 separates the inner table's rows: the header, each item row
            ' and the closing row.
            TableRighe.Spacings.Vertical = 3

            'Setto i bordi della tabella interna
            TableRighe.Borders.Top = New Border(Graphics.Pens.Black)

            'creo l'intestazione della tabella delle righe
            Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(TableRighe)

            'Setto e popolo i dati delle righe della tabella delle righe
            Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, TableRighe, TestataFattura, ListaImponibili)

            'Divider prima del resto
            Tam_GeneraDocumentoPDF_Divider(DBData, TableRighe, TestataFattura)

            'Creo la riga di totali/Riserva
            Dim Row2 As Table.IRow = TableRighe.AddRow

            'Solo note
            Dim Cell2 As Table.ICell = Row2.AddCell
            ' The first closing cell is 50 wide to match the article column. It is the only one
            ' with a left border, so it closes the table's left edge as the header's article cell
            ' does.
            Cell2.Width = New RelativeWidth(50)
            Cell2.Borders.Right = New Border(Graphics.Pens.Black)
            Cell2.Borders.Left = New Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Border(Graphics.Pens.Black)

            ' The group takes the full relative height of the cell and holds only a stretcher; no
            ' text is added to this cell here.
            Dim Group As Siberix.Report.IGroup = Cell2.AddGroup
            Group.Height = New RelativeHeight(100)
            Dim Stretcher As Siberix.Report.IStretcher
            Stretcher = Group.AddStretcher

            'Riserva
            Cell2 = Row2.AddCell
            ' Width 5 here matches the header's UM column, keeping the column border in line.
            Cell2.Borders.Right = New Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(5)

            'Barrato della testata
            Cell2 = Row2.AddCell
            ' This cell and the next three have width 10, matching the header's quantity, price,
            ' discount and amount columns in that order.
            Cell2.Borders.Right = New Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(10)

            'Qta
            Cell2 = Row2.AddCell
            Cell2.Borders.Right = New Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(10)

            'Unitario della testata
            Cell2 = Row2.AddCell
            Cell2.Borders.Right = New Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(10)

            'Sconto Contratto
            Cell2 = Row2.AddCell
            ' Borders are set in a different order than in the cells above, but the result is the
            ' same: bottom and right only.
            Cell2.Width = New RelativeWidth(10)
            Cell2.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cell2.Borders.Right = New Border(Graphics.Pens.Black)

            'Totale
            Cell2 = Row2.AddCell
            ' The last width 5 matches the VAT column and brings the row total to 100.
            Cell2.Width = New RelativeWidth(5)
            Cell2.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cell2.Borders.Right = New Border(Graphics.Pens.Black)
        Catch ex As Exception
            ' The exception is logged and not rethrown, so a partly built table may still reach
            ' the PDF.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' The parameter is the inner items table from the main routine, not the document's main table.
    ''' The header gets one cell holding a nested table with one row of seven label cells. The
    ''' parameter is passed by reference but never reassigned.
    ''' </summary>
    Private Sub Tam_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As Table.ITable)
        Try
            'Definisco lo stile dell'header
            Dim Style As New Siberix.Report.Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)

            ' Colour RGB 255/205/100 is the background for all seven header cells; the bold
            ' 8-point Arial style above is shared by their labels.
            Dim MyColor As New Graphics.SolidColorBrush(New Graphics.Color(CByte(255), CByte(205), CByte(100)))

            'Determino l'header
            Dim Header As Table.IHeader = TablePrincipale.Header
            ' Repeat makes the header redraw on every page the items span; the same property is
            ' set again at the end of the method.
            Header.Repeat = True

            'Aggiungo la cella
            Dim Cell As Table.ICell = Header.AddCell
            'Definisco la tabella che andrà nella cella
            Dim TableRighe As Table.ITable = Cell.AddTable
            ' Zero spacing makes adjacent label cells touch, so their single right borders form
            ' continuous column lines.
            TableRighe.Spacings.All = 0
            'Aggiungo la riga
            Dim Row0 As Table.IRow = TableRighe.AddRow

            'Aggiungo la cella dell'articolo
            Dim CellArt As Table.ICell = Row0.AddCell
            ' As in the closing row, only the article cell gets a left border; every other cell
            ' draws just right and bottom.
            CellArt.Background.Brush = MyColor
            CellArt.Width = New RelativeWidth(50)
            CellArt.Borders.Right = New Border(Graphics.Pens.Black)
            CellArt.Borders.Left = New Border(Graphics.Pens.Black)
            CellArt.Borders.Bottom = New Border(Graphics.Pens.Black)

            ' Every header cell uses padding 3 and bottom vertical alignment. Labels of different
            ' heights thus sit on a common baseline above the bottom border.
            CellArt.Paddings.Vertical = 3
            CellArt.Paddings.Horizontal = 3
            CellArt.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Dim Text As Siberix.Report.Text.IText = CellArt.AddText

            ' The article label is left-aligned; the labels of the numeric columns that follow are
            ' right-aligned.
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = Style
            ' Labels come from Language.Item by key, except UM and Qt, which are fixed literals
            ' and are not localised.
            Text.AddContent(Language.Item("dallevan_articolo"))

            'Aggiungo la cella dell'unità di misura
            CellArt = Row0.AddCell
            CellArt.Background.Brush = MyColor
            CellArt.Borders.Right = New Border(Graphics.Pens.Black)
            CellArt.Borders.Bottom = New Border(Graphics.Pens.Black)
            ' Width 5, like the VAT cell, is the narrowest; these widths must stay equal to the
            ' closing row's widths.
            CellArt.Width = New RelativeWidth(5)
            CellArt.Paddings.Vertical = 3
            CellArt.Paddings.Horizontal = 3
            CellArt.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = CellArt.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = Style
            ' UM is written as a literal string rather than looked up through Language.Item.
            Text.AddContent("UM")

            'Aggiungo la cella della qtà
            CellArt = Row0.AddCell
            CellArt.Background.Brush = MyColor
            CellArt.Borders.Right = New Border(Graphics.Pens.Black)
            CellArt.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellArt.Width = New RelativeWidth(10)
            CellArt.Paddings.Vertical = 3
            CellArt.Paddings.Horizontal = 3
            CellArt.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = CellArt.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = Style
            Text.AddContent("Qt")

            'Aggiungo la cella prezzo
            CellArt = Row0.AddCell
            CellArt.Background.Brush = MyColor
            CellArt.Borders.Right = New Border(Graphics.Pens.Black)
            CellArt.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellArt.Width = New RelativeWidth(10)
            CellArt.Paddings.Vertical = 3
            CellArt.Paddings.Horizontal = 3
            CellArt.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = CellArt.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = Style
            Text.AddContent(Language.Item("dallevan_prezzo"))

            'Aggiungo la cella Sconto
            CellArt = Row0.AddCell
            CellArt.Background.Brush = MyColor
            CellArt.Borders.Right = New Border(Graphics.Pens.Black)
            CellArt.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellArt.Width = New RelativeWidth(10)
            CellArt.Paddings.Vertical = 3
            CellArt.Paddings.Horizontal = 3
            CellArt.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = CellArt.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = Style
            Text.AddContent(Language.Item("dallevan_sconti"))

            'Aggiungo la cella Importo
            CellArt = Row0.AddCell
            CellArt.Background.Brush = MyColor
            CellArt.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellArt.Borders.Right = New Border(Graphics.Pens.Black)
            CellArt.Width = New RelativeWidth(10)
            CellArt.Paddings.Vertical = 3
            CellArt.Paddings.Horizontal = 3
            CellArt.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = CellArt.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = Style
            Text.AddContent(Language.Item("dallevan_importo"))

            'Aggiungo la cella Imposte
            CellArt = Row0.AddCell
            CellArt.Background.Brush = MyColor
            CellArt.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellArt.Borders.Right = New Border(Graphics.Pens.Black)
            ' The VAT column is the last of the seven and has width 5, so the header widths total
            ' 100.
            CellArt.Width = New RelativeWidth(5)
            CellArt.Paddings.Vertical = 3
            CellArt.Paddings.Horizontal = 3
            CellArt.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Text = CellArt.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = Style
            Text.AddContent(Language.Item("dallevan_iva"))

            'Ripeto l'intestazione sulle pagine successive
            Header.Repeat = True
        Catch ex As Exception
            ' As in the main routine, a failure is only logged, which may leave a header with
            ' fewer than seven cells.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
#End Region
#End Region
#End Region
#End Region
End Class
