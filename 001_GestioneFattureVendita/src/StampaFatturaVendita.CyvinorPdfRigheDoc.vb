' Lays out the line-item part of a sales invoice PDF as Siberix report tables. One method fills a
' table's repeating header with seven titled columns. The other two append reference rows to a
' table. Each reference row puts text in the first cell only and adds six blank cells with the
' same relative widths (50, 4, 10, 11, 8, 12, 5) and right borders, so the vertical column lines
' continue through those rows. Column and row labels come from the shared Language dictionary and
' fall back to fixed Italian text when a key is missing. Every method catches its own exceptions
' and logs them with Utility.LogRecord and Login.Utente, so a failure leaves whatever rows were
' already added and is not passed to the caller.
Imports System.Data.Odbc
Imports Siberix.Report
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Report.Image
Imports Siberix.Report.Paragraph
Imports Siberix.Report.Attributes
Imports Siberix.Graphics
Imports System
Imports System.Globalization


Partial Public Class StampaFattura

#Region "Documento PDF"
    ''' <summary>
    ''' Builds the column titles inside the header of the given table rather than as a normal row,
    ''' so they are printed again on each page the table spans. The seven relative widths add up to
    ''' 100. The reference-row methods below reuse the same widths in the same order, so any change
    ''' here must be made there too or the columns will no longer line up.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            ' Bold 8pt Arial is used for every title cell, while the data rows below use a bold
            ' italic style.
            Dim StyleTitolo As New Text.Style(New Font("Arial", 8, FontStyle.Bold), Brushes.Black)

            ' Table and Row background setup
            Dim objBrush As New SolidColorBrush(New Color(128, 191, 231))
            ' The header is marked to repeat both here and again at the end of the method.
            Dim TitleHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
            TitleHeader.Repeat = True
            Dim CellIntestazione As Siberix.Report.Table.ICell = Nothing
            Dim TableTestataSottoscorta As Siberix.Report.Table.ITable = Nothing
            Dim RowTestataSottoscorta As Siberix.Report.Table.IRow = Nothing
            Dim CellTestataSottoscorta As Siberix.Report.Table.ICell = Nothing
            Dim ParText As Siberix.Report.Text.IText = Nothing

            ' The header holds a single cell that contains a nested table. All seven title cells
            ' live in one row of that nested table.
            CellIntestazione = TitleHeader.AddCell()

            TableTestataSottoscorta = CellIntestazione.AddTable()

            ' Zero spacing makes the adjacent cell borders touch, so neighbouring cells draw one
            ' shared line instead of a double one.
            TableTestataSottoscorta.Spacings.All = 0.0F
            RowTestataSottoscorta = TableTestataSottoscorta.AddRow()
            CellTestataSottoscorta = RowTestataSottoscorta.AddCell()
            CellTestataSottoscorta.Background.Brush = objBrush
            ' Widths are relative, not absolute. The description column takes 50 of the 100 total,
            ' which is half the row.
            CellTestataSottoscorta.Width = New RelativeWidth(50)
            ' Only this first cell draws a left border. Each later cell draws only its right and
            ' bottom borders, so every boundary between cells gets a single line.
            CellTestataSottoscorta.Borders.Right = New Border(Pens.Black)
            CellTestataSottoscorta.Borders.Left = New Border(Pens.Black)
            CellTestataSottoscorta.Borders.Bottom = New Border(Pens.Black)

            CellTestataSottoscorta.Paddings.Vertical = 3
            CellTestataSottoscorta.Paddings.Horizontal = 3
            CellTestataSottoscorta.Alignment.Vertical = Alignment.Middle
            ParText = CellTestataSottoscorta.AddText()
            ParText.Alignment.Horizontal = Alignment.Near
            ParText.Style = StyleTitolo
            ' The translation is used when the key exists. Otherwise the Italian default is
            ' printed. The same pattern is repeated for every column except the unit-of-measure
            ' one.
            If Language.ContainsKey("scammdoc_articolo") Then
                ParText.AddContent(Language.Item("scammdoc_articolo"))
            Else
                ParText.AddContent("articolo")
            End If

            CellTestataSottoscorta = RowTestataSottoscorta.AddCell()
            CellTestataSottoscorta.Background.Brush = objBrush
            CellTestataSottoscorta.Borders.Right = New Border(Pens.Black)
            CellTestataSottoscorta.Borders.Bottom = New Border(Pens.Black)
            ' This is the 4-unit unit-of-measure column, the narrowest in the table.
            CellTestataSottoscorta.Width = New RelativeWidth(4)
            CellTestataSottoscorta.Paddings.Vertical = 3
            CellTestataSottoscorta.Paddings.Horizontal = 3
            CellTestataSottoscorta.Alignment.Vertical = Alignment.Middle
            ParText = CellTestataSottoscorta.AddText()
            ParText.Alignment.Horizontal = Alignment.Center
            ParText.Style = StyleTitolo
            ' Unlike the other titles, this label is fixed and is not looked up in Language.
            ParText.AddContent("um")

            CellTestataSottoscorta = RowTestataSottoscorta.AddCell()
            CellTestataSottoscorta.Background.Brush = objBrush
            CellTestataSottoscorta.Borders.Right = New Border(Pens.Black)
            CellTestataSottoscorta.Borders.Bottom = New Border(Pens.Black)
            CellTestataSottoscorta.Width = New RelativeWidth(10)
            CellTestataSottoscorta.Paddings.Vertical = 3
            CellTestataSottoscorta.Paddings.Horizontal = 3
            CellTestataSottoscorta.Alignment.Vertical = Alignment.Middle
            ParText = CellTestataSottoscorta.AddText()
            ParText.Alignment.Horizontal = Alignment.Center
            ParText.Style = StyleTitolo
            If Language.ContainsKey("scammdoc_quantita") Then
                ParText.AddContent(Language.Item("scammdoc_quantita"))
            Else
                ParText.AddContent("quantità")
            End If

            CellTestataSottoscorta = RowTestataSottoscorta.AddCell()
            CellTestataSottoscorta.Background.Brush = objBrush
            CellTestataSottoscorta.Borders.Right = New Border(Pens.Black)
            CellTestataSottoscorta.Borders.Bottom = New Border(Pens.Black)

            CellTestataSottoscorta.Width = New RelativeWidth(11)
            CellTestataSottoscorta.Paddings.Vertical = 3
            CellTestataSottoscorta.Paddings.Horizontal = 3
            CellTestataSottoscorta.Alignment.Vertical = Alignment.Middle
            ParText = CellTestataSottoscorta.AddText()
            ParText.Alignment.Horizontal = Alignment.Center
            ParText.Style = StyleTitolo
            If Language.ContainsKey("scammdoc_prezzo") Then
                ParText.AddContent(Language.Item("scammdoc_prezzo"))
            Else
                ParText.AddContent("prezzo")
            End If


            CellTestataSottoscorta = RowTestataSottoscorta.AddCell()
            CellTestataSottoscorta.Background.Brush = objBrush
            CellTestataSottoscorta.Borders.Right = New Border(Pens.Black)
            CellTestataSottoscorta.Borders.Bottom = New Border(Pens.Black)

            CellTestataSottoscorta.Width = New RelativeWidth(8)
            CellTestataSottoscorta.Paddings.Vertical = 3
            CellTestataSottoscorta.Paddings.Horizontal = 3
            CellTestataSottoscorta.Alignment.Vertical = Alignment.Middle
            ParText = CellTestataSottoscorta.AddText()
            ParText.Alignment.Horizontal = Alignment.Center
            ParText.Style = StyleTitolo
            If Language.ContainsKey("scammdoc_sconti") Then
                ParText.AddContent(Language.Item("scammdoc_sconti"))
            Else
                ParText.AddContent("sconti")
            End If

            CellTestataSottoscorta = RowTestataSottoscorta.AddCell()
            CellTestataSottoscorta.Background.Brush = objBrush
            CellTestataSottoscorta.Borders.Bottom = New Border(Pens.Black)
            CellTestataSottoscorta.Borders.Right = New Border(Pens.Black)

            ' This 12-unit column is the widest after the description column. It holds the
            ' net-amount title.
            CellTestataSottoscorta.Width = New RelativeWidth(12)
            CellTestataSottoscorta.Paddings.Vertical = 3
            CellTestataSottoscorta.Paddings.Horizontal = 3
            CellTestataSottoscorta.Alignment.Vertical = Alignment.Middle
            ParText = CellTestataSottoscorta.AddText()
            ParText.Alignment.Horizontal = Alignment.Center
            ParText.Style = StyleTitolo
            If Language.ContainsKey("scammdoc_importonetto") Then
                ParText.AddContent(Language.Item("scammdoc_importonetto"))
            Else
                ParText.AddContent("importo netto")
            End If

            CellTestataSottoscorta = RowTestataSottoscorta.AddCell()
            CellTestataSottoscorta.Background.Brush = objBrush
            CellTestataSottoscorta.Borders.Bottom = New Border(Pens.Black)
            CellTestataSottoscorta.Borders.Right = New Border(Pens.Black)
            ' This last 5-unit column brings the total to 100 (50+4+10+11+8+12+5).
            CellTestataSottoscorta.Width = New RelativeWidth(5)
            CellTestataSottoscorta.Paddings.Vertical = 3
            CellTestataSottoscorta.Paddings.Horizontal = 3
            CellTestataSottoscorta.Alignment.Vertical = Alignment.Middle
            ParText = CellTestataSottoscorta.AddText()
            ParText.Alignment.Horizontal = Alignment.Center
            ParText.Style = StyleTitolo
            If Language.ContainsKey("scammdoc_iva") Then
                ParText.AddContent(Language.Item("scammdoc_iva"))
            Else
                ParText.AddContent("iva")
            End If

            ' Repeat is set a second time here, after all cells exist, matching the assignment
            ' made at the start.
            TitleHeader.Repeat = True

        Catch ex As Exception

            ' Any failure, including one in the Language lookup, is logged and swallowed. The
            ' caller continues with a header that may be only partly built.
            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub


    ''' <summary>
    ''' Appends one row that cites a sales delivery note, loaded by its key through the open ODBC
    ''' connection, formatted to match the seven columns of the header.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ChiaveDDT As Integer)
        Try
            Dim WMtypFunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
            Dim TestataDDTVendita As PWKernel.FunzioniDDTVendita.TestataDDTVendita = Nothing

            ' The delivery-note header is fetched using the key passed in by the caller.
            TestataDDTVendita = WMtypFunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
            ' A non-positive key is treated as "not found". The exception raised here is caught by
            ' this method's own handler, so it is only logged and no row is added.
            If TestataDDTVendita.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita")
            End If

            ' The Italic font is made bold on the next line, so the reference text prints bold
            ' italic.
            Dim StyleDatiBold As New Text.Style(New Font("Arial", 8, FontStyle.Italic), Brushes.Black)
            StyleDatiBold.Font.Bold = True

            ' The row is added before the date is parsed. If ParseExact later throws, the catch
            ' logs it after this row and its first cell already exist.
            Dim RowDatiProssNumFatt As Siberix.Report.Table.IRow = Table.AddRow
            'Intestazione Riferimenti Articoli
            'CELLA 1
            Dim Cell As Siberix.Report.Table.ICell = RowDatiProssNumFatt.AddCell
            ' The width must equal the 50 used for the first header column so that the borders
            ' align with the header.
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)
            ' A top padding of 8 against 3 elsewhere leaves a gap above the reference line,
            ' setting it apart from the rows before it.
            Cell.Paddings.Top = 8
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            Dim objText As Siberix.Report.Text.IText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Near
            objText.Style = StyleDatiBold
            Dim K As String = ""
            ' The label key and its "Nostra DDT" fallback work the same way as the header titles.
            If Language.ContainsKey("Scammdoc_riferimentiddt") Then
                K = Language.Item("Scammdoc_riferimentiddt")
            Else
                K = "Nostra DDT"
            End If

            K &= ": "
            ' The result is built with doubled spaces. For example, NumeroDDT 125 gives "Nostra
            ' DDT:  125 Del " followed by the date.
            K = K & " " & TestataDDTVendita.NumeroDDT & " "
            If Language.ContainsKey("Scammdoc_del") Then
                K = K & Language.Item("Scammdoc_del")
            Else
                K = K & "Del"
            End If
            ' DataDDT must be exactly eight digits in yyyyMMdd form. It is re-printed as
            ' dd/MM/yyyy. Any other form makes ParseExact throw, and the catch then logs it.
            K = K & " " & Date.ParseExact(TestataDDTVendita.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            objText.AddContent(K)


            'CELLA 2
            Cell = RowDatiProssNumFatt.AddCell
            ' The following six cells carry no data. They exist only to keep one cell per column
            ' with a right border, so the vertical lines continue through this row.
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(4)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Center
            objText.Style = StyleDatiBold
            ' This cell gets a single space while the others get an empty string. Both appear
            ' blank on the page.
            objText.AddContent(" ")
            'CELLA 3
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")

            'CELLA 4
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(11)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")

            'CELLA 4.5
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")

            'CELLA 5
            Cell = RowDatiProssNumFatt.AddCell
            ' These widths (12, then 5 below) must match the header's net-amount and VAT columns.
            Cell.Width = New RelativeWidth(12)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")


            'CELLA 6
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Width = New RelativeWidth(5)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")

        Catch ex As Exception
            ' The missing-header case and any parsing or layout error both end here. They are
            ' logged only.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a reference row for an invoice line. After it come an optional offer row and an
    ''' optional job row, in that fixed order, and each of them fills the first column only.
    ''' </summary>
    Private Sub Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, Commessa As String, Offerta As String)
        Try
            ' This is the same bold italic 8pt style used for the delivery-note row.
            Dim StyleDatiBold As New Text.Style(New Font("Arial", 8, FontStyle.Italic), Brushes.Black)
            StyleDatiBold.Font.Bold = True

            ' This first row is always added, even when the line has no reference text, so a blank
            ' spacer row with borders appears.
            Dim RowDatiProssNumFatt As Siberix.Report.Table.IRow = Table.AddRow
            'Intestazione Riferimenti Articoli
            'CELLA 1
            Dim Cell As Siberix.Report.Table.ICell = RowDatiProssNumFatt.AddCell
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Left = New Border(Pens.Black)
            Cell.Borders.Right = New Border(Pens.Black)
            ' Only the first row gets the 8-unit top padding. The offer and job rows use 1, so
            ' they sit tight under it.
            Cell.Paddings.Top = 8
            Cell.Paddings.Bottom = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            Dim objText As Siberix.Report.Text.IText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Near
            objText.Style = StyleDatiBold
            Dim K As String = ""

            ' If() turns a Nothing reference into "" before Trim, so a null reference counts as
            ' blank and is not passed on.
            If If(RigaFattura.Riferimenti, "").Trim <> "" Then
                ' The reference text goes through Utility.ValidateString with the AlphaNumeric
                ' match type before it is printed.
                K &= Utility.ValidateString(RigaFattura.Riferimenti, TelnoVan.TelnoVan.MatchType.AlphaNumeric)
                K &= " "
                ' The date is added only when Utility.IsDate accepts DataRiferimenti. Otherwise
                ' only the reference text is printed.
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    ' Because of the space appended above, the result reads with two spaces before
                    ' "del". ParseExact still needs the yyyyMMdd form to succeed.
                    K &= " " & "del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If
            ' K is empty when there is no reference, which leaves the first cell blank.
            objText.AddContent(K)


            'CELLA 2
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(4)
            ' The padding of 1 in these filler cells keeps the row compact, unlike the 3 used in
            ' the delivery-note row.
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Center
            objText.Style = StyleDatiBold
            objText.AddContent(" ")
            'CELLA 3
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")

            'CELLA 4
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(11)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")

            'CELLA 4.5
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")

            'CELLA 5
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Width = New RelativeWidth(12)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")


            'CELLA 6
            Cell = RowDatiProssNumFatt.AddCell
            Cell.Width = New RelativeWidth(5)
            Cell.Borders.Right = New Border(Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Middle
            objText = Cell.AddText
            objText.Alignment.Horizontal = Alignment.Far
            objText.Style = StyleDatiBold
            objText.AddContent("")

            ' In VB, a Nothing string equals "", so both Nothing and empty skip the offer row.
            If Offerta <> "" Then

                RowDatiProssNumFatt = Table.AddRow
                'Intestazione Riferimenti Articoli
                'CELLA 1
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Border(Pens.Black)
                Cell.Borders.Right = New Border(Pens.Black)
                ' A top padding of 1 keeps this row close under the reference row above it.
                Cell.Paddings.Top = 1
                Cell.Paddings.Bottom = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Near
                objText.Style = StyleDatiBold
                ' The "Nostra offerta" prefix is fixed text and is not looked up in Language,
                ' unlike the delivery-note labels.
                objText.AddContent("Nostra offerta " & Offerta)


                'CELLA 2
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(4)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Center
                objText.Style = StyleDatiBold
                objText.AddContent(" ")
                'CELLA 3
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")

                'CELLA 4
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(11)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")

                'CELLA 4.5
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")

                'CELLA 5
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Width = New RelativeWidth(12)
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")


                'CELLA 6
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Width = New RelativeWidth(5)
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")

            End If


            ' Like the offer check, this also skips when Commessa is Nothing. When present, the
            ' job row is always placed after the offer row.
            If Commessa <> "" Then

                RowDatiProssNumFatt = Table.AddRow
                'Intestazione Riferimenti Articoli
                'CELLA 1
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Border(Pens.Black)
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Top = 1
                Cell.Paddings.Bottom = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Near
                objText.Style = StyleDatiBold
                ' The "Nostra commessa" prefix is also fixed and not translated.
                objText.AddContent("Nostra commessa " & Commessa)


                'CELLA 2
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(4)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Center
                objText.Style = StyleDatiBold
                objText.AddContent(" ")
                'CELLA 3
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")

                'CELLA 4
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(11)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")

                'CELLA 4.5
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Width = New RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")

                'CELLA 5
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Width = New RelativeWidth(12)
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")


                'CELLA 6
                Cell = RowDatiProssNumFatt.AddCell
                Cell.Width = New RelativeWidth(5)
                Cell.Borders.Right = New Border(Pens.Black)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Middle
                objText = Cell.AddText
                objText.Alignment.Horizontal = Alignment.Far
                objText.Style = StyleDatiBold
                objText.AddContent("")

            End If

        Catch ex As Exception
            ' Errors are logged and swallowed, so rows already added stay in the table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region

End Class
