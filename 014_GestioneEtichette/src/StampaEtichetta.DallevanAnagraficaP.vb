' Builds one product sheet page inside a shared Siberix report for one label request.
' Stampa_DALLEVAN_ANAGRAFICAP first reads its data from the ODBC connection: the product record
' through FunzioniProdotti, the product's category links, and the two publication dates from
' an_prod_pagg. It then adds an A5 landscape section holding one full-page table with two cells.
' The first cell is a fixed-width column for the front image thumbnail. The second holds a nested
' two-column table of labels and values, and that table ends with the product code printed as a
' barcode. Description lookups for type, categories, class and brand, and the image file read,
' happen while the page is being filled. The class-level Login supplies the company filter, the
' root path for image files and the user recorded in the error log.
Imports PWKernel
Imports Siberix.Report
Imports Siberix.Graphics
Imports System.Globalization
Imports System.Collections.specialized
Imports System.Data.Odbc
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text

Partial Public Class StampaEtichetta

    ''' <summary>
    ''' Adds one A5 landscape page for Etichetta.CodiceProdotto to Report. Errors are logged and not
    ''' rethrown, so the caller goes on with the other labels. A failure before AddSection adds no
    ''' page, and a later one leaves a partly filled page in the report.
    ''' </summary>
    Private Sub Stampa_DALLEVAN_ANAGRAFICAP(ByRef DBData As Odbc.OdbcConnection, _
                                            ByRef Report As Siberix.Report.Report, _
                                            ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, _
                                            ByVal IndirizzoCartellaFont As String)

        ' One Try covers every step, so an exception in any row also drops every row after it, not
        ' only the value that failed.
        Try
            ' M is used only to read the front image's document record. F serves the product, its
            ' category links and the image document id. Both are built from the class-level Login.
            Dim M As New FunzioniDocumentale(Login)
            Dim F As New PWKernel.FunzioniProdotti(Login)

            ' Every value on the page comes from this Prodotto. Codice and Descrizione are shown
            ' directly, and TipoProdotto, ClasseMerceologica and Marca are used as keys for
            ' description lookups.
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = F.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            ' A product that is not found comes back with an empty or null Codice. Throwing here
            ' stops before any page is added.
            If If(Prodotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
            ' The list is read by position. Items 0, 1 and 2 fill category levels 1 to 3, further
            ' items are not shown, and missing ones leave the cell blank.
            Dim Categorie As ArrayList = F.RecuperaLegameCategorieDaCodiceProdotti(DBData, Prodotto.Codice, "TC001", "")

            ' 0 marks a date that was not found. It reaches the date rows as the text "0" through
            ' CStr, and those rows rely on Utility.IsDate to leave the cell blank for it.
            Dim PubblicatoDa As Integer = 0
            Dim PubblicatoA As Integer = 0
            ' Only rows with an empty STATO for the two publication fields are read. VALORE is
            ' expected to hold an integer date in yyyyMMdd form.
            Dim SQL As String = "SELECT * FROM an_prod_pagg WHERE DITTA=? AND STATO='' and (CAMPO='PUBBLICATOA' OR CAMPO='PUBBLICATODA') AND CODICEPRODOTTO=?"
            ' Fill opens the connection when it is closed and closes it again afterwards. A
            ' connection that is already open is left open.
            Dim DataReader As New OdbcDataAdapter(SQL, DBData)
            ' ODBC binds ? placeholders by position, not by name, so these two AddWithValue calls
            ' must stay in the same order as the ? marks in SQL: company first, product code
            ' second.
            DataReader.SelectCommand.Parameters.AddWithValue("DITTA", Login.Azienda)
            DataReader.SelectCommand.Parameters.AddWithValue("CODICEPRODOTTO", Prodotto.Codice)
            ' The result table is filled once and read only by the loop below.
            Dim DataTable As New DataTable
            DataReader.Fill(DataTable)
            ' Iteratore.Current is typed Object, so the field reads and string comparisons in the
            ' loop are late-bound.
            Dim Iteratore As IEnumerator = DataTable.Rows.GetEnumerator
            ' If a field appears in more than one row, the last row read wins. A VALORE that CInt
            ' cannot convert throws and ends the label before its page exists.
            While Iteratore.MoveNext

                ' The WHERE clause limits CAMPO to these two names, so each row matches exactly
                ' one of the two checks.
                If Iteratore.Current("CAMPO") = "PUBBLICATOA" Then
                    PubblicatoA = CInt(Iteratore.Current("VALORE"))
                End If

                ' PubblicatoDa feeds the "Data pubblicazione da" row and PubblicatoA the "Data
                ' pubblicazione A" row further down.
                If Iteratore.Current("CAMPO") = "PUBBLICATODA" Then
                    PubblicatoDa = CInt(Iteratore.Current("VALORE"))
                End If

            End While

            Dim Section As Section.ISection = Report.AddSection
            ' Size and orientation are set right after the section is created. The tables below
            ' size themselves relative to it instead of with absolute page measures.
            Section.PageSize = PageSizes.A5
            Section.PageOrientation = PageOrientation.Landscape
            ' The barcode font is loaded from the folder passed in rather than from the system
            ' fonts, so the file must be there under exactly this name.
            Dim TextStyleCode As New Text.Style(New Font("IDAutomationHC39M", 12, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)


            ' Blue styles are used for field labels and black styles for values. The 16-point pair
            ' serves only the first Codice row, the 10-point pair serves the other field rows, the
            ' 20-point style serves the label of the barcode row, and the 6-point style serves the
            ' spacer rows.
            Dim TextStyleTitleBlue As New Text.Style(New Font("Arial", 16), Brushes.Navy)
            Dim TextStyleTitleBlack As New Text.Style(New Font("Arial", 16), Brushes.Black)
            Dim TextStyleTitleLittleBlue As New Text.Style(New Font("Arial", 10), Brushes.Navy)
            Dim TextStyleTitleLittleblack As New Text.Style(New Font("Arial", 10), Brushes.Black)
            Dim TextStyleTitleDescription As New Text.Style(New Font("Arial", 20), Brushes.Navy)
            Dim TextStyleSpace As New Text.Style(New Font("Arial", 06), Brushes.Black)

            ' The outer table gets a single row with two cells: the thumbnail cell and the cell
            ' that holds the data table.
            Dim Table As ITable = Section.AddTable
            ' Width and height of 100 are relative, so the outer table stretches over the whole A5
            ' landscape page set above.
            Table.Width = New RelativeWidth(100)
            Table.Height = New RelativeHeight(100)

            Dim Row As IRow = Table.AddRow
            Dim Cell As ICell = Row.AddCell
            ' 150 fits the 100-unit thumbnail plus 25 padding on each side (25 + 100 + 25). The
            ' column keeps this width even when there is no image.
            Cell.Width = New FixedWidth(150)
            ' The 100 of vertical padding sets the thumbnail well below the top of the row. The
            ' data cell uses 30.
            Cell.Paddings.Vertical = 100
            Cell.Paddings.Horizontal = 25

            '----'------------------------------INSERISCO LA MINIATURA DELL'IMMAGINE DEL PRODOTTO

            Dim ThumbnailImageFront As String = ""
            ' Zero means the product has no front image document, and the thumbnail cell stays
            ' empty.
            Dim IDProprietaDocumento As Integer = F.RecuperaCodiceDocumentoImmaginePerScheda(DBData, Nothing, Prodotto.Codice, "FRONTE")
            ' Only a nonzero id leads to reading the document record. Otherwise
            ' ThumbnailImageFront stays empty.
            If IDProprietaDocumento <> 0 Then
                Dim ProprietaDocumento As PWKernel.FunzioniDocumentale.DocumentProperty
                ProprietaDocumento = New PWKernel.FunzioniDocumentale.DocumentProperty
                ProprietaDocumento = M.ProprietaDocumento(DBData, IDProprietaDocumento)
                ' An empty File leaves ThumbnailImageFront empty, so no existence check or image
                ' load is tried below.
                If ProprietaDocumento.File <> "" Then
                    ' File is taken as a path relative to the root path.
                    ThumbnailImageFront = Login.RootPath & "\" & ProprietaDocumento.File
                End If
            End If

            If ThumbnailImageFront <> "" Then
                ' A missing image file is skipped silently and the cell stays empty, so the sheet
                ' still prints.
                If IO.File.Exists(ThumbnailImageFront) Then
                    ' The image is read from the built path only after the existence check passes,
                    ' and it is then placed at a fixed 100 by 100.
                    Dim CustomerThumbnailImageStream As Siberix.Graphics.Image = New Siberix.Graphics.Image(ThumbnailImageFront)
                    Dim Image As Siberix.Report.IImage = Cell.AddImage(CustomerThumbnailImageStream)
                    Image.Width = New FixedWidth(100)
                    Image.Height = New FixedHeight(100)
                End If
            End If


            ' Cell now refers to the second cell of the outer row. Only its vertical padding is
            ' set, 30 against the thumbnail cell's 100.
            Cell = Row.AddCell
            Cell.Paddings.Vertical = 30


            ' The data table fills 90% of the second cell. Each row has two cells, with the label
            ' on the left and the value on the right.
            Dim TableProdotto As Siberix.Report.Table.ITable = Cell.AddTable()
            TableProdotto.Width = New RelativeWidth(90)
            TableProdotto.Height = New RelativeHeight(100)

            ' These three variables are reused for every field row. Each row gets two AddCell
            ' calls: the first becomes the label column and the second the value column, so the
            ' order of the calls decides where the text lands.
            Dim RowProdotto As Table.IRow
            Dim CellProdotto As Table.ICell
            Dim ItemProdotto As Text.IText

            ' First field row: the product code in the 16-point style. The same code appears again
            ' as a barcode in the last row.
            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            ' A bottom border draws the rule under each field row. Spacer rows set no border, so
            ' they add a gap without a line.
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ' Labels are centred in their column and values are left-aligned. The barcode value in
            ' the last row is the one value aligned right.
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleBlue
            ItemProdotto.AddContent("Codice")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleBlack
            ' Prodotto.Codice is not empty here, because of the check right after the product
            ' fetch.
            ItemProdotto.AddContent(Prodotto.Codice)

            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Descrizione")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            ' Descrizione is shown as stored, with no lookup and no empty check.
            ItemProdotto.AddContent(Prodotto.Descrizione)


            ' Spacer row: a 6-point space with no border separates groups of fields.
            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ' A single space in the 6-point style gives the spacer row a small height.
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            ' Product type is looked up by code in an_commes_tipoprod. Unlike the class and brand
            ' rows below, this lookup runs without an empty-code check first.
            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Tipo Prodotto")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            ' Appending "" turns a Nothing lookup result into an empty string, so an unknown code
            ' shows blank instead of throwing.
            ItemProdotto.AddContent((Utility.GetCodeValue(DBData, "an_commes_tipoprod", Prodotto.TipoProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            ' The three category rows all look up descriptions in an_prod_categ. They differ only
            ' in the list position they read and the Count they require.
            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Categoria Livello 1")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            ' The Count guard keeps a product with fewer categories from indexing past the end of
            ' the list.
            If Categorie IsNot Nothing AndAlso Categorie.Count > 0 Then ItemProdotto.AddContent((Utility.GetCodeValue(DBData, "an_prod_categ", Categorie(0).Codice, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Categoria Livello 2")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            ' Example: with two links, Count is 2, so this row shows the description of item 1.
            ' The level 3 row below skips its lookup because 2 > 2 is false.
            If Categorie IsNot Nothing AndAlso Categorie.Count > 1 Then ItemProdotto.AddContent((Utility.GetCodeValue(DBData, "an_prod_categ", Categorie(1).Codice, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)


            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Categoria Livello 3")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            If Categorie IsNot Nothing AndAlso Categorie.Count > 2 Then ItemProdotto.AddContent((Utility.GetCodeValue(DBData, "an_prod_categ", Categorie(2).Codice, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            ' Goods class and brand form one group between spacer rows. Each takes its description
            ' from its own code table, an_prod_clsme and an_prod_marca, keyed by CODICE.
            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Cl.Merceologica")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            ' An empty class code skips the lookup and leaves the cell blank. Marca below follows
            ' the same rule.
            If Prodotto.ClasseMerceologica <> "" Then ItemProdotto.AddContent((Utility.GetCodeValue(DBData, "an_prod_clsme", Prodotto.ClasseMerceologica, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)


            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Marca")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            If Prodotto.Marca <> "" Then ItemProdotto.AddContent((Utility.GetCodeValue(DBData, "an_prod_marca", Prodotto.Marca, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            ' The two publication date rows read PubblicatoDa and PubblicatoA, which were filled
            ' from an_prod_pagg before the section was added.
            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ' Example: a VALORE holding the eight digits YYYYMMDD passes CInt and comes back from
            ' CStr unchanged. ParseExact reads it with invariant format info, and the value cell
            ' shows DD/MM/YYYY.
            ItemProdotto.AddContent("Data pubblicazione da")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' ToString gets no format provider, so the slashes in dd/MM/yyyy are replaced by the
            ' current culture's date separator.
            ItemProdotto.Style = TextStyleTitleLittleblack
            ' PubblicatoDa stays 0 when no row was found. ParseExact throws unless the text is
            ' exactly eight digits in yyyyMMdd, so IsDate must reject everything else, or the
            ' exception ends the page here. The result is shown as dd/MM/yyyy.
            If Utility.IsDate(CStr(PubblicatoDa)) Then ItemProdotto.AddContent(DateTime.ParseExact(CStr(PubblicatoDa), "yyyyMMdd", New DateTimeFormatInfo(), System.Globalization.DateTimeStyles.AssumeUniversal).ToString("dd/MM/yyyy"))

            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Data pubblicazione A")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            ' Same rule as the start date above, applied to PubblicatoA.
            If Utility.IsDate(CStr(PubblicatoA)) Then ItemProdotto.AddContent(DateTime.ParseExact(CStr(PubblicatoA), "yyyyMMdd", New DateTimeFormatInfo(), System.Globalization.DateTimeStyles.AssumeUniversal).ToString("dd/MM/yyyy"))


            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleLittleBlue
            ItemProdotto.AddContent("Data Obsolescenza")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleTitleLittleblack
            ItemProdotto.AddContent(" ")

            ' Two spacer rows in sequence give a double gap before the barcode row.
            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")


            RowProdotto = TableProdotto.AddRow
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Horizontal = 5
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ItemProdotto.Style = TextStyleSpace
            ItemProdotto.AddContent(" ")

            ' Last row: a large label and the product code rendered in the barcode font.
            RowProdotto = TableProdotto.AddRow
            ' The label uses the 20-point style, the largest on the page, to match the size of the
            ' barcode beside it.
            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ItemProdotto.Style = TextStyleTitleDescription
            ItemProdotto.AddContent("Codice")

            CellProdotto = RowProdotto.AddCell
            CellProdotto.Paddings.Vertical = 2
            CellProdotto.Paddings.Horizontal = 5
            CellProdotto.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            ItemProdotto = CellProdotto.AddText
            ' Right alignment puts the barcode against the right edge of the data table, away from
            ' the centred label.
            ItemProdotto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            ' TextStyleCode draws with the barcode font loaded from IndirizzoCartellaFont, so this
            ' cell prints as bars rather than letters.
            ItemProdotto.Style = TextStyleCode
            ' The asterisks are the start and stop characters a Code 39 barcode needs. Without
            ' them, scanners do not read the bars.
            ItemProdotto.AddContent("*" & Prodotto.Codice & "*")


        Catch ex As Exception
            'QUI DEVO LO STESSO STAMPARE ALTRIMENTI PERDO ORE PRODUTTIVE
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
