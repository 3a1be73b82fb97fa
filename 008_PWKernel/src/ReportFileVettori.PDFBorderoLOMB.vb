' Builds carrier dispatch-list PDFs with the Siberix report library. The list builder fills a
' container it is given with a master table. The master table's header repeats a logo on each
' page, and its rows hold, in order, a title, a list table with a repeating column header, a
' totals box, a notes row and a pickup and signature row. The other path is a public function that
' sets Language and creates a report. It calls a private builder that adds an A4 portrait section,
' its footer and a named container, then fills that container and publishes the report to a fixed
' file name. The builders log and rethrow, and only the public function turns a failure into an
' empty string.
Imports Siberix.Report
Imports Siberix.Graphics

Imports TelnoVan.TelnoVan

Imports Siberix.Report.Writers

Partial Public Class ReportFileVettori

#Region "BORDERO' LOMBARDA"

    ''' <summary>
    ''' Fills the given container with the dispatch list, totals, notes, pickup date and signature
    ''' box. Each entry of ListaBolle must be an ArrayList holding number (0), date as yyyyMMdd text
    ''' (1), customer (2), address (3), parcels (4) and weight (5). Any error is logged and
    ''' rethrown, so the caller can tell a complete list from a partial one.
    ''' </summary>
    Public Sub GeneraContainerPDFBordero_LOMB(ByRef container As Siberix.Report.IContainer, ListaBolle As ArrayList, Note As String, RigheLibere As ArrayList)
        ' All layout, date parsing and header lookups run inside this Try, so any failure from
        ' them reaches the single catch at the end.
        Try
            ' One instance is built with the current Login and reused for every header lookup in
            ' the first loop.
            Dim FunzioniDDT As New FunzioniDDTVendita(Login)

            ' Both totals add up over both loops. For list entries the total weight uses item 5 of
            ' each entry, not the PesoLordo value that the row's weight cell shows. For example,
            ' entries with 3 and 2 parcels give TotColli 5 before any free rows.
            Dim TotColli As Integer = 0
            Dim TotPeso As Decimal = 0

            ' This style sets only an 8-point font and a black brush, and each text sets its own
            ' alignment afterwards, so the same style serves centred headings and left-aligned
            ' cells.
            Dim StyleNormalRight As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Font("Arial", 8), Brushes.Black)
            ' Light fill used only behind the seven column headings.
            Dim BackGroundHeader As SolidColorBrush = New SolidColorBrush(New Color(235, 234, 219))
            ' Larger 12-point style used only for the title line.
            Dim StyleNormalBold As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Font("Arial", 12), Brushes.Black)

            '-------------------- TABELLA 1 PRINCIPALE -------------------------
            Dim TabellaMaster As Siberix.Report.Table.ITable = container.AddTable()
            ' Header.Repeat makes the logo cell appear at the top of every page that the master
            ' table spans.
            TabellaMaster.Paddings.Horizontal = 20
            TabellaMaster.Paddings.Bottom = 5
            TabellaMaster.Header.Repeat = True
            TabellaMaster.Header.Spacings.Top = 10
            TabellaMaster.Header.Spacings.Bottom = 5

            ' The master header has one full-width cell, which holds only the logo.
            Dim Mastercell As Siberix.Report.Table.ICell = TabellaMaster.Header.AddCell
            Mastercell.Width = New Siberix.Report.RelativeWidth(100)

            ' The logo is read from the thumbnail folder and added only if the file exists, so a
            ' missing logo leaves the header cell empty instead of raising an error.
            Dim PathLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Thumb, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If System.IO.File.Exists(PathLogo) Then
                Dim LogoBordero As Image = New Image(PathLogo)
                Dim immagine_piccola As Siberix.Report.IImage = Mastercell.AddImage(LogoBordero)
                immagine_piccola.Width = New Siberix.Report.FixedWidth(100)
                immagine_piccola.Height = New Siberix.Report.FixedHeight(50)
            End If

            'TABELLA 1 RIGA 1 
            Dim MasterRow1 As Siberix.Report.Table.IRow = TabellaMaster.AddRow
            ' This first master row holds two nested tables: one for the title line, then the
            ' bordered list.
            Mastercell = MasterRow1.AddCell
            Mastercell.Width = New Siberix.Report.RelativeWidth(100)

            'TABELLA 2 CONTENUTA ALLA TABELLA 1
            Dim TabellaInterna As Siberix.Report.Table.ITable = Mastercell.AddTable()

            'TABELLA 2 RIGA 0 DATA STAMPAZIONE
            Dim RowData As Siberix.Report.Table.IRow = TabellaInterna.AddRow
            ' The fixed height of 80 leaves space between the title and the list that follows.
            RowData.Height = New Siberix.Report.FixedHeight(80)
            Dim CellData As Siberix.Report.Table.ICell = RowData.AddCell
            Dim Text As Siberix.Report.Text.IText = CellData.AddText()
            Text.Style = StyleNormalBold
            ' The title shows the print date, not the date of any entry.
            Text.AddContent("Elenco bolle in invio " + Date.Now.ToString("dd/MM/yyyy"))

            ' The list table draws borders only on its top, left and bottom. The right edge and
            ' the inner grid come from the right and bottom borders set on every cell.
            Dim TabellaEsterna As Siberix.Report.Table.ITable = Mastercell.AddTable()
            TabellaEsterna.Borders.Top = New Siberix.Report.Border(Pens.Black)
            TabellaEsterna.Borders.Left = New Siberix.Report.Border(Pens.Black)
            TabellaEsterna.Borders.Bottom = New Siberix.Report.Border(Pens.Black)

            ' The divider row, 15 high, carries the continuation text for when the list runs past
            ' one page.
            Dim MyDivider As Siberix.Report.Table.IDivider = TabellaEsterna.Divider
            MyDivider.Height = New Siberix.Report.FixedHeight(15)
            MyDivider.Inner = True

            Dim cella As Siberix.Report.Table.ICell = MyDivider.AddCell
            Dim cella_text As Siberix.Report.Text.IText

            cella.Borders = New Siberix.Report.Borders(Pens.Black)
            cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            cella_text = cella.AddText()
            cella_text.Style = StyleNormalRight
            cella_text.Alignment = Siberix.Report.TextAlignment.Center

            cella_text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            ' The column header repeats on each page. The seven relative widths, 8, 8, 25, 35, 8,
            ' 8 and 8, add up to 100. Every data row below must add its cells in this order with
            ' the same widths, or the columns will not line up.
            TabellaEsterna.Header.Repeat = True
            Dim cell As Siberix.Report.Table.ICell = TabellaEsterna.Header.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            cell.Background.Brush = BackGroundHeader
            cell.Paddings.All = 5
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim cellatext As Siberix.Report.Text.IText = cell.AddText()
            cellatext.Style = StyleNormalRight
            cellatext.AddContent("Bolla")
            cellatext.Alignment = Siberix.Report.TextAlignment.Center

            cell = TabellaEsterna.Header.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            cell.Background.Brush = BackGroundHeader
            cell.Paddings.All = 5
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            cellatext = cell.AddText()
            cellatext.Style = StyleNormalRight
            cellatext.AddContent("Data")
            cellatext.Alignment = Siberix.Report.TextAlignment.Center

            cell = TabellaEsterna.Header.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(25)
            cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            cell.Background.Brush = BackGroundHeader
            cell.Paddings.All = 5
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            cellatext = cell.AddText()
            cellatext.Style = StyleNormalRight
            cellatext.AddContent("Cliente")
            cellatext.Alignment = Siberix.Report.TextAlignment.Center

            cell = TabellaEsterna.Header.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(35)
            cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            cell.Background.Brush = BackGroundHeader
            cell.Paddings.All = 5
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            cellatext = cell.AddText()
            cellatext.Style = StyleNormalRight
            cellatext.AddContent("Indirizzo")
            cellatext.Alignment = Siberix.Report.TextAlignment.Center

            cell = TabellaEsterna.Header.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            cell.Background.Brush = BackGroundHeader
            cell.Paddings.All = 5
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            cellatext = cell.AddText()
            cellatext.Style = StyleNormalRight
            cellatext.AddContent("N.Colli")
            cellatext.Alignment = Siberix.Report.TextAlignment.Center

            cell = TabellaEsterna.Header.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            cell.Background.Brush = BackGroundHeader
            cell.Paddings.All = 5
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            cellatext = cell.AddText()
            cellatext.Style = StyleNormalRight
            cellatext.AddContent("Peso Lordo")
            cellatext.Alignment = Siberix.Report.TextAlignment.Center

            ' Last heading column. The volume values below it come from the looked-up header, not
            ' from the entry itself.
            cell = TabellaEsterna.Header.AddCell
            cell.Width = New Siberix.Report.RelativeWidth(8)
            cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
            cell.Background.Brush = BackGroundHeader
            cell.Paddings.All = 5
            cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            cellatext = cell.AddText()
            cellatext.Style = StyleNormalRight
            cellatext.AddContent("Volume")
            cellatext.Alignment = Siberix.Report.TextAlignment.Center

            ' Each entry is cast to ArrayList, so an entry of another type raises
            ' InvalidCastException. An empty list gives only the headings, and both totals stay at
            ' zero.
            For Each Bolla As ArrayList In ListaBolle

                Dim row As Siberix.Report.Table.IRow = TabellaEsterna.AddRow

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Item 0 is printed as text and is also the number passed to the header lookup
                ' below.
                cellatext.AddContent(Bolla(0).ToString())

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Item 1 must be exactly eight digits in year, month, day order. Any other text
                ' makes ParseExact throw a FormatException and stops the build. The date is shown
                ' again as day/month/year.
                cellatext.AddContent(Date.ParseExact(Bolla(1), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(25)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                cellatext.AddContent(Bolla(2).ToString())

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(35)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                cellatext.AddContent(Bolla(3).ToString())


                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Parcels are printed as given. The same item 4 is added to TotColli at the end of
                ' the loop.
                cellatext.AddContent(Bolla(4).ToString())

                ' The header is looked up by the number and date of the note. A key of zero or
                ' less means no note was found, and the exception ends the whole build. Rows
                ' already added stay in the container, and the catch below logs and rethrows the error.
                Dim TestataBolla As FunzioniDDTVendita.TestataDDTVendita = FunzioniDDT.RecuperaTestataDDTVenditaDaNumDDT(Bolla(0).ToString(), Bolla(1))
                If TestataBolla.Chiave <= 0 Then
                    Throw New Exception("er_recuperaddt_" & Bolla(0).ToString() & "_" & Bolla(1).ToString())
                End If
                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Weight and volume are taken from the looked-up header record, which is why the
                ' lookup has to succeed before these two cells are added.
                cellatext.AddContent(TestataBolla.PesoLordo)

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                cellatext.AddContent(TestataBolla.TotaleVolume)

                ' Item 4 and item 5 are Object values converted implicitly when added. A value
                ' that is not numeric throws, and the build stops.
                TotColli += Bolla(4)
                TotPeso += Bolla(5)
            Next

            ' Free rows are added after all list entries, with the same seven-column layout.
            ' RigheLibere must not be Nothing, and each of its items must be a RigaBorderoLibera.
            ' An empty list adds no rows.
            For Each Riga As FunzioniInvioDocumenti.RigaBorderoLibera In RigheLibere
                Dim row As Siberix.Report.Table.IRow = TabellaEsterna.AddRow

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' A number of "0", even with spaces around it, gives an empty cell. Every other
                ' value, including an empty string, is printed as it is. A null number is treated
                ' as empty only for this test.
                If If(Riga.NumeroDDT, "").Trim() <> "0" Then
                    cellatext.AddContent(Riga.NumeroDDT)
                Else
                    cellatext.AddContent("")
                End If

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' The free row's date follows the same eight-digit rule as list entries and throws
                ' on any other format.
                cellatext.AddContent(Date.ParseExact(Riga.DataDDT, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(25)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Free rows carry a customer code, not a name. The name is looked up by that code
                ' in the an_enti table of the company database before it is printed.
                Dim RagSocCliente As String = Utility.GetCodeValue(Login.DBAziendaString, "an_enti", Riga.Cliente, "CODICE", "RAGIONE", True, Nothing, "")
                cellatext.AddContent(RagSocCliente)

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(35)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                cellatext.AddContent(Riga.Indirizzo)

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                ' Parcels are shown rounded to whole numbers. Math.Round uses round-half-to-even
                ' by default, so 2.5 shows as 2 and 3.5 as 4. The total below adds the unrounded
                ' value.
                cellatext.AddContent(Math.Round(Riga.Colli, 0))

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                cellatext.AddContent(Riga.PesoLordo)

                cell = row.AddCell
                cell.Width = New Siberix.Report.RelativeWidth(8)
                cell.Borders.Right = New Siberix.Report.Border(Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
                cell.Paddings.All = 2
                cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

                cellatext = cell.AddText()
                cellatext.Style = StyleNormalRight
                cellatext.Alignment.Horizontal = Siberix.Report.Alignment.Left
                cellatext.AddContent(Riga.Volume)

                ' Free rows add their own Colli and PesoLordo to the same totals as the list
                ' entries.
                TotColli += Riga.Colli
                TotPeso += Riga.PesoLordo

            Next

            '------------------------------------------------------------------------

            '--------------------- AGGIUNTA TABELLA TOTALI -----------------------
            Dim row1 As Siberix.Report.Table.IRow = TabellaMaster.AddRow
            Dim cell1 As Siberix.Report.Table.ICell = row1.AddCell
            cell1.Width = New Siberix.Report.RelativeWidth(100)
            Dim TabellaInterna1 As Siberix.Report.Table.ITable = cell1.AddTable()
            TabellaInterna1.Borders.Left = New Siberix.Report.Border(Pens.Black)

            Dim RowEmpty As Siberix.Report.Table.IRow = TabellaInterna1.AddRow
            Dim CellEmpty As Siberix.Report.Table.ICell = RowEmpty.AddCell
            CellEmpty.Width = New Siberix.Report.RelativeWidth(100)
            CellEmpty.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CellEmpty.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CellEmpty.Paddings.All = 2
            CellEmpty.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Dim CellEmptyText As Siberix.Report.Text.IText = CellEmpty.AddText()
            CellEmptyText.Style = StyleNormalRight
            CellEmptyText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' The parcel total is joined to the label as a plain integer, with no number
            ' formatting.
            CellEmptyText.AddContent("Numero colli : " & TotColli)

            RowEmpty = TabellaInterna1.AddRow
            CellEmpty = RowEmpty.AddCell
            CellEmpty.Width = New Siberix.Report.RelativeWidth(100)
            CellEmpty.Borders.Right = New Siberix.Report.Border(Pens.Black)
            CellEmpty.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CellEmpty.Paddings.All = 2
            CellEmpty.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            CellEmptyText = CellEmpty.AddText()
            CellEmptyText.Style = StyleNormalRight
            CellEmptyText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' Format "N" uses the current culture with two decimals. For example, 1234.5 gives
            ' "1,234.50" under an English culture and "1.234,50" under an Italian one.
            CellEmptyText.AddContent("Peso della spedizione : " & TotPeso.ToString("N") + " KG")

            ' A further master row holds the notes and the signature line below the totals.
            Dim row2 As Siberix.Report.Table.IRow = TabellaMaster.AddRow
            Dim cell2 As Siberix.Report.Table.ICell = row2.AddCell
            cell2.Width = New Siberix.Report.RelativeWidth(100)
            Dim TabellaInterna2 As Siberix.Report.Table.ITable = cell2.AddTable()
            Dim RowNote As Siberix.Report.Table.IRow = TabellaInterna2.AddRow
            Dim cellNote As Siberix.Report.Table.ICell = RowNote.AddCell
            cellNote.Width = New Siberix.Report.RelativeWidth(100)
            cellNote.Paddings.All = 2
            cellNote.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim cellTextNote As Siberix.Report.Text.IText = cellNote.AddText()
            cellTextNote.Style = StyleNormalRight
            cellTextNote.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' The notes text is printed as passed in, in one full-width cell aligned to the top.
            cellTextNote.AddContent(Note)

            ' Two half-width cells of fixed height 30. The left one shows today's date as the
            ' pickup date, and the right one shows the signature label centred above blank space.
            Dim RowFirma As Siberix.Report.Table.IRow = TabellaInterna2.AddRow
            Dim cellFirma As Siberix.Report.Table.ICell = RowFirma.AddCell
            cellFirma.Width = New Siberix.Report.RelativeWidth(50)
            cellFirma.Height = New Siberix.Report.FixedHeight(30)
            cellFirma.Paddings.All = 2
            cellFirma.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim cellTextFirma As Siberix.Report.Text.IText = cellFirma.AddText()
            cellTextFirma.Style = StyleNormalRight
            cellTextFirma.Alignment.Horizontal = Siberix.Report.Alignment.Left
            cellTextFirma.AddContent("Data Ritiro merce : " + Date.Now.ToString("dd/MM/yyyy"))

            cellFirma = RowFirma.AddCell
            cellFirma.Width = New Siberix.Report.RelativeWidth(50)
            cellFirma.Height = New Siberix.Report.FixedHeight(30)
            cellFirma.Paddings.All = 2
            cellFirma.Alignment.Vertical = Siberix.Report.Alignment.Top
            cellTextFirma = cellFirma.AddText()
            cellTextFirma.Style = StyleNormalRight
            cellTextFirma.Alignment.Horizontal = Siberix.Report.Alignment.Center
            cellTextFirma.AddContent("Firma")

        Catch ex As Exception
            ' The bare Throw rethrows the same exception and keeps its original stack trace, so
            ' callers see where the failure actually happened.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

#End Region

#Region "BORDERO' BWAY"

    ''' <summary>
    ''' Returns the published PDF's path after passing it through Utility.CryptData, or an empty
    ''' string when anything fails. The Italian dictionary at IndirizzoDictionary is loaded first,
    ''' and every call writes to the same file name.
    ''' </summary>
    Public Function GeneraFileBordero_BWAY(CodMittente As String, ListaBolle As ArrayList, Note As String, IndirizzoDictionary As String) As String

        Try
            ' Language is set on the instance before any layout code runs.
            Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")

            Dim strFileName As String
            ' The target path is the Valori folder plus the fixed name ElencoBolle.pdf.
            strFileName = Utility.CreatePath(TypePath.Valori, "GENERIC", "", "", 0, "") & "ElencoBolle.pdf"

            Dim report As Siberix.Report.Report = New Siberix.Report.Report()
            ' This builder logs and rethrows its own errors, so after a failure there Publish
            ' is skipped and an empty string is returned.
            GeneraDocumentoPDF_BorderoBWAY(report, CodMittente, ListaBolle, Note)

            ' Publish is reached only after the whole document has been built, so a PDF is written
            ' only when the build finished without an exception.
            report.Publish(strFileName, Siberix.Report.FileFormat.Pdf)

            ' The caller receives the encrypted form of the path, not the plain path.
            GeneraFileBordero_BWAY = Utility.CryptData(strFileName)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure, whether in loading the dictionary, building or publishing, ends here
            ' with an empty result. Callers have to check for "" rather than catch an exception.
            GeneraFileBordero_BWAY = ""
        End Try

        Return GeneraFileBordero_BWAY
    End Function

    ''' <summary>
    ''' The report is only extended with a new section here, not replaced, even though it is passed
    ''' ByRef.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_BorderoBWAY(ByRef Report As Siberix.Report.Report, CodMittente As String, ListaBolle As ArrayList, Note As String)
        Try
            Dim Section As Siberix.Report.Section.ISection
            Dim container As Siberix.Report.IContainer

            ' creazione di una sezione e impostazione pagesize


            Section = Report.AddSection()
            ' The section uses A4 portrait, and the container below fills the space on that page
            ' size.
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' The footer is set on the section before the data container is added.
            GeneraDocumentoPDF_Footer(Section)

            ' The content goes into a container named "ContainerDati". It is filled by the
            ' carrier-specific container builder with the same sender code, list and notes.
            container = Section.AddContainer("ContainerDati")
            GeneraContainerPDFBordero_BWAY(container, CodMittente, ListaBolle, Note)


        Catch ex As Exception
            ' The rethrown exception is caught and logged again by GeneraFileBordero_BWAY, so one
            ' failure here produces at least two log records.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

#End Region

End Class
