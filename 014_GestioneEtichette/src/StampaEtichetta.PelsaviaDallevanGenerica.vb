' Builds custom label pages for two layouts inside a report that the caller shares, one private
' method per layout in the partial StampaEtichetta class. Both methods first load the batch header
' by the label's batch key and the product by the label's product code. If either lookup fails
' they throw a coded exception before AddSection runs, so a missing record never adds a blank
' page. Each then lays out one A5 landscape page as nested tables of text cells. Both read the
' class-level Login for company, user and root path, log any error with the user and rethrow it,
' leaving recovery to the caller.
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan
Imports System.Web.HttpUtility
Imports System.Net.Mail
Imports System.Text.Encoding
Imports System.Math
Imports System.IO
Imports Siberix.Report
Imports System.Web.UI
Imports Siberix.Graphics
Imports GestioneProduzione
Imports OnBarcode.Barcode.BarcodeType
Imports PWReport
Imports PWReport.Report

Partial Public Class StampaEtichetta

#Region "STAMPA PERSONALIZZATA"

    ''' <summary>
    ''' Adds one A5 landscape page with two bordered rows: the product code, then the external batch
    ''' number. Any failure is logged and passed on to the caller. If the failure comes after
    ''' AddSection, a partly built page stays in the report.
    ''' </summary>
    Private Sub Stampa_PELSAVIA_GENERICA(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, IndirizzoCartellaFont As String)
        Try
            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
            ' A key of zero or less is taken to mean no batch header was found. The check comes
            ' before AddSection, so this failure leaves the report unchanged.
            If TestataLotto.Chiave <= 0 Then Throw New Exception("er_TestataLotto")
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            ' A code that is Nothing, empty or only whitespace counts as a product that was not
            ' found. This check also runs before any page is created.
            If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then Throw New Exception("er_PrelevaProdotto")

            ' Each call appends a new section to the shared report, so every label printed through
            ' this method becomes its own page after any pages already there.
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
            Section.PageSize = PageSizes.A5
            Section.PageOrientation = PageOrientation.Landscape

            ' One bold 20-point style serves both rows, so the code and the batch number print at
            ' the same size.
            Dim StileScrittaG As Text.Style = New Text.Style(New Font("Arial", 20, FontStyle.Bold), Brushes.Black)

            Dim Table As Table.ITable = Section.AddTable()
            Table.Width = New RelativeWidth(100)
            Table.Height = New RelativeHeight(100)

            Dim Row As Table.IRow = Table.AddRow()
            Dim Cell As Table.ICell = Row.AddCell()
            Cell.Width = New FixedWidth(100)
            Cell.Borders.All = New Border(Pens.Black)
            Dim Text As Text.IText = Cell.AddText()

            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StileScrittaG
            ' The code printed is the one held on the loaded product record, not the raw value on
            ' the label.
            Text.AddContent(Prodotto.Codice)

            ' Row, Cell and Text are reassigned here. Every Add call returns a new element, so the
            ' first row keeps its content.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New FixedWidth(100)
            Cell.Borders.All = New Border(Pens.Black)
            Text = Cell.AddText()

            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StileScrittaG
            ' The external batch number is printed as stored. It is not checked for empty, so this
            ' row can come out blank.
            Text.AddContent(TestataLotto.LottoEsterno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the same exception with its stack trace, so the caller sees
            ' where the failure started.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds one A5 landscape product sheet. The left column holds the photo. The right column holds
    ''' label/value rows and two Code 39 barcodes, one for the product code and one for the batch
    ''' key. Errors are logged and passed on. A failure after AddSection leaves a partly filled page
    ''' in the report.
    ''' </summary>
    Private Sub Stampa_DALLEVAN_GENERICA(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, IndirizzoCartellaFont As String)
        Try
            ' This instance is used only later, to read the properties of the product's photo
            ' document.
            Dim FunzioniDocumentale As New PWKernel.FunzioniDocumentale(Login)
            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
            If TestataLotto.Chiave <= 0 Then Throw New Exception("er_TestataLotto")
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            If (Prodotto.Codice Is Nothing OrElse Prodotto.Codice.Trim = "") Then Throw New Exception("er_PrelevaProdotto")

            ' These are the categories linked to the product under classification "TC001". Their
            ' list order decides which one appears as level 1, 2 or 3 further down.
            Dim Categorie As ArrayList = FunzioniProdotti.RecuperaLegameCategorieDaCodiceProdotti(DBData, Prodotto.Codice, "TC001", "")

            ' Both dates stay 0 when no matching row exists. Later each date row is filled only if
            ' Utility.IsDate accepts the string form of its value.
            Dim Date_Dal As Integer = 0
            Dim Date_Al As Integer = 0
            ' ODBC binds the '?' placeholders by position, so the two parameters below must be
            ' added in this order. Their names are ignored.
            Dim Query = "SELECT * FROM an_prod_pagg WHERE DITTA=? AND STATO='' and (CAMPO='PUBBLICATOA' OR CAMPO='PUBBLICATODA') AND CODICEPRODOTTO=?"
            Dim datatable As New DataTable
            Using Comando As New OdbcCommand(Query, DBData)
                ' If Login.Azienda is Nothing, an empty string is bound instead, so the parameter
                ' is never null.
                Comando.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                Comando.Parameters.AddWithValue("@CODICEPRODOTTO", Prodotto.Codice)
                Using dataadapter As New OdbcDataAdapter(Comando)
                    dataadapter.Fill(datatable)
                End Using
            End Using
            ' Every returned row is scanned. If the same field name appears more than once, the
            ' last row read sets its date.
            Dim Collection As System.Collections.IEnumerator = datatable.Rows.GetEnumerator()
            While Collection.MoveNext()
                ' VALORE must convert to an Integer. Otherwise CInt throws, and because no section
                ' exists yet, the whole label fails without adding a page. Dates are expected as
                ' eight digits in yyyyMMdd order.
                If Collection.Current("CAMPO") = "PUBBLICATOA" Then Date_Al = CInt(Collection.Current("VALORE"))
                If Collection.Current("CAMPO") = "PUBBLICATODA" Then Date_Dal = CInt(Collection.Current("VALORE"))
            End While

            ' The section is created only after every lookup above has succeeded. Errors from here
            ' on leave a partly built page.
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection()
            Section.PageSize = PageSizes.A5
            Section.PageOrientation = PageOrientation.Landscape

            ' The barcode font is loaded from a .ttf file in the folder passed by the caller, so
            ' that file must exist at print time.
            Dim StileScrittaBarcode As Text.Style = New Text.Style(New Font("IDAutomationHC39M", 12, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Brushes.Black)
            ' The A/_1A styles are navy and used for labels, B/_1B are black and used for values,
            ' C is larger and labels the barcodes, and D is 6-point and used only for spacer rows.
            Dim StileScrittaA As Text.Style = New Text.Style(New Font("Arial", 16), Brushes.Navy)
            Dim StileScrittaB As Text.Style = New Text.Style(New Font("Arial", 16), Brushes.Black)
            Dim StileScritta_1A As Text.Style = New Text.Style(New Font("Arial", 10), Brushes.Navy)
            Dim StileScritta_1B As Text.Style = New Text.Style(New Font("Arial", 10), Brushes.Black)
            Dim StileScrittaC As Text.Style = New Text.Style(New Font("Arial", 20), Brushes.Navy)
            Dim StileScrittaD As Text.Style = New Text.Style(New Font("Arial", 6), Brushes.Black)


            Dim Table As Table.ITable = Section.AddTable()
            Table.Width = New RelativeWidth(100)
            Table.Height = New RelativeHeight(100)

            Dim Row As Table.IRow = Table.AddRow()
            Dim Cell As Table.ICell = Row.AddCell()

            ' The left cell has a fixed width and heavy padding and holds only the product photo,
            ' if there is one.
            Cell.Width = New FixedWidth(150)
            Cell.Paddings.Vertical = 100
            Cell.Paddings.Horizontal = 25

            ''Aggiungo la Foto
            Dim PathFoto = ""
            ' This looks up the document code of the product's "FRONTE" image. The If below relies
            ' on VB's Integer-to-Boolean conversion: any nonzero value, even a negative one,
            ' counts as found.
            Dim Codice As Integer = FunzioniProdotti.RecuperaCodiceDocumentoImmaginePerScheda(DBData, Nothing, Prodotto.Codice, "FRONTE")
            If Codice Then
                Dim Proprieta As New PWKernel.FunzioniDocumentale.DocumentProperty
                Proprieta = FunzioniDocumentale.ProprietaDocumento(DBData, Codice)
                If Proprieta.File <> "" Then
                    ' The photo path joins the application root and the stored relative file name
                    ' with a backslash.
                    PathFoto = Login.RootPath & "\" & Proprieta.File
                End If
            End If


            If PathFoto <> "" Then
                ' If the file does not exist, the photo is skipped without an error and the left
                ' cell stays empty.
                If IO.File.Exists(PathFoto) Then
                    Dim Immagine As New Siberix.Graphics.Image(PathFoto)
                    Dim ImageBarcode As Siberix.Report.IImage = Cell.AddImage(Immagine)
                    ' The image is forced to 100 by 100 whatever the source's aspect ratio, so
                    ' non-square photos are stretched.
                    ImageBarcode.Width = New FixedWidth(100)
                    ImageBarcode.Height = New FixedHeight(100)
                End If
            End If

            ' The second cell of the same outer row holds a nested table at 90% width. Every
            ' remaining row is added to that table.
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 30
            Dim TableRidotta As Table.ITable = Cell.AddTable()
            TableRidotta.Width = New RelativeWidth(90)
            TableRidotta.Height = New RelativeHeight(100)

            ' Each data row has the same two-cell pattern: a right-aligned label and a
            ' left-aligned value, each with a bottom border and the same small padding.
            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Dim Text As Text.IText = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaA
            Text.AddContent("Codice")
            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScrittaB
            Text.AddContent(Prodotto.Codice)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Descrizione")
            Cell = Row.AddCell()
            Cell.Borders.Bottom = New Border(Pens.Black)
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            Text.AddContent(Prodotto.Descrizione)

            ' This row has single-space text in the 6-point style and no border. It adds only a
            ' small vertical gap between groups of fields.
            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaD
            Text.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScrittaD
            Text.AddContent(" ")

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Tipo Prodotto")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' GetCodeValue looks up the description for the product type in an_commes_tipoprod.
            ' Appending "" turns a Nothing result into an empty string before ToString.
            Text.AddContent((Utility.GetCodeValue(DBData, "an_commes_tipoprod", Prodotto.TipoProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaD
            Text.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScrittaD
            Text.AddContent(" ")

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Categoria Livello 1")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' Categories 0, 1 and 2 fill levels 1 to 3. For example, with two linked categories,
            ' levels 1 and 2 show descriptions and level 3 stays blank. Codice is read late-bound,
            ' since ArrayList holds Object.
            If Not Categorie Is Nothing AndAlso Categorie.Count > 0 Then Text.AddContent((Utility.GetCodeValue(DBData, "an_prod_categ", Categorie(0).Codice, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Categoria Livello 2")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' This row is filled only when at least two categories are linked.
            If Not Categorie Is Nothing AndAlso Categorie.Count > 1 Then Text.AddContent((Utility.GetCodeValue(DBData, "an_prod_categ", Categorie(1).Codice, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Categoria Livello 3")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' This row is filled only when at least three categories are linked.
            If Not Categorie Is Nothing AndAlso Categorie.Count > 2 Then Text.AddContent((Utility.GetCodeValue(DBData, "an_prod_categ", Categorie(2).Codice, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaD
            Text.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScrittaD
            Text.AddContent(" ")

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Cl.Merceologica")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' If the product has no commodity class, the lookup is skipped and the value cell
            ' stays empty.
            If Prodotto.ClasseMerceologica <> "" Then Text.AddContent((Utility.GetCodeValue(DBData, "an_prod_clsme", Prodotto.ClasseMerceologica, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Marca")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' If no brand is set, the lookup is skipped and the cell stays blank, as with the
            ' commodity class above.
            If Prodotto.Marca <> "" Then Text.AddContent((Utility.GetCodeValue(DBData, "an_prod_marca", Prodotto.Marca, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Data pubblicazione da")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' The integer read from VALORE is turned back into text, parsed with the fixed
            ' yyyyMMdd pattern and printed as dd/MM/yyyy. If IsDate rejects the text, the cell is
            ' left empty.
            If Utility.IsDate(CStr(Date_Dal)) Then Text.AddContent(Date.ParseExact(CStr(Date_Dal), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo, System.Globalization.DateTimeStyles.AssumeUniversal).ToString("dd/MM/yyyy"))

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Data pubblicazione A")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' This date goes through the same IsDate check and the same yyyyMMdd to dd/MM/yyyy
            ' conversion as the start date above.
            If Utility.IsDate(CStr(Date_Al)) Then Text.AddContent(Date.ParseExact(CStr(Date_Al), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo, System.Globalization.DateTimeStyles.AssumeUniversal).ToString("dd/MM/yyyy"))

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaD
            Text.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScrittaD
            Text.AddContent(" ")

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Data Obsolescenza")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' No obsolescence value is read anywhere in this method. The cell always gets just a
            ' single space.
            Text.AddContent(" ")

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaD
            Text.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScrittaD
            Text.AddContent(" ")

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Codice lotto interno")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            ' The internal batch code comes from the same batch header loaded at the start. The
            ' external code follows in the next row.
            Text.AddContent(TestataLotto.LottoInterno)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScritta_1A
            Text.AddContent("Codice lotto esterno")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScritta_1B
            Text.AddContent(TestataLotto.LottoEsterno)

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaD
            Text.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Paddings.Horizontal = 5
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Left
            Text.Style = StileScrittaD
            Text.AddContent(" ")

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaC
            ' The barcode rows use the larger navy style for their labels, which sets them apart
            ' from the data rows above.
            Text.AddContent("Codice")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StileScrittaBarcode
            ' The asterisks are the Code 39 start and stop characters. The barcode font needs them
            ' around the data to draw a bar pattern a scanner can read.
            Text.AddContent("*" & Prodotto.Codice & "*")

            Row = TableRidotta.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Right
            Text.Style = StileScrittaC
            Text.AddContent("Lotto")
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 5
            Cell.Borders.Bottom = New Border(Pens.Black)
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StileScrittaBarcode
            ' The batch key, not either batch code, is encoded here. It is zero-padded to 10
            ' digits, so key 1234 becomes "*0000001234*". PadLeft never truncates, so a key longer
            ' than 10 digits prints in full.
            Text.AddContent("*" & TestataLotto.Chiave.ToString.PadLeft(10, "0"c) & "*")

        Catch ex As Exception
            ' The error is logged and passed on. Whatever part of the page was already added
            ' remains in the report.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub


#End Region

End Class
