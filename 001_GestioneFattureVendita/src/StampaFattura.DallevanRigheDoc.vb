' Lays out the detail section of a sale invoice PDF using nested Siberix report tables. The entry
' method adds a row to the caller's main table and nests a detail table in it. It then fills that
' table in a fixed order: a repeating column header, the document lines, a divider, and a closing
' row of empty bordered cells. The header and the closing row both use seven columns with relative
' widths 50, 5, 10, 10, 10, 10 and 5, which sum to 100, so their vertical borders line up. The
' connection, invoice header, taxable-amount table and customer record are only passed on to the
' data and divider methods.
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq
Imports TelnoVan.TelnoVan
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Report.Bookmarks
Imports Siberix.Graphics
Imports PWKernel.FunzioniFattureVendita.TestataFatturaVendita
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniElementi.AnagraficaElementi
Imports PWKernel.FunzioniElementi

Partial Public Class StampaFattura

#Region "Dallevan"

    ''' <summary>
    ''' Builds the invoice detail table inside one row and cell of TablePrincipale. Any exception is
    ''' logged and then passed on to the caller, which must not use the partly built table.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            'RIGA DI DETTAGLIO

            Dim TRowRigaDettaglio As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            ' The new row holds a single cell, so the nested detail table spans the full width of
            ' the main table.
            Dim TCellRigaDettaglio As Siberix.Report.Table.ICell = TRowRigaDettaglio.AddCell
            Dim TTableDettaglio As Siberix.Report.Table.ITable = TCellRigaDettaglio.AddTable
            TTableDettaglio.Spacings.Vertical = 3

            ' This top border closes the grid above the header, because the header cells draw only
            ' left, right and bottom borders.
            TTableDettaglio.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The header is attached to the nested detail table, not to the main table, so the
            ' closing row built below must copy the widths set there.
            Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(TTableDettaglio)

            ' ListaImponibili is passed on by reference, so the caller's Hashtable variable is
            ' shared with the method that writes the document lines.
            Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati(DBData, TTableDettaglio, TestataFattura, ListaImponibili)

            Dallevan_GeneraDocumentoPDF_Divider(DBData, TTableDettaglio, TestataFattura, Intestatario)

            '--- INSERISCI QU DELLE CELLE VUOTE PER FORZARE PIù RIGHE (Solo in verticale) - CELLA AL 50%

            Dim TRow As Siberix.Report.Table.IRow = TTableDettaglio.AddRow

            ' This first cell matches the header's description column: width 50, and the only cell
            ' with a left border.
            Dim TCell As Siberix.Report.Table.ICell = TRow.AddCell()
            TCell.Width = New Siberix.Report.RelativeWidth(50)
            TCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim Group As Siberix.Report.IGroup = TCell.AddGroup()
            ' The group takes relative height 100 and holds a stretcher; the other six cells of
            ' this row get no content at all.
            Group.Height = New Siberix.Report.RelativeHeight(100)
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher()

            ' The remaining six cells repeat the header widths 5, 10, 10, 10, 10 and 5 with right
            ' and bottom borders only, so every column line runs down to the bottom edge of the
            ' detail table.
            TCell = TRow.AddCell()
            TCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Width = New Siberix.Report.RelativeWidth(5)

            TCell = TRow.AddCell()
            TCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Width = New Siberix.Report.RelativeWidth(10)
            TCell = TRow.AddCell()
            TCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Width = New Siberix.Report.RelativeWidth(10)

            TCell = TRow.AddCell()
            TCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Width = New Siberix.Report.RelativeWidth(10)

            TCell = TRow.AddCell()
            TCell.Width = New Siberix.Report.RelativeWidth(10)
            TCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TCell = TRow.AddCell()
            TCell.Width = New Siberix.Report.RelativeWidth(5)
            TCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

        Catch ex As Exception
            ' The error is logged with the current user, then rethrown with a bare Throw, which
            ' keeps the original stack trace for the caller.
            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Despite the parameter name, the caller passes the nested detail table, so the header built
    ''' here belongs to that table. It creates one header cell holding an inner table with a single
    ''' row of seven label cells, whose widths the closing row must match. Unlike the entry method,
    ''' errors here are logged but not rethrown, so the caller keeps building rows under whatever
    ''' part of the header was created.
    ''' </summary>
    Private Sub Dallevan_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)

        Try

            'HEADER RIGHE
            Dim StileIntestazioneRighe As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' One brush instance is shared as the background of all seven header cells.
            Dim BrushDati As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(255, 205, 100))


            Dim HeaderRighe As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat is set on the header of the table received, so the whole label row is what
            ' repeats.
            HeaderRighe.Repeat = True

            ' The header holds a single cell containing its own table with zero spacing, so the
            ' seven label cells sit edge to edge inside it.
            Dim HCellHeaderRighe As Siberix.Report.Table.ICell = HeaderRighe.AddCell
            Dim TTableHeaderRighe As Siberix.Report.Table.ITable = HCellHeaderRighe.AddTable
            TTableHeaderRighe.Spacings.All = 0

            Dim TRowRigheHeader As Siberix.Report.Table.IRow = TTableHeaderRighe.AddRow

            Dim TCellDes As Siberix.Report.Table.ICell = TRowRigheHeader.AddCell
            TCellDes.Background.Brush = BrushDati
            TCellDes.Width = New Siberix.Report.RelativeWidth(50)
            ' The left border appears only on this first cell; every cell adds a right and a
            ' bottom border, which together with the detail table's top border closes the grid.
            TCellDes.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellDes.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellDes.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TCellDes.Paddings.Vertical = 3
            TCellDes.Paddings.Horizontal = 3
            TCellDes.Alignment.Vertical = CType(5, Siberix.Report.Alignment)

            Dim TTextDescrizione As Siberix.Report.Text.IText = TCellDes.AddText
            TTextDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Begin
            TTextDescrizione.Style = StileIntestazioneRighe
            ' The label is looked up by key through Language, while the UM and Qt labels below are
            ' literal strings and are not translated.
            TTextDescrizione.AddContent(Language("dallevan_articolo"))


            Dim TCellUM As Siberix.Report.Table.ICell = TRowRigheHeader.AddCell
            TCellUM.Background.Brush = BrushDati
            TCellUM.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellUM.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Width 5 here, 10 for the next four cells and 5 for the last add up to the remaining
            ' 50 of the row's relative width.
            TCellUM.Width = New Siberix.Report.RelativeWidth(5)
            TCellUM.Paddings.Vertical = 3
            TCellUM.Paddings.Horizontal = 3
            TCellUM.Alignment.Vertical = CType(5, Siberix.Report.Alignment)

            TTextDescrizione = TCellUM.AddText
            TTextDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TTextDescrizione.Style = StileIntestazioneRighe
            TTextDescrizione.AddContent("UM")

            Dim TCellQt As Siberix.Report.Table.ICell = TRowRigheHeader.AddCell
            TCellQt.Background.Brush = BrushDati
            TCellQt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellQt.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellQt.Width = New Siberix.Report.RelativeWidth(10)

            TCellQt.Paddings.Vertical = 3
            TCellQt.Paddings.Horizontal = 3
            TCellQt.Alignment.Vertical = CType(5, Siberix.Report.Alignment)

            TTextDescrizione = TCellQt.AddText
            TTextDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TTextDescrizione.Style = StileIntestazioneRighe
            TTextDescrizione.AddContent("Qt")

            ' Price, discount and amount cells repeat the same padding, border and brush setup,
            ' differing only in their label key.
            Dim TCellPrezzo As Siberix.Report.Table.ICell = TRowRigheHeader.AddCell
            TCellPrezzo.Background.Brush = BrushDati
            TCellPrezzo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellPrezzo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellPrezzo.Width = New Siberix.Report.RelativeWidth(10)
            TCellPrezzo.Paddings.Vertical = 3
            TCellPrezzo.Paddings.Horizontal = 3
            TCellPrezzo.Alignment.Vertical = CType(5, Siberix.Report.Alignment)

            TTextDescrizione = TCellPrezzo.AddText
            TTextDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TTextDescrizione.Style = StileIntestazioneRighe
            TTextDescrizione.AddContent(Language("dallevan_prezzo"))

            Dim TCellSconto As Siberix.Report.Table.ICell = TRowRigheHeader.AddCell
            TCellSconto.Background.Brush = BrushDati
            TCellSconto.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellSconto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellSconto.Width = New Siberix.Report.RelativeWidth(10)
            TCellSconto.Paddings.Vertical = 3
            TCellSconto.Paddings.Horizontal = 3
            TCellSconto.Alignment.Vertical = CType(5, Siberix.Report.Alignment)

            TTextDescrizione = TCellSconto.AddText
            TTextDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TTextDescrizione.Style = StileIntestazioneRighe
            TTextDescrizione.AddContent(Language("dallevan_sconti"))

            Dim TCellTotale As Siberix.Report.Table.ICell = TRowRigheHeader.AddCell
            TCellTotale.Background.Brush = BrushDati
            TCellTotale.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TCellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellTotale.Width = New Siberix.Report.RelativeWidth(10)
            TCellTotale.Paddings.Vertical = 3
            TCellTotale.Paddings.Horizontal = 3
            TCellTotale.Alignment.Vertical = CType(5, Siberix.Report.Alignment)

            TTextDescrizione = TCellTotale.AddText
            TTextDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TTextDescrizione.Style = StileIntestazioneRighe
            TTextDescrizione.AddContent(Language("dallevan_importo"))

            ' The last column has width 5 and, like the others, only a right and bottom border, so
            ' the table's right edge comes from this cell.
            Dim TCellIVa As Siberix.Report.Table.ICell = TRowRigheHeader.AddCell
            TCellIVa.Background.Brush = BrushDati
            TCellIVa.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellIVa.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCellIVa.Width = New Siberix.Report.RelativeWidth(5)
            TCellIVa.Paddings.Vertical = 3
            TCellIVa.Paddings.Horizontal = 3
            TCellIVa.Alignment.Vertical = CType(5, Siberix.Report.Alignment)

            TTextDescrizione = TCellIVa.AddText
            TTextDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TTextDescrizione.Style = StileIntestazioneRighe
            TTextDescrizione.AddContent(Language("dallevan_iva"))

            HeaderRighe.Repeat = True

        Catch ex As Exception
            ' No Throw follows, so a header failure is recorded and execution returns normally to
            ' the entry method.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region

End Class
