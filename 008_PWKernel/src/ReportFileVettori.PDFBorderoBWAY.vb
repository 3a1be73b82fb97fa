' Builds the body of a courier dispatch list (bordereau) inside a Siberix report container that
' the caller supplies. The company header is fetched first through FunzioniPegasoWeb, using the
' class's Login. The method then adds an outer table holding a title row and one nested table with
' the whole list. That nested table carries a page-continuation divider and a repeating multi-row
' heading, followed by two rows per shipment from ListaBolle, a totals row and a free-text note.
' Package count and weight are summed while the shipment rows are emitted, so the totals row has
' to be built after the loop.
Imports TelnoVan.TelnoVan
Imports TelnoVan.ConvertToPDF.RasterFormatConv
Imports Siberix.ReportWriter
Imports Siberix.Report
Imports Siberix.Console

Partial Public Class ReportFileVettori

#Region "Funzioni Pubbliche (Chiamate Esterne)"
    ''' <summary>
    ''' Fills the given container with the courier dispatch list. Each item of ListaBolle must
    ''' itself be an ArrayList with at least 12 elements, because indexes 0, 2, 3, 4, 5, 6, 7, 8, 9
    ''' and 11 are read. Any exception is logged and rethrown to the caller, and the container
    ''' keeps whatever rows were added before the failure.
    ''' </summary>
    Public Sub GeneraContainerPDFBordero_BWAY(ByRef container As Siberix.Report.IContainer, CodMittente As String, ListaBolle As ArrayList, Note As String)
        ' Every step, including the company lookup and the per-shipment casts, runs inside this
        ' block. Any failure therefore goes through the single log-and-rethrow handler at the end.
        Try
            'Genera Container PDF
            Dim fun As New FunzioniPegasoWeb(Login)
            ' Only Codice is checked here. RagioneSociale is used later in the sender line, where
            ' an empty value just prints nothing after the sender code.
            Dim azienda As FunzioniPegasoWeb.IntestazioneAzienda = fun.RecuperaIntestazioneAzienda(Login.Azienda)
            ' This check runs before any table is added to the container, so a failed company
            ' lookup leaves the container untouched. The exception is caught by this method's own
            ' Catch, logged and rethrown; its message carries the company code.
            If (azienda.Codice Is Nothing OrElse azienda.Codice.Trim = "") Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            ' Running totals, filled only inside the shipment loop. With an empty ListaBolle they
            ' stay 0, so the totals row prints "0", "0" and "Spedizioni:0".
            Dim totColli As Integer = 0
            ' Decimal keeps fractional weights exact while summing. A weight of 10.5 plus 4 gives
            ' exactly 14.5, not a binary floating-point approximation.
            Dim totPeso As Decimal = 0

            ' Four styles are shared by every cell. Arial 8 bold is used for headings and blank
            ' filler cells, Arial 8 for shipment data, and Arial 10 and 10 bold for the title row.
            Dim styleHeader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim styleData As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim style10 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)

            Dim style10B As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' The outer table is the only thing added directly to the container. Its second row
            ' holds the nested list table, so horizontal padding set here indents the whole list.
            Dim table As Siberix.Report.Table.ITable = container.AddTable()
            table.Paddings.Horizontal = 20
            table.Paddings.Bottom = 5

            table.Header.Repeat = True
            table.Header.Spacings.Top = 10
            table.Header.Spacings.Bottom = 5

            Dim row As Siberix.Report.Table.IRow
            Dim cell As Siberix.Report.Table.ICell
            Dim text As Siberix.Report.Text.IText

            'Titolo
            row = table.AddRow()
            ' Title row, with relative widths 60 + 10 + 15 + 15 = 100. The right-aligned label in
            ' the 60 part pushes the list date up against the 10-wide date cell.
            row.Spacings.Top = 10

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(60)
            text = cell.AddText()
            text.Style = style10B
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            ' The trailing spaces on the label and the leading spaces on the value keep a gap
            ' between the two adjacent cells.
            text.AddContent("Borderò BRT del   ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(10)
            text = cell.AddText()
            text.Style = style10
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' In a custom .NET format string, '/' is the current culture's date separator. The
            ' printed separator therefore follows the thread culture, not necessarily a slash.
            text.AddContent("  " & System.DateTime.Now.ToString("dd/MM/yyyy"))

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(15)
            text = cell.AddText()
            text.Style = style10B
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.AddContent("Data Stampa     ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(15)
            text = cell.AddText()
            text.Style = style10
            ' This cell is a second, separate read of the clock, this time with hours and minutes.
            ' It shows when the document was generated.
            text.AddContent("  " & System.DateTime.Now.ToString("dd/MM/yyyy HH:mm"))

            'Table Bordero 
            row = table.AddRow()

            ' The entire dispatch list lives in this one cell. Its heading, data and totals rows
            ' all belong to tableBordero, not to the outer table.
            cell = row.AddCell()
            Dim tableBordero As Siberix.Report.Table.ITable = cell.AddTable()

            Dim divider As Siberix.Report.Table.IDivider

            ' The divider is configured once for the whole nested table. It is a 15-unit
            ' fixed-height bordered cell whose centered text tells the reader the list continues
            ' on the next page.
            divider = tableBordero.Divider
            divider.Height = New Siberix.Report.FixedHeight(15)
            divider.Inner = True

            cell = divider.AddCell()
            cell.Borders = New Siberix.Report.Borders(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleData
            text.Alignment = Siberix.Report.TextAlignment.Center
            text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            'Riga Headers
            tableBordero.Header.Repeat = True

            ' First header row. Column start offsets are 0 Destinatario, 25 Indirizzo, 45 Rif.
            ' Numerico, 55 Cod, 57 Importo, 65 T.I., 69 Importo, 75 Colli, 80 Peso, 85 MC, 87
            ' Pallet and 92 Segnacolli. The data and totals rows depend on these offsets to sit
            ' under the right heading.
            ' The table's header is a single row: its one cell holds a table with the four heading
            ' rows, so all of them repeat on every page.
            cell = tableBordero.Header.AddCell()
            ' Nesting the heading rows in their own table lets each heading row use its own column
            ' split. The data rows below are not bound to the first row's twelve columns.
            Dim tableHeadings As Siberix.Report.Table.ITable = cell.AddTable()
            row = tableHeadings.AddRow()
            ' Widths in this row add up to 100 (25+20+10+2+8+4+6+5+5+2+5+8). Each cell gets a top
            ' border, so together they draw a line above the heading.
            row.Spacings.Top = 7

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(25)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent("Destinatario")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(20)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent("Indirizzo")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(10)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent("Rif. Numerico")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(2)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent("Cod")

            ' The leading spaces in "  Importo" shift the centered label slightly right, compared
            ' with the second "Importo" column at offset 69.
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("  Importo")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(4)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("T.I.")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(6)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("Importo")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("Colli")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("Peso")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(2)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("MC")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("Pallet")

            ' "Segnacolli" spans offsets 92 to 100. The second heading row splits that span into
            ' two 4-wide cells, "Dal" and "Al".
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("Segnacolli")


            'Intestazione Dati Bordero
            row = tableHeadings.AddRow()
            ' Second heading row, also summing to 100 but with fourteen cells. Its offsets are 0,
            ' 25 "CAP Località", 42 "LNA", 45 "Riferimento", 55 "Bol", 57 "Assic.", 65 "c/a", 69
            ' "C/Assegno", 75, 80, 85, 87, 92 "Dal" and 96 "Al".
            row.Spacings.Top = 5

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(25)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(17)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent("CAP   Località")

            ' "LNA" starts at offset 42, inside the first row's Indirizzo span (25 to 45). That is
            ' why the address heading above is 20 wide but the CAP cell here is only 17.
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(3)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent("LNA")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(10)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent("Riferimento")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(2)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent("Bol")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("  Assic.")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(4)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("c/a")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(6)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("C/Assegno")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(2)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            ' "Dal" and "Al" are the two halves of the Segnacolli span. No shipment cell fills
            ' them; the data rows put one 8-wide blank cell across offsets 92 to 100.
            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(4)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.AddContent("Dal")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(4)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            text.Style = styleHeader
            text.AddContent("Al")

            row = tableHeadings.AddRow()
            ' This single 100-wide blank row exists only to add vertical space between the two
            ' labelled heading rows and the sender line.
            row.Spacings.Top = 3

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(100)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")


            row = tableHeadings.AddRow()
            row.Spacings.Top = 3
            ' The bottom spacing of 10 separates the whole repeated heading block from the first
            ' shipment row on every page.
            row.Spacings.Bottom = 10

            cell = row.AddCell()
            ' Both cells of this row have a top border, so a full-width line is drawn across the
            ' page above the sender line.
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Width = New Siberix.Report.RelativeWidth(25)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Width = New Siberix.Report.RelativeWidth(75)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            ' VB's & operator treats Nothing as an empty string. A missing sender code or company
            ' name produces a shorter line, not an exception.
            text.AddContent("Mittente " & CodMittente & "    " & azienda.RagioneSociale)


            'Each Spedizioni
            For Each Riga As ArrayList In ListaBolle
                ' Each shipment produces two rows in tableBordero. If an item of ListaBolle is not
                ' an ArrayList, the For Each conversion throws before any of that item's rows are
                ' added.
                row = tableBordero.AddRow()

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(25)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Data cells call ToString on the raw element. A Nothing element throws
                ' NullReferenceException, while a DBNull element prints as an empty string.
                text.AddContent(Riga(2).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(17)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Starts at offset 25, so it sits under "Indirizzo" and "CAP Località". The
                ' 17-unit width stops exactly where the LNA column begins.
                text.AddContent(Riga(3).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(3)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Offset 42, width 3, which matches the "LNA" heading cell exactly.
                text.AddContent(Riga(9).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(10)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' The Riferimento span (45 to 55) is left blank on this first row. The second row
                ' fills part of it with element 0.
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(2)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                ' Unlike the four cells before it, this and the following cells have no padding
                ' and are vertically centered. Their text can sit lower than the top-aligned text
                ' on the left of the same row.
                text.AddContent(Riga(11).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent("  ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(4)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(6)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(5)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = styleData
                ' Offset 75, under "Colli", and right-aligned so the digits line up with the
                ' right-aligned total printed below them.
                text.AddContent(Riga(5).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(5)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.Style = styleData
                ' Offset 80, under "Peso". The value is printed as it comes from the list, not
                ' reformatted, so its format may differ from the summed total.
                text.AddContent(Riga(6).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(2)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleHeader
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(5)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleHeader
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleHeader
                text.AddContent(" ")

                ' Second row of the same shipment, with widths 12+3+7+3+17+3+8+4+10+2+6+5+5+2+5+8
                ' = 100. The bottom spacing of 10 is what visually separates one shipment from the
                ' next.
                row = tableBordero.AddRow()
                row.Spacings.Bottom = 10

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(12)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                ' The label is right-aligned into offsets 0 to 12, so it ends right against the
                ' bold service value at 12 to 15.
                text.AddContent("Tipo servizio: ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(3)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleHeader
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Element 7 is shown bold in a 3-unit cell. Longer values wrap or are squeezed
                ' within that narrow width.
                text.AddContent(Riga(7).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(7)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                text.AddContent("Cod. Tar: ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(3)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleHeader
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Offsets 22 to 25, bold like the service value. The label and value pair mirrors
                ' the "Tipo servizio" pair.
                text.AddContent(Riga(8).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(17)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Offset 25, width 17, under the first row's CAP/Località value.
                text.AddContent(Riga(4).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(3)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                text = cell.AddText()
                text.Style = styleData
                text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Offset 45, under "Rif. Numerico" and "Riferimento", filling the span left blank
                ' on the first row.
                text.AddContent(Riga(0).ToString())

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(4)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(10)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent("  ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(2)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(6)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(5)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(5)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleData
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(2)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleHeader
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(5)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleHeader
                text.AddContent(" ")

                cell = row.AddCell()
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                text = cell.AddText()
                text.Style = styleHeader
                text.AddContent(" ")

                ' The addition is late-bound on Object, so element 5 must convert to a number. A
                ' non-numeric string throws InvalidCastException; the exception is logged and
                ' rethrown, and the container keeps the rows already added. For example, colli
                ' values 3 and 2 give totColli = 5.
                totColli += Riga(5)
                ' Same conversion rule as for colli. Weights 10.5 and 4 give totPeso = 14.5.
                totPeso += Riga(6)
            Next


            ' Totals row, with widths 25+20+10+20+5+5+2+5+8 = 100. The offsets 75, 80, 85, 87 and
            ' 92 match the heading, so the totals land under Colli, Peso, MC, Pallet and
            ' Segnacolli.
            row = tableBordero.AddRow()
            row.Spacings.Top = 8

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(25)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(20)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(10)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(20)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            ' This cell spans offsets 55 to 75, so "Totali" sits just left of the two summed
            ' columns.
            text.AddContent("Totali")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            ' Only the cells from offset 75 onwards have a top border. The line therefore covers
            ' just the totals, not the whole row.
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = styleHeader
            text.AddContent(totColli.ToString())

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            text.Style = styleHeader
            ' Decimal.ToString uses the current culture. A sum of 14.5 can print as "14,5" under
            ' an Italian culture, and a sum of 14.50 keeps its two decimals.
            text.AddContent(totPeso.ToString())

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(2)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(5)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            text.AddContent(" ")

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            text = cell.AddText()
            text.Style = styleHeader
            ' The count is taken from ListaBolle itself, so it equals the number of processed
            ' items. Each item produced exactly two data rows, or the loop threw before reaching
            ' this point.
            text.AddContent("Spedizioni:" & ListaBolle.Count)

            ' The last row of the nested table is a full-width note. Top padding of 20 and bottom
            ' alignment keep it clear of the totals.
            row = tableBordero.AddRow()

            cell = row.AddCell()
            cell.Width = New Siberix.Report.RelativeWidth(100)
            cell.Paddings.All = 2
            cell.Paddings.Top = 20
            cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            text = cell.AddText()
            text.Style = styleData
            text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' The Note text is added as a single content block, with no trimming or formatting.
            text.AddContent(Note)

        Catch ex As Exception
            ' Logging uses the same Login as the company lookup, so the entry is tied to the
            ' current user.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the original exception with its stack trace intact. The caller
            ' sees the real failure, such as a cast error in the loop, and no new exception is
            ' raised in its place.
            Throw
        End Try
    End Sub

#End Region

End Class
