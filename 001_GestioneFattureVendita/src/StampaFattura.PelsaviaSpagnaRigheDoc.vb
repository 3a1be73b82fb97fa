' Builds the invoice-line section of the sale-invoice PDF for one document layout, using the
' Siberix report table model. The entry method adds a row to the outer table and puts a nested
' block table in that row's only cell. It then fills the block in a fixed order: the column-title
' header, then the invoice lines, then the divider, then a bordered closing row. Rows are appended
' one after another, so this call order is the order they appear on the page. ListaImponibili is
' passed by reference straight through to the line-filling routine.
Imports System.Threading.Thread
Imports System.Web
Imports ControlliWeb
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniFattureVendita
Imports System.Data.DataTableExtensions
Imports Siberix
Imports Siberix.Report
Imports Siberix.PDF
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Report.Tree
Imports System.Data.Odbc
Imports System.Security.Cryptography

Imports Siberix.ReportWriter

Partial Public Class StampaFattura

#Region "Proprieta'"

#End Region

#Region "Documenti: Pelsavia Spagna"

    ''' <summary>
    ''' Builds the invoice-line block as one nested table inside a new row of TablePrincipale:
    ''' header, invoice lines, divider, then a bordered closing row. Any exception is logged and
    ''' passed on, so the PDF does not come out with a partly built block.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As AnagraficaElementi)
        Try
            'Inserimento del blocco 'dati' nella tabella

            Dim Riga As Table.IRow
            Dim Cella As Table.ICell
            ' The block gets its own row in the outer table, and everything below is appended to
            ' the nested table inside that row's cell. Its columns are therefore laid out
            ' independently of the outer table's.
            Riga = TablePrincipale.AddRow()

            Cella = Riga.AddCell()
            Dim TablePrincipaleBlocco As Table.ITable = Cella.AddTable()
            ' A vertical spacing of 3 sets the gap between the nested table's rows, and the top
            ' border closes the block above the header.
            TablePrincipaleBlocco.Spacings.Vertical = 3

            'colore linee tabella
            TablePrincipaleBlocco.Borders.Top = New Border(Siberix.Graphics.Pens.Black)

            'Inserimento dell'header blocco 'dati' in tabella 
            Call PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(TablePrincipaleBlocco)

            'Inserimento delle Righe della Fattura in tabella
            Call PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, TablePrincipaleBlocco, TestataFattura, ListaImponibili)

            'Inserimento riga "suddivisione documento" in tabella (divider = DATI spese varie, assegnazioni centri di costo, fatture collegate)
            Call PelsaviaSpagna_GeneraDocumentoPDF_Divider(DBData, TablePrincipaleBlocco, TestataFattura, Intestatario)

            'riga aggiuntiva con bordi
            Dim RigaImpo As Table.IRow = TablePrincipaleBlocco.AddRow

            ' The closing row has seven empty cells with relative widths 50, 5, 10, 10, 10, 10 and
            ' 5, which add up to 100. These line up with the article, UM, quantity, price,
            ' discount, amount and VAT titles. Only the first cell has a left border, and every
            ' cell draws its right and bottom borders, so the vertical column lines are not
            ' doubled.
            Cella = RigaImpo.AddCell()
            Cella.Width = New RelativeWidth(50)
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            ' A group at 100% relative height holding a stretcher lets this cell, and with it the
            ' row, grow into leftover vertical space, extending the bordered columns downward.
            Dim Group As IGroup = Cella.AddGroup()
            Group.Height = New RelativeHeight(100)
            Dim StretcheR1 As IStretcher = Group.AddStretcher()

            Cella = RigaImpo.AddCell()
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(5)
            Cella = RigaImpo.AddCell()
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella = RigaImpo.AddCell()
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella = RigaImpo.AddCell()
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella = RigaImpo.AddCell()
            Cella.Width = New RelativeWidth(10)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella = RigaImpo.AddCell()
            Cella.Width = New RelativeWidth(5)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)

        Catch ex As Exception
            ' The exception is logged under the current user. A bare Throw then rethrows it with
            ' its original stack trace, so the caller's own handling still runs.
            Call Utility.LogRecord(ex, Me.Login.Utente)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Fills the repeating header of the given table with a nested single-row table of seven column
    ''' titles. Exceptions here are logged and not rethrown. If a title lookup fails, the caller
    ''' goes on to add the invoice lines under a header that may be incomplete.
    ''' </summary>
    Private Sub PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As Table.ITable)
        Try

            ' One bold 8-point Arial style and one solid fill with a fixed RGB colour are built
            ' once and shared by all seven title cells.
            Dim Font As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Brush As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(0, 158, 200))

            Dim Header As Table.IHeader = TablePrincipale.Header
            ' Repeat makes the header reprint at the top of each page the block spans.
            Header.Repeat = True

            Dim Cella As Table.ICell = Header.AddCell()

            ' The titles go in a nested table inside a single header cell. Spacing is set to zero
            ' so the borders of neighbouring cells meet without gaps.
            Dim Table As Table.ITable = Cella.AddTable()
            Table.Spacings.All = 0

            'Articoli Descrizione
            Dim Riga As Table.IRow = Table.AddRow()
            ' The article/description column takes 50 of 100 relative units, half the row width.
            ' It is the only column with a left border; the rest draw just their right and bottom
            ' borders.
            Cella = Riga.AddCell()
            Cella.Background.Brush = Brush
            ' The header widths here must match the closing row built in
            ' PelsaviaSpagna_GeneraDocumentoPDF_DatiDoc_RigheDoc.
            Cella.Width = New RelativeWidth(50)
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Left = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            ' Three-unit padding on each side and middle vertical alignment are repeated in every
            ' title cell, so all titles share the same inset and vertical centring.
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Dim Text As Text.IText = Cella.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = Font

            ' Titles come from Language.Item with pelsaviaspagna_ keys, so they follow the current
            ' language. The UM title below is the only fixed string.
            Text.AddContent(Language.Item("pelsaviaspagna_articolo"))

            'UM
            Cella = Riga.AddCell()
            Cella.Background.Brush = Brush
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            ' The width so far is 50 + 5. The remaining columns add 10 + 10 + 10 + 10 + 5 to reach
            ' 100.
            Cella.Width = New RelativeWidth(5)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Font
            Text.AddContent("UM")

            'Quantita'
            Cella = Riga.AddCell()
            Cella.Background.Brush = Brush
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Font
            Text.AddContent(Language.Item("pelsaviaspagna_qt"))

            'Prezzo Unitario
            Cella = Riga.AddCell()
            Cella.Background.Brush = Brush
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Font
            Text.AddContent(Language.Item("pelsaviaspagna_prezzo"))

            'Sconto1
            Cella = Riga.AddCell()
            Cella.Background.Brush = Brush
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Font
            Text.AddContent(Language.Item("pelsaviaspagna_sconti"))

            'Importo
            Cella = Riga.AddCell()
            Cella.Background.Brush = Brush
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Font
            Text.AddContent(Language.Item("pelsaviaspagna_importo"))

            'IVA
            Cella = Riga.AddCell()
            Cella.Background.Brush = Brush
            Cella.Borders.Bottom = New Border(Siberix.Graphics.Pens.Black)
            Cella.Borders.Right = New Border(Siberix.Graphics.Pens.Black)
            Cella.Width = New RelativeWidth(5)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Alignment.Middle
            Text = Cella.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = Font
            Text.AddContent(Language.Item("pelsaviaspagna_iva"))

            Header.Repeat = True

        Catch ex As Exception
            ' Failures here are only logged. No Throw follows, so control returns to the caller as
            ' if the header had been built.
            Call Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Sub
#End Region

End Class
