' Builds parts of a sales invoice PDF with the Siberix report library by appending rows to a table
' passed in by the caller. One routine reads the bill-of-materials components stored for an
' invoice line from dt_fatven_rows_dis and adds a heading row plus one row per component, with
' quantities scaled by the line quantity. Another appends the invoice totals through the EvneLin
' totals routine, then adds a boxed annotations area and the sale-conditions text. A third fills
' the main table's divider with a continuation notice and a nested footer. Each routine catches
' any exception and logs it with the current user, so a failure leaves the table partly built
' instead of stopping the print.
Imports System.Math
Imports Siberix.Report
Imports System.Data.Odbc
Imports Siberix.Graphics
Imports Siberix.Report.Text
Imports Siberix.Report.Paper
Imports Siberix.Report.Table
Imports Siberix.Report.Chart
Imports System.Net.Mail

Partial Public Class StampaFattura

#Region "StampaNONAttiva"
    ''' <summary>
    ''' Lists the components of one invoice line under that line, as seven bordered columns matching
    ''' the invoice grid. Only the first, second and third columns get text; the others stay empty
    ''' so the vertical lines continue.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim StyleTitoliColonne As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            ' ODBC binds the ? placeholder by position, so the name given to the parameter below
            ' is not what links it to the query.
            Dim Sql As String = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA=?"
            Dim AdpData As New OdbcDataAdapter(Sql, DBData)
            AdpData.SelectCommand.Parameters.AddWithValue("@CHIAVERIGA", CStr(RigaFattura.Chiave))
            Dim TabDatiProd As New DataTable
            AdpData.Fill(TabDatiProd)
            ' The heading row is added only when at least one component exists; with no rows
            ' nothing is added and the loop below does nothing.
            If TabDatiProd.Rows.Count > 0 Then
                '--- INSERIAMO UNA RIGA TITOLI  
                Dim WnrRowTitoli As Siberix.Report.Table.IRow = Table.AddRow
                Dim WnCellTitoli As Siberix.Report.Table.ICell = WnrRowTitoli.AddCell
                ' The relative widths 50+5+10+10+10+10+5 add up to 100, and the component rows use
                ' the same seven widths, so their cells line up under this heading.
                WnCellTitoli.Width = New Siberix.Report.RelativeWidth(50)
                WnCellTitoli.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCellTitoli.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCellTitoli.Paddings.Vertical = 3
                WnCellTitoli.Paddings.Horizontal = 3
                WnCellTitoli.Alignment.Vertical = Siberix.Report.VerticalAlignment.Middle
                ' Only the first heading cell carries text, the localized label from
                ' Language("compostoda"); the other six cells are empty with just right borders
                ' and padding.
                Dim TesLT As Siberix.Report.Text.IText = WnCellTitoli.AddText
                TesLT.Alignment.Horizontal = Siberix.Report.HorizontalAlignment.Left
                TesLT.Style = StyleTitoliColonne
                TesLT.AddContent(Language("compostoda"))

                WnCellTitoli = WnrRowTitoli.AddCell
                WnCellTitoli.Paddings.Vertical = 3
                WnCellTitoli.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCellTitoli.Width = New Siberix.Report.RelativeWidth(5)

                WnCellTitoli = WnrRowTitoli.AddCell
                WnCellTitoli.Paddings.Vertical = 3
                WnCellTitoli.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCellTitoli.Width = New Siberix.Report.RelativeWidth(10)

                WnCellTitoli = WnrRowTitoli.AddCell
                WnCellTitoli.Paddings.Vertical = 3
                WnCellTitoli.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCellTitoli.Width = New Siberix.Report.RelativeWidth(10)

                WnCellTitoli = WnrRowTitoli.AddCell
                WnCellTitoli.Paddings.Vertical = 3
                WnCellTitoli.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCellTitoli.Width = New Siberix.Report.RelativeWidth(10)

                WnCellTitoli = WnrRowTitoli.AddCell
                WnCellTitoli.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCellTitoli.Paddings.Vertical = 3
                WnCellTitoli.Width = New Siberix.Report.RelativeWidth(10)

                WnCellTitoli = WnrRowTitoli.AddCell
                WnCellTitoli.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCellTitoli.Paddings.Vertical = 3
                WnCellTitoli.Width = New Siberix.Report.RelativeWidth(5)

            End If
            For Each Riga As DataRow In TabDatiProd.Rows
                Dim descrizione As String = ""
                ' A product lookup runs once per component row, so an invoice line with many
                ' components makes one lookup per component.
                Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, CStr(Riga("PRODOTTO")), True, True)
                ' Takes the first description, in list order, whose language matches the login
                ' language ignoring case and whose type is Commerciale or Descrizione; if none
                ' matches, descrizione stays empty and the cell reads as the code followed by " -
                ' ".
                For Each Desc As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                    If Desc.Lingua.ToLower = Login.Lingua.ToLower AndAlso (Desc.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Commerciale OrElse Desc.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Descrizione) Then
                        descrizione = Desc.Valore
                        Exit For
                    End If
                Next
                Dim WnrRowRigo As Siberix.Report.Table.IRow = Table.AddRow
                Dim WnCell As Siberix.Report.Table.ICell = WnrRowRigo.AddCell
                WnCell.Width = New Siberix.Report.RelativeWidth(50)
                WnCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCell.Paddings.Vertical = 3
                WnCell.Paddings.Horizontal = 3
                WnCell.Alignment.Vertical = Siberix.Report.VerticalAlignment.Middle
                Dim TesL As Siberix.Report.Text.IText = WnCell.AddText
                TesL.Alignment.Horizontal = Siberix.Report.HorizontalAlignment.Left
                TesL.Style = StyleTitoliColonne
                ' The first cell shows code and description, for example "ABC - Screw" for code
                ' ABC with description Screw.
                TesL.AddContent(Riga("PRODOTTO").ToString & " - " & descrizione)

                WnCell = WnrRowRigo.AddCell
                WnCell.Paddings.Vertical = 3
                WnCell.Paddings.Horizontal = 3
                WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCell.Width = New Siberix.Report.RelativeWidth(5)
                Dim Td As Siberix.Report.Text.IText = WnCell.AddText
                Td.Alignment.Horizontal = Siberix.Report.HorizontalAlignment.Right
                Td.Style = StyleTitoliColonne
                ' The unit cell is right-aligned like the quantity cell next to it.
                Td.AddContent(Prodotto.UnitaMisura)
                WnCell = WnrRowRigo.AddCell
                WnCell.Paddings.Vertical = 3
                WnCell.Paddings.Horizontal = 3
                WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCell.Width = New Siberix.Report.RelativeWidth(10)
                Td = WnCell.AddText
                Td.Alignment.Horizontal = Siberix.Report.HorizontalAlignment.Right
                Td.Style = StyleTitoliColonne
                ' The component quantity is COEFFICIENTE times the invoice line quantity, turned
                ' into a string, parsed back as Decimal and shown with two decimals: a coefficient
                ' of 2.5 on a line quantity of 4 prints 10.00 in the current culture's format.
                Td.AddContent(Decimal.Parse(CStr(Riga("COEFFICIENTE") * RigaFattura.Quantita)).ToString("N2"))
                ' The last four cells are left empty but keep their right borders and widths so
                ' the grid stays continuous.
                WnCell = WnrRowRigo.AddCell
                WnCell.Paddings.Vertical = 3
                WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCell.Width = New Siberix.Report.RelativeWidth(10)

                WnCell = WnrRowRigo.AddCell
                WnCell.Paddings.Vertical = 3
                WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCell.Width = New Siberix.Report.RelativeWidth(10)

                WnCell = WnrRowRigo.AddCell
                WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCell.Paddings.Vertical = 3
                WnCell.Width = New Siberix.Report.RelativeWidth(10)

                WnCell = WnrRowRigo.AddCell
                WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                WnCell.Paddings.Vertical = 3
                WnCell.Width = New Siberix.Report.RelativeWidth(5)
            Next
        Catch ex As Exception
            ' Rows already added before the exception stay in the table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the totals block and then the annotations and sale-conditions rows to the end of the
    ''' given table; the order of the calls fixes the order in which they print.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ElencoImponibili As Hashtable, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StyleTitoliColonne As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleTabella As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)

            '---------------------------- FOOTER 
            EvneLin_GeneraDocumentoPDF_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)


            ' The 8-point style is used for the annotation content and the 5-point style for the
            ' small captions and the sale-conditions line.
            Dim StyleDitta As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleDitticedue As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)


            '---- ANNOTAZIONI E CONDIZIONI DI VENDITA 
            Dim WnrRow As Siberix.Report.Table.IRow = Table.AddRow
            ' The annotations area is two full-width rows: this caption row has top, left and
            ' right borders and the next row has bottom, left and right borders, so together they
            ' draw one closed box.
            Dim WnCell As Siberix.Report.Table.ICell = WnrRow.AddCell
            WnCell.Width = New Siberix.Report.RelativeWidth(100)
            WnCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            WnCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            WnCell.Paddings.Vertical = 1
            WnCell.Paddings.Horizontal = 3
            WnCell.Alignment.Vertical = Siberix.Report.VerticalAlignment.Bottom
            Dim TesU As Siberix.Report.Text.IText = WnCell.AddText
            TesU.Alignment.Horizontal = Siberix.Report.HorizontalAlignment.Left
            TesU.Style = StyleDitticedue
            TesU.AddContent("ANNOTAZIONI / ANNOTATIONS")

            WnrRow = Table.AddRow
            WnCell = WnrRow.AddCell
            WnCell.Width = New Siberix.Report.RelativeWidth(100)
            WnCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            WnCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            WnCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            WnCell.Paddings.Vertical = 1
            WnCell.Paddings.Horizontal = 3
            WnCell.Alignment.Vertical = Siberix.Report.VerticalAlignment.Bottom
            TesU = WnCell.AddText
            TesU.Alignment.Horizontal = Siberix.Report.HorizontalAlignment.Left
            TesU.Style = StyleDitta
            ' The content row holds only a single space, so the annotations box prints blank.
            TesU.AddContent(" ")

            WnrRow = Table.AddRow
            ' The sale-conditions row has no borders and prints as free small text below the
            ' annotations box.
            WnCell = WnrRow.AddCell
            WnCell.Width = New Siberix.Report.RelativeWidth(100)
            WnCell.Paddings.Vertical = 1
            WnCell.Paddings.Horizontal = 3
            WnCell.Alignment.Vertical = Siberix.Report.VerticalAlignment.Bottom
            TesU = WnCell.AddText
            TesU.Alignment.Horizontal = Siberix.Report.HorizontalAlignment.Left
            TesU.Style = StyleDitticedue
            TesU.AddContent("CONDIZINI DI VENDITA :  La merce viaggia a rischio e pericolo del Committente anche se venduta franco destino. Eventuali reclami devono essere fatti intro 8 giorni dal ricevimento della merce.")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Sets up the divider of the main table: a 70-unit fixed-height area whose single cell holds a
    ''' nested table with a top rule, a centered continuation notice, and below it a footer built
    ''' with placeholder invoice data.
    ''' </summary>
    Private Sub Pelsavia_GeneraDocumentoPDF_Divider(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StyleTitoliColonne As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' The divider belongs to TablePrincipale itself, so these settings change that table's
            ' divider rather than adding a row.
            Dim Div As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Div.Height = New Siberix.Report.FixedHeight(70)
            Div.Inner = True
            Dim Cell As Siberix.Report.Table.ICell = Div.AddCell
            Dim MyTable As Siberix.Report.Table.ITable = Cell.AddTable
            ' Zero spacing and padding let the nested table fill the divider cell edge to edge.
            MyTable.Spacings.All = 0
            MyTable.Paddings.All = 0
            Dim Row As Siberix.Report.Table.IRow = MyTable.AddRow
            Dim cellaDivi As Siberix.Report.Table.ICell = Row.AddCell
            ' The top border of this cell draws the horizontal rule above the continuation text.
            cellaDivi.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cellaDivi.Alignment.Vertical = Siberix.Report.VerticalAlignment.Middle
            Dim TxVanCent As Siberix.Report.Text.IText = cellaDivi.AddText()
            TxVanCent.Style = StyleTitoliColonne
            TxVanCent.Alignment = Siberix.Report.TextAlignment.Center
            TxVanCent.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            ' A new, otherwise empty header whose key is set to -1 is passed together with Nothing
            ' for the taxable amounts, so the footer drawn here does not receive this invoice's
            ' header or totals.
            Dim NulloTestataFattura As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            NulloTestataFattura.Chiave = -1

            ' The EvneLin footer routine writes into MyTable, so its rows appear inside the
            ' divider under the continuation line rather than at the end of the main table.
            EvneLin_GeneraDocumentoPDF_TabellaFooter(DBData, MyTable, NulloTestataFattura, Nothing, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region


End Class
