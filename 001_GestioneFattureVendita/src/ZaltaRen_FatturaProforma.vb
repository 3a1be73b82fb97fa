' Builds a proforma invoice PDF with the Siberix report library and returns the encrypted path of
' the file written to the temp storage folder. GeneraStampa opens the company ODBC connection,
' loads the English label dictionary into the shared Language field, reads the invoice header and
' hands them to PDF, which lays out one A4 section: a repeating page header, a footer with page
' numbers and a body built by PDF_Body. The body runs in a fixed order: the customer block, then
' the invoice lines, which fill a Hashtable of taxable amounts per VAT code, then the totals row,
' which reads that Hashtable to print VAT, due dates and the grand total. Each builder catches and
' logs its own exceptions, so a failure in one part leaves the rest of the document in place and
' the file is still published.
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Section
Imports System.IO
Imports System.Data.Odbc

''' <summary>
''' One instance holds the login, the helper objects and the decimal settings read in New. Each
''' GeneraStampa call reloads Language and builds a fresh Report, so the same instance can print
''' several invoices one after another.
''' </summary>
Public Class ZaltaRen_FatturaProforma

#Region " Dichiarazione Variabili "
    ''' <summary>
    ''' Login context handed to every helper object; it also supplies the company connection string,
    ''' the company code for the bank filter and the user written with each logged exception.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from Login and used throughout for storage paths, code-table lookups, date
    ''' checks, encryption of the returned path and exception logging.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary set by GeneraStampa before PDF runs; the builders read it only after that
    ''' point. Every label lookup checks ContainsKey first and falls back to a fixed text, so a
    ''' missing key changes the wording but never stops the layout.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location passed to Utility.GetDictionary as the source of the label dictionary.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' Kernel helper for proforma invoices: header, lines, notes, discounted line amounts and
    ''' stored due dates all come from it.
    ''' </summary>
    Private FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    ''' <summary>
    ''' Kernel helper for customer records, addresses, contacts and VAT exemption declarations.
    ''' </summary>
    Private FunzioniElementi As PWKernel.FunzioniElementi

    ''' <summary>
    ''' Decimal settings, each starting at 2 and read from the parameter list passed to New.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Set to 2 in New and not taken from the parameters; it sets the N format of the per-VAT-code
    ''' tax rows in the line table.
    ''' </summary>
    Private NumeroDecimaliTotali As Integer

#End Region

    ''' <summary>
    ''' Stores the login and dictionary location, creates the helper objects and reads three decimal
    ''' settings from ListaParametri. A key that is absent, or whose value is Nothing or only
    ''' spaces, keeps the default of 2; the &amp; "" turns Nothing into an empty string before Trim.
    ''' A present value goes through Integer.Parse, so "3" gives 3 and " 3 " also parses, while text
    ''' such as "two" raises a FormatException out of the constructor, since nothing here catches
    ''' it.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametri As Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue

        FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)

        NumeroDecimaliValori = 2
        ' Same rule for each of the three keys: the key must exist and hold non-blank text before
        ' its value replaces the default.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") Then
            If (ListaParametri.Item("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri.Item("NUMERODECIMALIVALORI"))
            End If
        End If

        NumeroDecimaliQuantita = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") Then
            ' Quantity decimals follow the same rule: absent or blank keeps 2, numeric text
            ' replaces it.
            If (ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri.Item("NUMERODECIMALIQUANTITA"))
            End If
        End If

        NumeroDecimaliSconti = 2
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") Then
            ' Discount decimals follow the same rule as the two settings above.
            If (ListaParametri.Item("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri.Item("NUMERODECIMALISCONTI"))
            End If
        End If

        ' No parameter key reaches this setting; totals always start at two decimals.
        NumeroDecimaliTotali = 2
    End Sub

    ''' <summary>
    ''' Builds the PDF for the proforma invoice whose key is ChiaveFattura and returns
    ''' Utility.CryptData of its full path, or an empty string when opening the connection, reading
    ''' the header, building the path or publishing fails. SommaRigheProdotto is passed down and,
    ''' when True, merges lines with the same product, price and requested delivery date. Exceptions
    ''' inside the layout builders are logged there and never reach this Catch, so a partly built
    ''' document is still published and its path returned.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer, ByVal SommaRigheProdotto As Boolean) As String
        ' Created outside the Try so the Finally block can still check its state and close it on
        ' every path.
        Dim ConnessioneAzienda As New OdbcConnection

        Try
            ' The company database string from the login; all invoice, customer and code-table
            ' reads in the builders go through this one connection.
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()

            ' Loaded on every call and always in English; it must be set before PDF runs, because
            ' every label in the builders reads this field.
            Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")

            ' The header carries the number, date, customers, addresses, modes, currency and total
            ' used by every builder below; it is passed to each of them instead of being read
            ' again.
            Dim TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma( _
                                                                                                            ConnessioneAzienda, _
                                                                                                            ChiaveFattura)

            ' The file name is FTP_, the invoice number with each "/" turned into "_" so it does
            ' not read as a folder separator, an underscore, the raw DataFattura text and .pdf.
            ' Number 15/A gives FTP_15_A_ followed by the DataFattura text and .pdf. Printing the
            ' same invoice again produces the same name in the same folder.
            Dim NomeFile As String = "FTP_" & TestataFattura.NumeroFattura.Replace("/", "_") & "_" & TestataFattura.DataFattura & ".pdf"
            ' The name is appended to the folder returned by CreatePath with no separator added
            ' here.
            Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathStorageTemp, "GENERIC", "", "", 0, "") & NomeFile

            ' A fresh report per call; PDF adds its single section and Publish writes it out.
            Dim Report As New Siberix.Report.Report

            ' Fills Report in place; the connection stays open for the whole layout because the
            ' builders run their code-table and record lookups on it.
            PDF(ConnessioneAzienda, _
                Report, _
                TestataFattura, _
                SommaRigheProdotto)

            ' Writes the finished layout to PathFile as a PDF; if this throws, the Catch below
            ' returns an empty string.
            Report.Publish(PathFile, FileFormat.Pdf)

            ' Closed here on success; the Finally block only closes a connection still open after
            ' an error.
            ConnessioneAzienda.Close()

            ' The caller receives the encrypted path, not the plain one.
            Return Utility.CryptData(PathFile)
        Catch ex As Exception
            ' Any exception that reaches this point is logged with the user name and turned into
            ' an empty string, the caller's only sign of failure.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Closes only a connection that is not already closed, so the success path, closed
            ' just before the Return, is left as it is.
            If ConnessioneAzienda.State <> ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
        End Try
    End Function

#Region " Funzioni Generazione PDF "
    ''' <summary>
    ''' Creates one A4 portrait section and adds, in this order, the repeating page header, the
    ''' footer with page numbers and a container named ContainerDati that receives the body. DBData
    ''' and Report are passed ByRef but never reassigned, so the objects filled are the caller's
    ''' own. An exception here is logged and swallowed, leaving whatever was already added in the
    ''' report.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, _
                    ByRef Report As Siberix.Report.Report, _
                    ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                    ByVal SommaRigheProdotto As Boolean)

        Try
            ' A single section holds the whole invoice, so its header and footer are repeated on
            ' every page of the document.
            Dim Section As Section.ISection = Report.AddSection

            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait

            ' Header and footer are set before the body so that both are in place for every page
            ' the body produces.
            PDF_Header(Section)

            PDF_Footer(Section)

            ' The container holds everything between header and footer; PDF_Body adds its main
            ' table to it.
            Dim Container As IContainer = Section.AddContainer("ContainerDati")

            PDF_Body(DBData, Container, TestataFattura, SommaRigheProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#Region " Header  - Footer "
    ''' <summary>
    ''' Funzione per la creazione dell' Header del pdf
    ''' </summary>
    Private Sub PDF_Header(ByRef Section As Section.ISection)
        ' Draws the page header, 50 units high and repeated on every page: the logo at the left
        ' when its image file exists, then the bold company name at x 245, y 12 and three smaller
        ' text blocks at y 25 and x 245, 372 and 472. The positions are fixed numbers, so changing
        ' a font size, the logo size or the header height means checking that the blocks still fit
        ' without overlapping.
        Try
            Dim StyleRagSoc As New Text.Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyleIndirizzoDitta As New Text.Style(New Graphics.Font("Arial", 7), Graphics.Brushes.Black)

            Dim Header As Section.IHeader = Section.AddHeader

            ' Repeat puts the same header at the top of every page of the section.
            Header.Repeat = True
            Header.Height = 50

            ' The logo is looked up by a fixed file name in the images storage folder returned by
            ' CreatePath.
            Dim PathLogoAzienda As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathStorageImages, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            ' The logo is optional: with no image file the header starts with the text blocks,
            ' which keep their fixed positions either way.
            If File.Exists(PathLogoAzienda) Then
                Dim Logo As New Graphics.Image(PathLogoAzienda)
                Dim ImageLogo As Siberix.Report.IImage = Header.AddImage(Logo, 20, 10)
                ' Width and height are both fixed at 96 by 62 whatever the image's own size, so a
                ' logo with another aspect ratio is stretched to fit.
                ImageLogo.Width = New FixedWidth(96)
                ImageLogo.Height = New FixedHeight(62)
            End If

            ' Bold 9-point name line at x 245, to the right of the 96-unit logo placed at x 20.
            Dim TextRagSoc As Text.IText = Header.AddText(245, 12)
            TextRagSoc.Style = StyleRagSoc
            TextRagSoc.Alignment = TextAlignment.Left
            TextRagSoc.AddContent("SAMPLE TRADING COMPANY")

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Indirizzo dell' azienda
            ''''''''''''''''''''''''''''''''''''''''''''''''''
            TextRagSoc = Header.AddText(245, 25)
            ' The same variable is reused for each new text block; every AddText creates a
            ' separate element, so only the style, alignment and content of the current block are
            ' set.
            TextRagSoc.Style = StyleIndirizzoDitta
            TextRagSoc.Alignment = TextAlignment.Left
            Dim TestoDirizzo As String = ""

            ' Address lines are joined with Environment.NewLine into one content string, giving
            ' three lines inside one text block.
            TestoDirizzo &= "1 EXAMPLE ROAD # 01-01"
            TestoDirizzo &= Environment.NewLine & "SAMPLE BUSINESS CENTRE"
            TestoDirizzo &= Environment.NewLine & "SAMPLE CITY 000000"

            TextRagSoc.AddContent(TestoDirizzo)

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Contatti
            ''''''''''''''''''''''''''''''''''''''''''''''''''
            TextRagSoc = Header.AddText(372, 25)
            ' Contact block at x 372, in the same 7-point style, to the right of the address
            ' block.
            TextRagSoc.Style = StyleIndirizzoDitta
            TextRagSoc.Alignment = TextAlignment.Left
            Dim TestoContatto As String = ""

            ' Phone, fax and e-mail lines are joined the same way as the address into one
            ' three-line block.
            TestoContatto &= "Tel: (00) 0000-0000"
            TestoContatto &= Environment.NewLine & "Fax: (00) 0000-0001"
            TestoContatto &= Environment.NewLine & "e-mail:  info@company.example"

            TextRagSoc.AddContent(TestoContatto)

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Partita IVA licenze
            ''''''''''''''''''''''''''''''''''''''''''''''''''
            TextRagSoc = Header.AddText(472, 25)
            TextRagSoc.Style = StyleIndirizzoDitta
            ' A fixed width of 100 with right alignment makes the registration lines end at x 572
            ' whatever their length.
            TextRagSoc.Width = New FixedWidth(100)
            TextRagSoc.Alignment = TextAlignment.Right
            Dim TestoLicenze As String = ""

            ' Two registration lines joined into one block with Environment.NewLine.
            TestoLicenze &= "RCB No.: 000000000X"
            TestoLicenze &= Environment.NewLine & "GST Reg. No.: 000000000X"

            TextRagSoc.AddContent(TestoLicenze)
        Catch ex As Exception
            ' A failure while building the header is logged and the header keeps whatever elements
            ' were already added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Funzione per la creazione del Footer del pdf
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Section.ISection)
        ' Adds a repeating 20-unit footer whose only drawn element is a 575-wide table at x 10
        ' with a light gray top border, used as a rule above the page number. The page numbers are
        ' attached to the section rather than to the footer, using the template "Pagina {0} di
        ' {1}" with {0} as the current page and {1} as the page count, so the second page of three
        ' reads "Pagina 2 di 3".
        Try
            Dim StylePagine As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo footer al template
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Footer As Section.IFooter = Section.AddFooter

            Footer.Repeat = True
            Footer.Height = 20

            ' An empty table whose only visible part is its top border, which draws the separator
            ' line across the page.
            Dim Table As Table.ITable = Footer.AddTable(10, 0)
            Table.Width = New FixedWidth(575)
            Table.Borders.Top = New Siberix.Report.Border(Graphics.Pens.LightGray)
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo numeratore pagine al Footer
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim PageNumbering As New PageNumbering
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StylePagine
            ' Moves the page-number text 9 units down, placing it below the gray rule of the
            ' footer table.
            PageNumbering.OffsetY = 9
            PageNumbering.Continue = False
            ' SkipFirst set to False keeps the page number on the first page as well.
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " Body "
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, _
                         ByVal Container As IContainer, _
                         ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                         ByVal SommaRigheProdotto As Boolean)

        ' Builds the body as one full-width table inside the container; its single cell holds
        ' TableDettagli, and the three steps below all write into TableDettagli and share
        ' ListaImponibili. The order matters: the line step fills ListaImponibili with taxable
        ' amounts per VAT code and the footer step reads it to print the VAT table, due dates and
        ' total. If the owner record cannot be loaded, the exception below skips all three steps
        ' and the body stays empty.
        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo Table principale
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim TablePrincipale As Table.ITable = Container.AddTable
            ' Full width of the container, with 20 units of spacing at the top and sides and 5 at
            ' the bottom.
            TablePrincipale.Width = New RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo Hashtable per la raccolta dell' iva
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim ListaImponibili As New Hashtable

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo dati anagrafici del cliente
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Row As Table.IRow = TablePrincipale.AddRow

            ' Aggiungo la cell principale della riga
            Dim Cell As Table.ICell = Row.AddCell

            ' Aggiungo la subtable 
            Dim TableDettagli As Table.ITable = Cell.AddTable
            ' Zero spacing so the header block, line table and totals row nested in this table sit
            ' directly one below another.
            TableDettagli.Spacings.All = 0

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Carico anagrafica dell' intestatario
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi

            ' Owner of the invoice, loaded from IntestatarioOriginale with at most one shipping
            ' and one billing address. It names the shipping column when no alternative address is
            ' set and is passed to the totals row for the payment-term calculation.
            Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.UnSoloIndirizzoDiSpedizioneEDiFatturazione, False, True, False, False, False)
            ' A blank or Nothing Codice means no record was found; the thrown exception lands in
            ' the Catch below, so the header block, line rows and totals row are all left out.
            If (Intestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Stampo l' intestazione
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            PDF_Body_Intestazione(DBData, TableDettagli, TestataFattura, Intestatario)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Stampo le righe della fattura
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            PDF_Body_RigheDoc(DBData, TableDettagli, TestataFattura, ListaImponibili, Intestatario, SommaRigheProdotto)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' I dati eccedenti li aggiungo al footer della tabella
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            PDF_Body_Footer(DBData, TableDettagli, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the header of the table it receives, TableDettagli from PDF_Body, and marks it to
    ''' repeat, so the whole customer block is printed again at the top of every page. On the left
    ''' (40 units) go the title and an invoice-data box, on the right (60 units) the billing and
    ''' shipping addresses with contacts, and below both a box with delivery, shipping and payment
    ''' modes and the bank. Missing optional data prints blanks or spaces so the boxes keep their
    ''' height, while a failed lookup of the billing customer, a contact or an alternative owner
    ''' throws and, being caught at the end, leaves every box after that point out of the header.
    ''' </summary>
    Private Sub PDF_Body_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Stile Header
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim StyleTitoloPagina As New Text.Style(New Graphics.Font("Arial", 12, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyleDatiFatturaAttributo As New Text.Style(New Graphics.Font("Arial", 10, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyleDatiFatturaTitolo As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyleDatiFatturaValue As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

            Dim StyleLegendaBase As New Text.Style(New Graphics.Font("Arial", 5), Graphics.Brushes.Black)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo l' header di pagina alla tabella
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Header As Table.IHeader = TablePrincipale.Header
            ' Repeat makes the block appear at the top of each page the table spans.
            Header.Repeat = True

            ' One header cell holds everything below: the title-and-addresses table and then the
            ' delivery-and-payment table.
            Dim Cell As Table.ICell = Header.AddCell

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Prelevo l' anagrafica dell' intestatario
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim ClienteFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi
            ' The billing customer can be a different record from the owner; only its first
            ' address is used below.
            ClienteFatturazione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.UnSoloIndirizzoDiSpedizioneEDiFatturazione, False, True, False, False, False)
            ' Thrown before anything is added to the header cell, so a missing billing customer
            ' leaves the header cell empty.
            If (ClienteFatturazione.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Stampo il titolo
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim SubTable As Siberix.Report.Table.ITable = Cell.AddTable
            ' Ten units of space above the title separate it from the page header.
            SubTable.Spacings.Top = 10

            Dim Row As Siberix.Report.Table.IRow = SubTable.AddRow
            Dim SubCell As Siberix.Report.Table.ICell = Row.AddCell
            ' The left column takes 40 of the 100 relative units; the address column added later
            ' in this same row takes the other 60.
            SubCell.Width = New RelativeWidth(40)
            ' Bottom alignment places the title and invoice-data box at the foot of the column
            ' when the address column is taller.
            SubCell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim Text As Text.IText = SubCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTitoloPagina
            Text.Paddings.Vertical = 3
            Text.AddContent("PROFORMA INVOICE")

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Creo box dati della fattura
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim SubTableDatiFattura As Siberix.Report.Table.ITable = SubCell.AddTable()
            ' The box table has only a left border; each cell adds its own top and right borders,
            ' so the lines join into a grid without being drawn twice.
            SubTableDatiFattura.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)

            ' Aggiungo prima riga per le scritte in piccolo
            Dim RowFattura As Siberix.Report.Table.IRow = SubTableDatiFattura.AddRow
            ' First of four rows in the box: small 5-point labels over the number, date and
            ' customer values of the second row, in cells 40, 35 and 25 wide.
            Dim CellSubTable As Siberix.Report.Table.ICell = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(40)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            ' The label comes from the English dictionary when the key exists, otherwise from the
            ' fixed Italian text; every label in this file follows the same pattern.
            If Language.ContainsKey("htpdoc_numerofattura") Then
                Text.AddContent(Language.Item("htpdoc_numerofattura"))
            Else
                Text.AddContent("NUMERO FATTURA")
            End If

            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(35)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            If Language.ContainsKey("htpdoc_datafattura") Then
                Text.AddContent(Language.Item("htpdoc_datafattura"))
            Else
                Text.AddContent("DATA FATTURA")
            End If

            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(25)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            If Language.ContainsKey("htpdoc_cliente") Then
                Text.AddContent(Language.Item("htpdoc_cliente"))
            Else
                Text.AddContent("CLIENTE")
            End If

            ' Aggiungo seconda riga per i valori dei dati
            RowFattura = SubTableDatiFattura.AddRow
            ' Second row: the values under the labels above, in 10-point bold, with the same 40,
            ' 35 and 25 widths so the borders line up.
            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(40)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaAttributo
            ' The invoice number is printed as stored, including any "/" that the file name
            ' replaces.
            Text.AddContent(TestataFattura.NumeroFattura)

            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(35)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaAttributo
            ' DataFattura is stored as yyyyMMdd text and is converted to dd/MM/yyyy only when
            ' Utility.IsDate accepts it; otherwise a single space keeps the cell from collapsing.
            ' The "/" in the output pattern is the date-separator placeholder, so it prints as the
            ' current culture's separator.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                Text.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                Text.AddContent(" ")
            End If

            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(25)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaAttributo
            ' The customer cell shows the owner code as stored in IntestatarioOriginale, not a
            ' name.
            Text.AddContent(TestataFattura.IntestatarioOriginale)

            ' Aggiungo terza riga per i valori dei dati
            RowFattura = SubTableDatiFattura.AddRow
            ' Third and fourth rows split the box into two halves of 50 for origin of goods and
            ' currency.
            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(50)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            Text.AddContent("ORIGIN OF GOODS")

            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(50)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            Text.AddContent("CURRENCY")

            ' Aggiungo quarta riga per i valori dei dati
            RowFattura = SubTableDatiFattura.AddRow
            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(50)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaValue
            ' OrigineMerce is looked up in an_nazioni by its ISO3166 column and replaced with the
            ' DESCRIZIONE value; a blank code prints a single space.
            If (TestataFattura.OrigineMerce & "").Trim <> "" Then
                Text.AddContent(Utility.GetCodeValue(DBData, "an_nazioni", TestataFattura.OrigineMerce, "ISO3166", "DESCRIZIONE", False, Nothing, "", -1).ToString)
            Else
                Text.AddContent(" ")
            End If

            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(50)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaValue
            ' The currency code is printed as stored on the header.
            Text.AddContent(TestataFattura.Valuta)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Creo box dati di fatturazione del cliente
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            SubCell = Row.AddCell
            ' Right column of the title row, taking the remaining 60 units for the two address
            ' boxes.
            SubCell.Width = New RelativeWidth(60)

            SubTableDatiFattura = SubCell.AddTable

            ' Aggiungo riga titoli
            RowFattura = SubTableDatiFattura.AddRow
            ' Label row of the address box: billing on the left, shipping on the right, each 50
            ' wide.
            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Width = New RelativeWidth(50)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                Text.AddContent(Language.Item("htpdoc_indirizzofatturazione"))
            Else
                Text.AddContent("indirizzo fatturazione")
            End If

            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(50)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            If Language.ContainsKey("htpdoc_indirizzospedizione") Then
                Text.AddContent(Language.Item("htpdoc_indirizzospedizione"))
            Else
                Text.AddContent("indirizzo spedizione")
            End If

            'Aggiungo riga valori ( per ora gestisco un solo cliente )
            RowFattura = SubTableDatiFattura.AddRow
            ' Billing column: the customer name in bold, then street and number, then place,
            ' province and postcode on one line, then the country. A customer with no address gets
            ' the name followed by three space-only lines, so both columns keep the same height.
            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(50)
            CellSubTable.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaValue
            ' Only the first address of the list is used; a Nothing or empty list goes to the
            ' blank-lines branch.
            If ClienteFatturazione.Indirizzi IsNot Nothing AndAlso ClienteFatturazione.Indirizzi.Count > 0 Then
                Dim IndirizzoFatturazione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = CType(ClienteFatturazione.Indirizzi.Item(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaTitolo
                Text.AddContent(ClienteFatturazione.RagioneSociale)

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaValue
                ' Street and number are joined with ", ": Via "Main St" and Civico "4" give "Main
                ' St, 4", and an empty Civico leaves "Main St, " as it is.
                Text.AddContent(IndirizzoFatturazione.Via & ", " & IndirizzoFatturazione.Civico)
                Text.AddContent(Environment.NewLine & IndirizzoFatturazione.Localita & " " & IndirizzoFatturazione.Provincia & " " & IndirizzoFatturazione.CAP)

                ' Nazione is a numeric code; above 0 it is looked up in an_nazioni by CODICE and
                ' the trailing & "" turns a missing description into an empty line, while 0 or
                ' less prints a space.
                If IndirizzoFatturazione.Nazione > 0 Then
                    Text.AddContent(Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoFatturazione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "")
                Else
                    Text.AddContent(Environment.NewLine & " ")
                End If
            Else
                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaTitolo
                Text.AddContent(ClienteFatturazione.RagioneSociale)

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaValue
                Text.AddContent(" ")
                Text.AddContent(Environment.NewLine & " ")
                Text.AddContent(Environment.NewLine & " ")
            End If

            ' A positive contact key loads the billing contact and prints "Attn:" with its
            ' description, then phone and fax; with no key the three labels are printed empty to
            ' keep the layout. A contact that loads with Codice 0 or less counts as not found and
            ' throws, which leaves the shipping column and the bottom box out of the header.
            If TestataFattura.ContattoRifFatturazione > 0 Then
                Dim ContattoRifFatturazione As PWKernel.FunzioniElementi.AnagraficaContatti
                ' The contact key is passed as text, hence the CStr.
                ContattoRifFatturazione = FunzioniElementi.PrelevaContatto(DBData, CStr(TestataFattura.ContattoRifFatturazione))
                If ContattoRifFatturazione.Codice <= 0 Then Throw New Exception("er_TestataOfferta.ContattoRifFornitore")

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaTitolo
                Text.AddContent("Attn: " & ContattoRifFatturazione.Descrizione)

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaValue
                Text.AddContent("Tel: " & ContattoRifFatturazione.Telefono)
                Text.AddContent(Environment.NewLine & "Fax: " & ContattoRifFatturazione.Fax)
            Else
                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaTitolo
                Text.AddContent("Attn: ")

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaValue
                Text.AddContent("Tel: ")
                Text.AddContent(Environment.NewLine & "Fax: ")
            End If

            ' Shipping column, added to the same row as the billing values so the two addresses
            ' sit side by side.
            CellSubTable = RowFattura.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(50)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaValue
            ' A non-empty IndirizzoAlternativo holds the numeric key of a separate shipping
            ' address and is turned into an Integer with CInt; text that is not a number throws
            ' and ends the header here. Without it the owner's first address is used.
            If TestataFattura.IndirizzoAlternativo <> "" Then
                Dim IndirizzoAlternativo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
                IndirizzoAlternativo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CInt(TestataFattura.IndirizzoAlternativo))

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaTitolo

                ' Name line priority: the address's own description, then the owner's name when
                ' the address belongs to the owner, otherwise the name of whichever record owns
                ' the address.
                If (IndirizzoAlternativo.Descrizione & "").Trim <> "" Then
                    Text.AddContent(IndirizzoAlternativo.Descrizione)
                Else
                    If IndirizzoAlternativo.Elemento = Intestatario.Codice Then
                        Text.AddContent(Intestatario.RagioneSociale)
                    Else
                        Dim AnagraficaIntestatarioAlternativo As PWKernel.FunzioniElementi.AnagraficaElementi
                        ' The other owner is loaded without addresses, since only its name is
                        ' needed.
                        AnagraficaIntestatarioAlternativo = FunzioniElementi.PrelevaAnagraficaElementi(DBData, IndirizzoAlternativo.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo, False, False, False, False, False)
                        ' An alternative address whose owner cannot be loaded throws; the name
                        ' line stays empty and the rest of the header is left out.
                        If (AnagraficaIntestatarioAlternativo.Codice & "").Trim = "" Then Throw New Exception("er_ClienteAlternativo")
                        Text.AddContent(AnagraficaIntestatarioAlternativo.RagioneSociale)
                    End If
                End If

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaValue
                ' Street, number, place, province and postcode follow the same two-line layout as
                ' the billing column.
                Text.AddContent(IndirizzoAlternativo.Via & ", " & IndirizzoAlternativo.Civico)
                Text.AddContent(Environment.NewLine & IndirizzoAlternativo.Localita & " " & IndirizzoAlternativo.Provincia & " " & IndirizzoAlternativo.CAP)

                ' The country line follows the same rule as in the billing column: a positive
                ' Nazione is looked up by CODICE, otherwise a space is printed.
                If IndirizzoAlternativo.Nazione > 0 Then
                    Text.AddContent(Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoAlternativo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "")
                Else
                    Text.AddContent(Environment.NewLine & " ")
                End If
            Else
                ' Fallback to the owner loaded in PDF_Body, with the same layout as the billing
                ' column, including the three blank lines when it has no address.
                If Intestatario.Indirizzi.Count > 0 Then
                    Dim IndirizzoFatturazione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = CType(Intestatario.Indirizzi.Item(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                    Text = CellSubTable.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleDatiFatturaTitolo
                    Text.AddContent(Intestatario.RagioneSociale)

                    Text = CellSubTable.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleDatiFatturaValue
                    Text.AddContent(IndirizzoFatturazione.Via & ", " & IndirizzoFatturazione.Civico)
                    Text.AddContent(Environment.NewLine & IndirizzoFatturazione.Localita & " " & IndirizzoFatturazione.Provincia & " " & IndirizzoFatturazione.CAP)

                    If IndirizzoFatturazione.Nazione > 0 Then
                        Text.AddContent(Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoFatturazione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "")
                    Else
                        Text.AddContent(Environment.NewLine & " ")
                    End If
                Else
                    Text = CellSubTable.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleDatiFatturaTitolo
                    Text.AddContent(Intestatario.RagioneSociale)

                    Text = CellSubTable.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleDatiFatturaValue
                    Text.AddContent(" ")
                    Text.AddContent(Environment.NewLine & " ")
                    Text.AddContent(Environment.NewLine & " ")
                End If
            End If

            ' Shipping contact, handled like the billing contact above; a key that loads with
            ' Codice 0 or less throws and leaves the delivery and payment box out.
            If TestataFattura.ContattoRiFSpedizione > 0 Then
                Dim ContattoRiFSpedizione As PWKernel.FunzioniElementi.AnagraficaContatti
                ContattoRiFSpedizione = FunzioniElementi.PrelevaContatto(DBData, CStr(TestataFattura.ContattoRiFSpedizione))
                If ContattoRiFSpedizione.Codice <= 0 Then Throw New Exception("er_TestataOrdine.ContattoRiFSpedizione")

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaTitolo
                Text.AddContent("Attn: " & ContattoRiFSpedizione.Descrizione)

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaValue
                Text.AddContent("Tel: " & ContattoRiFSpedizione.Telefono)
                Text.AddContent(Environment.NewLine & "Fax: " & ContattoRiFSpedizione.Fax)
            Else
                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaTitolo
                Text.AddContent("Attn: ")

                Text = CellSubTable.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDatiFatturaValue
                Text.AddContent("Tel: ")
                Text.AddContent(Environment.NewLine & "Fax: ")
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Creo box dati di fatturazione della fattura
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            SubTableDatiFattura = Cell.AddTable()

            ' Bottom box of the header, attached to the outer header cell below the address row:
            ' two label rows and two value rows, each split 40 to 60.
            Row = SubTableDatiFattura.AddRow

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo riga 2 per prima riga
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            CellSubTable = Row.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(40)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            ' Delivery-mode label on the left, shipping-mode label on the right, both from the
            ' dictionary with fixed fallbacks.
            If Language.ContainsKey("htpdoc_modalitaconsegna") Then
                Text.AddContent(Language.Item("htpdoc_modalitaconsegna"))
            Else
                Text.AddContent("MODALITA CONSEGNA")
            End If

            CellSubTable = Row.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(60)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            If Language.ContainsKey("htpdoc_modalitaspedizione") Then
                Text.AddContent(Language.Item("htpdoc_modalitaspedizione"))
            Else
                Text.AddContent("MODALITA SPEDIZIONE")
            End If


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo riga 3 per prima riga
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Row = SubTableDatiFattura.AddRow
            ' Values row for the two modes; the bottom border closes this half of the box before
            ' the payment rows start.
            CellSubTable = Row.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(40)
            CellSubTable.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaValue
            ' Delivery, shipping and payment modes are stored as codes and printed as the
            ' DESCRIZIONE of an_modcons, an_modsped and an_modpag; a blank code prints a space,
            ' and & "" turns a missing description into an empty string.
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                Text.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                Text.AddContent(" ")
            End If

            CellSubTable = Row.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(60)
            CellSubTable.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaValue
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                Text.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                Text.AddContent(" ")
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo riga 4 per prima riga
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Row = SubTableDatiFattura.AddRow
            ' Payment label row, drawn with top borders like the mode labels above.
            CellSubTable = Row.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(40)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            If Language.ContainsKey("htpdoc_modalitapagamento") Then
                Text.AddContent(Language.Item("htpdoc_modalitapagamento"))
            Else
                Text.AddContent("MODALITA' DI PAGAMENTO")
            End If

            CellSubTable = Row.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(60)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleLegendaBase
            ' The banking label is fixed English text with no dictionary key.
            Text.AddContent("BANKING DETAILS")

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo riga 5 per prima riga
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Row = SubTableDatiFattura.AddRow
            CellSubTable = Row.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(40)
            CellSubTable.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaValue
            ' The payment mode uses the same lookup pattern as the delivery and shipping modes,
            ' against an_modpag.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                Text.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                Text.AddContent(" ")
            End If

            CellSubTable = Row.AddCell
            CellSubTable.Paddings.Vertical = 2
            CellSubTable.Paddings.Horizontal = 3
            CellSubTable.Width = New RelativeWidth(60)
            CellSubTable.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            CellSubTable.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Text = CellSubTable.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleDatiFatturaValue
            ' The bank description is read from an_aziende_bank through Login.DBString, not
            ' through the open company connection, and filtered to the logged-in company. Single
            ' quotes in the company code are doubled before the code goes into the filter text, so
            ' AB'C becomes CODICEAZIENDA='AB''C'. A blank BancaAppoggio adds no content, leaving
            ' the cell's text element empty.
            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then
                Dim listaWhere As New System.Collections.Specialized.StringCollection
                listaWhere.Add("CODICEAZIENDA='" & (Login.Azienda & "").Replace("'", "''") & "'")
                Text.AddContent(Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", False, listaWhere, "") & "")
            End If
        Catch ex As Exception
            ' A thrown lookup failure is logged here, and every box not yet built stays out of the
            ' header.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row to TableDettagli whose cell holds the line table, then fills it with the column
    ''' header, the lines and their totals, sets the page-break divider and ends with a closing row.
    ''' Every row of the line table uses the same eight relative widths, 4, 46, 5, 10, 10, 10, 10
    ''' and 5, which add up to 100, so their vertical borders line up into columns. ListaImponibili
    ''' is filled during this call and must be complete before PDF_Body_Footer reads it.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal SommaRigheProdotto As Boolean)
        Try
            ' Aggiungo riga per header colonne
            Dim riga As Table.IRow = TablePrincipale.AddRow

            ' Aggiungo la cell e la subtable che conterrà le righe della fattura
            Dim cella As Table.ICell = riga.AddCell

            Dim TableRigheDoc As Table.ITable = cella.AddTable
            ' Three units of space above and below, and a black top line separating the line table
            ' from the header block.
            TableRigheDoc.Spacings.Vertical = 3
            TableRigheDoc.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)

            ' Aggiungo header alla table remore
            PDF_Body_RigheDoc_Header(TableRigheDoc)

            ' Aggiungo dati testata alla table remora
            PDF_Body_RigheDoc_Dati(DBData, TableRigheDoc, TestataFattura, ListaImponibili, Intestatario, SommaRigheProdotto)

            ' Aggiungo Divider alla table remora
            PDF_Body_Divider(TableRigheDoc, TestataFattura)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Ultima riga per collegamento con il footer
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            riga = TableRigheDoc.AddRow()
            ' Prima cell Num Pos Or
            Dim cella1 As Table.ICell = riga.AddCell
            ' Closing row: side and bottom borders only, so it draws the bottom edge of every
            ' column below the last printed row. Its first cell holds a group whose only element
            ' is a stretcher with Clearance 55, the only content of the whole row.
            cella1.Width = New RelativeWidth(4)
            cella1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Dim gruppo As Siberix.Report.IGroup = cella1.AddGroup
            Dim stretcher As Siberix.Report.IStretcher = gruppo.AddStretcher()
            stretcher.Clearance = 55
            ' Seconda cell Codice Nome
            cella1 = riga.AddCell
            ' Second cell keeps the 46-unit description width so the closing borders meet the
            ' columns above.
            cella1.Width = New RelativeWidth(46)
            cella1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            ' The remaining six cells repeat the 5, 10, 10, 10, 10 and 5 widths of the column
            ' header.
            cella1 = riga.AddCell
            cella1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Width = New RelativeWidth(5)
            cella1 = riga.AddCell
            cella1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Width = New RelativeWidth(10)
            cella1 = riga.AddCell
            cella1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Width = New RelativeWidth(10)
            cella1 = riga.AddCell
            cella1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Width = New RelativeWidth(10)
            cella1 = riga.AddCell
            cella1.Width = New RelativeWidth(10)
            cella1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1 = riga.AddCell
            cella1.Width = New RelativeWidth(5)
            cella1.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            cella1.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the column titles in the line table's header and marks it to repeat, so each page that
    ''' carries line rows starts with them. The titles sit in a nested table with zero spacing, on a
    ''' light gray (218, 218, 218) background, in eight cells 4, 46, 5, 10, 10, 10, 10 and 5 wide;
    ''' only the first cell has a left border, and later rows copy that pattern. Quantity, discount,
    ''' net amount and VAT titles come from the dictionary, while item, details, PCS and unit price
    ''' are fixed text.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Table.ITable)
        Try
            Dim StyleHeader As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim BgHeader As New Graphics.SolidColorBrush(New Graphics.Color(218, 218, 218))

            Dim Header As Table.IHeader = TablePrincipale.Header
            ' Repeat is what carries the column titles onto every page the line table reaches.
            Header.Repeat = True

            ' Aggiungo cell per cenetenere il dettaglio
            Dim Cell As Table.ICell = Header.AddCell
            Dim TableDettaglio As Table.ITable = Cell.AddTable

            ' Zero spacing lets the gray title cells fill the header without gaps.
            TableDettaglio.Spacings.All = 0

            ' Aggiungo la riga
            Dim Row As Table.IRow = TableDettaglio.AddRow

            ' Aggiungo le varie colonne
            Dim Cell2 As Table.ICell = Row.AddCell
            ' Every title cell gets the same gray brush, a right and bottom border and middle
            ' vertical alignment.
            Cell2.Background.Brush = BgHeader
            Cell2.Width = New RelativeWidth(4)
            Cell2.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Paddings.Vertical = 3
            ' The narrow item column has no horizontal padding, leaving room for its short title.
            Cell2.Paddings.Horizontal = 0
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Text.IText = Cell2.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("item")

            Cell2 = Row.AddCell
            Cell2.Background.Brush = BgHeader
            Cell2.Width = New RelativeWidth(46)
            Cell2.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Paddings.Vertical = 3
            Cell2.Paddings.Horizontal = 3
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell2.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("details")

            Cell2 = Row.AddCell
            Cell2.Background.Brush = BgHeader
            Cell2.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(5)
            Cell2.Paddings.Vertical = 3
            Cell2.Paddings.Horizontal = 3
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell2.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            ' Fixed title over the unit-of-measure column, which only product rows fill.
            Text.AddContent("PCS")

            Cell2 = Row.AddCell
            Cell2.Background.Brush = BgHeader
            Cell2.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(10)
            Cell2.Paddings.Vertical = 3
            Cell2.Paddings.Horizontal = 3
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell2.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            ' Quantity title from the dictionary, with a fixed Italian fallback.
            If Language.ContainsKey("htpdoc_quantita") Then
                Text.AddContent(Language.Item("htpdoc_quantita"))
            Else
                Text.AddContent("quantità")
            End If

            Cell2 = Row.AddCell
            Cell2.Background.Brush = BgHeader
            Cell2.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(10)
            Cell2.Paddings.Vertical = 3
            Cell2.Paddings.Horizontal = 3
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell2.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            Text.AddContent("unit price")

            Cell2 = Row.AddCell
            Cell2.Background.Brush = BgHeader
            Cell2.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(10)
            Cell2.Paddings.Vertical = 3
            Cell2.Paddings.Horizontal = 3
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell2.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            ' Discount title over the column holding the list of discount percentages.
            If Language.ContainsKey("htpdoc_sconti") Then
                Text.AddContent(Language.Item("htpdoc_sconti"))
            Else
                Text.AddContent("sconti")
            End If

            Cell2 = Row.AddCell
            Cell2.Background.Brush = BgHeader
            Cell2.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(10)
            Cell2.Paddings.Vertical = 3
            Cell2.Paddings.Horizontal = 3
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell2.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            ' Net-amount title over the column that receives each line's discounted amount.
            If Language.ContainsKey("htpdoc_importonetto") Then
                Text.AddContent(Language.Item("htpdoc_importonetto"))
            Else
                Text.AddContent("importo netto")
            End If

            Cell2 = Row.AddCell
            Cell2.Background.Brush = BgHeader
            Cell2.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Width = New RelativeWidth(5)
            Cell2.Paddings.Vertical = 3
            Cell2.Paddings.Horizontal = 3
            Cell2.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell2.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StyleHeader
            ' VAT title over the narrow column that shows each line's VAT code.
            If Language.ContainsKey("htpdoc_iva") Then
                Text.AddContent(Language.Item("htpdoc_iva"))
            Else
                Text.AddContent("iva")
            End If

            TablePrincipale.Header.Repeat = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a reference row to the line table when the line's Riferimenti is not blank; otherwise
    ''' nothing is added. The description cell shows the dictionary label or Riferimenti, a colon
    ''' and the reference, and, when DataRiferimenti passes Utility.IsDate, the word date and the
    ''' date as dd/MM/yyyy. Reference ORD-7 with no valid date gives "Riferimenti: ORD-7 " with a
    ''' trailing space. The other seven cells hold only empty text and borders, so the row keeps the
    ''' column grid.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim Style As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Italic), Graphics.Brushes.Black)
            ' Bold is switched on for the italic 8-point font after the style is built, so
            ' reference rows print in bold italic.
            Style.Font.Bold = True
            ' Riferimenti
            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' Aggiungo riga Riferimenti
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Dim RowRiferimenti As Table.IRow = Table.AddRow

                ' Prima cell Num Pos Ord
                Dim Cell As Table.ICell = RowRiferimenti.AddCell
                Cell.Width = New RelativeWidth(4)
                Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Dim Text As Text.IText = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = Style

                ' Seconda cell Codice Nome
                Cell = RowRiferimenti.AddCell
                Cell.Width = New RelativeWidth(46)
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                ' Eight units of padding above the text set the reference apart from the row
                ' before it.
                Cell.Paddings.Top = 8
                Cell.Paddings.Bottom = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = Style

                Dim Testo As String = ""
                If Language.ContainsKey("htpdoc_riferimenti") Then
                    Testo = Language.Item("htpdoc_riferimenti")
                Else
                    Testo = "Riferimenti"
                End If

                Testo &= ": "
                If (RigaFattura.Riferimenti & "").Trim <> "" Then
                    Testo &= RigaFattura.Riferimenti
                    Testo &= " "
                    If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                        ' Two spaces end up before "date": one appended just above and one at the
                        ' start of this text.
                        Testo &= " date " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    End If
                End If

                Text.AddContent(Testo)

                ' Terza cell Quantità
                Cell = RowRiferimenti.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = Style
                ' Space-only content in the quantity cell gives it a text element like the line
                ' rows, with nothing visible.
                Text.AddContent(" ")

                ' Quarta cell prezzo
                Cell = RowRiferimenti.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                Text.AddContent("")

                ' Quinta cell Prezzo Sconto
                Cell = RowRiferimenti.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                Text.AddContent("")

                ' Sesta Cell Percentuale Sconto
                Cell = RowRiferimenti.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                Text.AddContent("")

                ' Settima Cell Importo Netto
                Cell = RowRiferimenti.AddCell
                Cell.Width = New RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                Text.AddContent("")

                ' Ottava Cell Codice iva
                Cell = RowRiferimenti.AddCell
                Cell.Width = New RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = Style
                Text.AddContent("")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes everything between the column header and the closing row: header notes placed at the
    ''' top, product rows then service rows each with its own subtotal, a tax row per VAT code and
    ''' finally the notes placed at the bottom. The line rows add their rounded taxable amounts to
    ''' ElencoImponibili by VAT code, and the tax rows here read it right after, so both passes must
    ''' run first.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal SommaRigheProdotto As Boolean)
        Try
            Dim FunzioniProdotto As New PWKernel.FunzioniProdotti(Login)

            Dim StyleDatiTestata As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
            Dim StyleDatiTestataimporti As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Prelevo le note della testata della fattura 
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim ListaNote As ArrayList
            ' Header notes are read once, as plain text in the document language, and walked
            ' twice: for the top notes now and the bottom notes at the end.
            ListaNote = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaTestoDaLingua, PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteMovimento)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Prendo le note di testata con posizione a testata e dico che vanno stampate
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            For Each NotaTestata As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' Stampo le note delle testata
                If (NotaTestata.CampiCodice.Item("POSIZIONE") & "").trim = "TESTATA" Then
                    ' A note prints only when POSIZIONE is exactly TESTATA and its FATTURA flag,
                    ' trimmed and lower-cased, equals "true", so "True" and " TRUE " both pass.
                    If CStr(NotaTestata.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        ' Aggiungo riga 
                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        Dim Row As Table.IRow = Table.AddRow

                        ' Prima cell Num Pos Ord
                        Dim Cell As Table.ICell = Row.AddCell
                        ' The note text goes only into the description cell; the other seven cells
                        ' are empty but bordered so the column lines run through the note.
                        Cell.Width = New RelativeWidth(4)
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Dim Text As Text.IText = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleDatiTestata

                        ' Seconda cell Codice Nome
                        Cell = Row.AddCell
                        Cell.Width = New RelativeWidth(46)
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleDatiTestata

                        ' Plain text, matching the plain-text mode used to fetch the header notes.
                        Text.AddContent(NotaTestata.Nota)

                        ' Terza cell Quantità
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(5)

                        ' Quarta cell prezzo
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)

                        ' Quinta cell Prezzo Sconto
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)

                        ' Sesta Cell Percentuale Sconto
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)

                        ' Settima Cell Importo Netto
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)


                        ' Ottava Cell Codice iva
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New RelativeWidth(5)
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    End If
                End If
            Next

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Prelevo le righe tipo prodotto e servizio
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim ListaRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaHtmlDaLingua, "")

            ' With SommaRigheProdotto the lines are merged before printing: a line that matches an
            ' earlier kept line on Prodotto, Prezzo and DataConsegnaRichiesta adds its Quantita to
            ' it, otherwise it is kept as a new entry. Lines for product P at price 10 with
            ' quantities 3 and 2 and the same date become one line of 5 that keeps every other
            ' field, Chiave included, of the first one, so its printed net amount is that line's
            ' discounted price times 5. The row type is not compared, so equal code, price and
            ' date merge across types too.
            If SommaRigheProdotto = True Then
                Dim ListaRighePerQuantita As New ArrayList
                For Each RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In ListaRighe
                    ' True until a matching kept line is found; the inner loop then exits with
                    ' Conta at that line's index.
                    Dim Trovato As Boolean = True
                    Dim Conta As Integer = 0
                    For Each RigaPerQuantita As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In ListaRighePerQuantita
                        If RigaFattura.Prodotto = RigaPerQuantita.Prodotto Then
                            If RigaFattura.Prezzo = RigaPerQuantita.Prezzo Then
                                If RigaFattura.DataConsegnaRichiesta = RigaPerQuantita.DataConsegnaRichiesta Then
                                    Trovato = False
                                    Exit For
                                End If
                            End If
                        End If
                        ' Incremented only after a failed comparison, so on Exit For Conta is the
                        ' index of the match; with no match it ends equal to the list count and is
                        ' not used.
                        Conta += 1
                    Next

                    If Trovato = True Then
                        ListaRighePerQuantita.Add(RigaFattura)
                    Else
                        Dim RigaPerQuantita As New PWKernel.FunzioniFattureProforma.RigaFatturaProforma
                        ' The new instance is replaced at once by the kept entry, and the updated
                        ' entry is written back into slot Conta so the list holds the summed
                        ' quantity.
                        RigaPerQuantita = ListaRighePerQuantita.Item(Conta)
                        RigaPerQuantita.Quantita += RigaFattura.Quantita
                        ListaRighePerQuantita.Item(Conta) = RigaPerQuantita
                    End If
                Next

                ' Both passes get the same list and each picks only its own row types, so products
                ' are always printed before services, each group with its own subtotal.
                PDF_Body_RigheDoc_Dati_Righe(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, ListaRighePerQuantita, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto)
                PDF_Body_RigheDoc_Dati_Righe(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, ListaRighePerQuantita, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio)
            Else
                ' Without merging, the lines are printed as fetched, still split into a product
                ' pass and then a service pass.
                PDF_Body_RigheDoc_Dati_Righe(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, ListaRighe, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto)
                PDF_Body_RigheDoc_Dati_Righe(DBData, Table, TestataFattura, ElencoImponibili, Intestatario, ListaRighe, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio)

            End If


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo riga per il totale dell' iva per riga Fattura
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Not ElencoImponibili Is Nothing Then
                For Each Dichiarazione In ElencoImponibili
                    ' Blank keys, coming from lines with no VAT code, are skipped here and in the
                    ' totals row.
                    If CStr(Dichiarazione.key.ToString & "").trim <> "" Then
                        ' The row label shows the code's DESCRIZIONE from an_assogiva, not the
                        ' code itself.
                        Dim CodiceIva As String = Utility.GetCodeValue(DBData, "an_assogiva", Dichiarazione.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString
                        Dim Imponibile As Decimal = Dichiarazione.value
                        ' The rate read from the ALIQUOTA column is converted to Decimal on
                        ' assignment.
                        Dim PercentualeIva As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Dichiarazione.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
                        Dim ImpostaTotale As Decimal = Math.Round((Imponibile / 100) * PercentualeIva, 2, MidpointRounding.AwayFromZero)

                        If ImpostaTotale > 0 Then
                            Dim Row As Table.IRow = Table.AddRow
                            Dim Cell As Table.ICell = Row.AddCell
                            Cell.Width = New RelativeWidth(4)
                            Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                            Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Dim Text As Text.IText = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

                            Cell = Row.AddCell
                            Cell.Width = New RelativeWidth(46)
                            Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                            ' Ten units of vertical padding make each tax row stand out from the
                            ' line rows above it.
                            Cell.Paddings.Vertical = 10
                            Cell.Paddings.Horizontal = 5
                            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                            Text.Style = StyleDatiTestataimporti
                            Text.AddContent("Total " & CodiceIva & ": ")
                            ' Quantity, price, discount and the next empty cells carry only
                            ' borders so the grid continues through the tax row.
                            Cell = Row.AddCell
                            Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                            Cell.Width = New RelativeWidth(5)

                            Cell = Row.AddCell
                            Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                            Cell.Width = New RelativeWidth(10)

                            Cell = Row.AddCell
                            Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                            Cell.Width = New RelativeWidth(10)

                            Cell = Row.AddCell
                            Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                            Cell.Width = New RelativeWidth(10)

                            Cell = Row.AddCell
                            ' Importo Netto
                            Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                            Cell.Paddings.Vertical = 10
                            Cell.Paddings.Horizontal = 3
                            Cell.Width = New RelativeWidth(10)
                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                            Text.Style = StyleDatiTestataimporti
                            ' The tax is printed with NumeroDecimaliTotali decimals in the current
                            ' culture's number format.
                            Text.AddContent(Decimal.Parse(ImpostaTotale).ToString("N" & NumeroDecimaliTotali))

                            Cell = Row.AddCell
                            Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                            Cell.Width = New RelativeWidth(5)
                        End If
                    End If
                Next
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Prendo le note di testata con posizione a piede e dico che vanno stampate
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Primo As Boolean = True
            ' Bottom notes use the same POSIZIONE and FATTURA rules as the top notes, with
            ' POSIZIONE FONDO.
            For Each NotaTestata As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' Stampo le note delle testata
                If (NotaTestata.CampiCodice.Item("POSIZIONE") & "").trim = "FONDO" Then
                    If CStr(NotaTestata.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        Dim Row As Table.IRow = Table.AddRow
                        ' KeepSolid keeps each bottom-note row whole on one page rather than
                        ' splitting it.
                        Row.KeepSolid = True
                        Dim Cell As Table.ICell = Row.AddCell
                        Cell.Width = New RelativeWidth(4)
                        Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Dim Text As Text.IText = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

                        Cell = Row.AddCell
                        Cell.Width = New RelativeWidth(46)
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        ' Only the first bottom note gets 50 units of space above it, separating
                        ' the notes from the totals; later notes get 3.
                        If Primo Then
                            Cell.Paddings.Top = 50
                            Cell.Paddings.Bottom = 3
                            Primo = False
                        Else
                            Cell.Paddings.Vertical = 3
                        End If
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StyleDatiTestata
                        Text.AddContent(NotaTestata.Nota)

                        ' The six cells after the note repeat the 5, 10, 10, 10, 10 and 5 widths,
                        ' bordered but empty.
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(5)
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        Cell = Row.AddCell
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Width = New RelativeWidth(10)
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New RelativeWidth(10)
                        Cell = Row.AddCell
                        Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New RelativeWidth(5)
                    End If
                End If
            Next
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the lines of one kind from RigheFattura: the Prodotto pass takes Prodotto and
    ''' Prodotto_nuovo lines and the Servizio pass takes Servizio and Servizio_generico lines, so
    ''' Commento lines are picked by neither of the two calls made here. For each selected line it
    ''' may add a reference row, then the line row, adds the line's rounded taxable amount to
    ''' ElencoImponibili under its VAT code and adds the line's note rows. After the loop a Sub
    ''' total row is added when at least one line was printed and the sum is above 0.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Righe(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal RigheFattura As ArrayList, ByVal TipoRigaSel As TelnoVan.TelnoVan.TipoRigaCicloAttivo)
        Try
            Dim FunzioniProdotto As New PWKernel.FunzioniProdotti(Login)

            Dim StyleDatiTestata As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

            Dim row As Table.IRow
            Dim cella As Table.ICell
            Dim text As Text.IText

            ' conta numbers the printed lines from 1 within this pass, and subtotale sums their
            ' unrounded net amounts.
            Dim conta As Integer = 0
            Dim subtotale = New Decimal()
            ' Reset on each call, so each pass prints the reference of its first line whenever
            ' that reference is not blank.
            Dim RiferimentiPrecedenti As String = ""
            Dim DataRiferimentiPrecedenti As Integer = 0

            For Each RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In RigheFattura
                Dim TipoRigaSelezionato As Boolean = False
                If TipoRigaSel = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' Or evaluates both sides, which has no effect here since both are plain
                    ' comparisons.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Or RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_nuovo Then
                        TipoRigaSelezionato = True
                    End If
                ElseIf TipoRigaSel = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio Then
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio Or RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio_generico Then
                        TipoRigaSelezionato = True
                    End If
                End If

                If TipoRigaSelezionato Then
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Se il riferimento o la dataRiferimenti sono cambiate aggiugo la riga per stamparle
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If RigaFattura.Riferimenti <> RiferimentiPrecedenti Or RigaFattura.DataRiferimenti <> DataRiferimentiPrecedenti Then
                        PDF_Body_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                    End If
                    RiferimentiPrecedenti = RigaFattura.Riferimenti
                    DataRiferimentiPrecedenti = RigaFattura.DataRiferimenti
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    Dim PrezzoScontatoRiga As Decimal
                    ' Services take the discounted amount returned for the line as it is, while
                    ' products multiply it by Quantita; a product with a discounted price of 8.50
                    ' and quantity 4 gives 34.00. That figure is what the net-amount cell shows
                    ' and what the subtotal adds.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio Or RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio_generico Then
                        PrezzoScontatoRiga = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave)
                    Else
                        PrezzoScontatoRiga = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita
                    End If

                    ' conta is counted before the row is added, so the first product shows 1.
                    conta += 1
                    subtotale += PrezzoScontatoRiga
                    row = Table.AddRow
                    ' Num pos ord
                    cella = row.AddCell
                    cella.Width = New RelativeWidth(4)
                    cella.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                    cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    ' Five units of top padding on every cell keep the text of consecutive line
                    ' rows apart.
                    cella.Paddings.Top = 5
                    cella.Paddings.Horizontal = 3
                    cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = cella.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    text.Style = StyleDatiTestata
                    ' The sequence number is printed only in the product pass; service rows leave
                    ' the item cell empty but still count towards conta for the subtotal check.
                    If TipoRigaSel = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                        text.AddContent(conta)
                    End If

                    ' Descrizione
                    cella = row.AddCell
                    cella.Width = New RelativeWidth(46)
                    cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    cella.Paddings.Top = 5
                    cella.Paddings.Horizontal = 3
                    cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = cella.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    text.Style = StyleDatiTestata

                    ' Description source by type: products use the catalogue description,
                    ' preferring an English text meant for invoices; Servizio shows the code and
                    ' the stored description; Servizio_generico, Commento and Prodotto_nuovo show
                    ' only the stored description.
                    Select Case RigaFattura.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBData, RigaFattura.Prodotto, True, False)
                            ' A product code that no longer resolves is logged and printed with the
                            ' description stored on the line, so the pass, its subtotal and the VAT
                            ' totals still hold every line.
                            Dim Descrizione As String = RigaFattura.DescrizioneProdotto
                            If (Prodotto.Codice & "").Trim = "" Then
                                Utility.LogRecord(New Exception("er_PrelevaProdotto"), Login.Utente)
                            Else
                                Descrizione = Prodotto.Descrizione
                                ' Scans the product's descriptions in order and stops at the first
                                ' with Lingua EN, a non-blank value and a type of
                                ' FattureVenditeAcquisti or Entrambe; with none, the base
                                ' description stays.
                                For Each DescrizioneInLingua As PWKernel.FunzioniProdotti.DescrizioneProdotto In Prodotto.DescrizioniInLingua
                                    If DescrizioneInLingua.Lingua = "EN" Then
                                        If (DescrizioneInLingua.Valore & "").Trim <> "" Then
                                            If DescrizioneInLingua.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.FattureVenditeAcquisti _
                                            Or DescrizioneInLingua.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Entrambe Then
                                                Descrizione = DescrizioneInLingua.Valore
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' Products always show their code, a dash and the chosen description.
                            text.AddContent(RigaFattura.Prodotto & " - " & Descrizione)
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio_generico, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_nuovo
                            text.AddContent(RigaFattura.DescrizioneProdotto)
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio
                            text.AddContent(RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto)
                    End Select

                    ' Unità di misura
                    cella = row.AddCell
                    cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    cella.Width = New RelativeWidth(5)
                    cella.Paddings.Top = 5
                    cella.Paddings.Horizontal = 3
                    cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    ' Unit of measure and quantity are shown only for product lines; service rows
                    ' leave both cells empty.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Or RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_nuovo Then
                        text = cella.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        text.Style = StyleDatiTestata
                        text.AddContent(RigaFattura.UnitaMisura)
                    End If

                    ' Quantità
                    cella = row.AddCell
                    cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    cella.Width = New RelativeWidth(10)
                    cella.Paddings.Top = 5
                    cella.Paddings.Horizontal = 3
                    cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Or RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_nuovo Then
                        text = cella.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        text.Style = StyleDatiTestata
                        ' Quantity is formatted with no decimals in the en-US format, so 1500
                        ' prints as 1,500 and 2.25 as 2.
                        text.AddContent(RigaFattura.Quantita.ToString("N0", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                    End If

                    ' Prezzo
                    cella = row.AddCell
                    cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    cella.Width = New RelativeWidth(10)
                    cella.Paddings.Top = 5
                    cella.Paddings.Horizontal = 3
                    cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = cella.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = StyleDatiTestata
                    ' The unit price always shows three decimals in the en-US format: 1234.5
                    ' prints as 1,234.500.
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then text.AddContent(RigaFattura.Prezzo.ToString("N3", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                    ' Sconti
                    cella = row.AddCell
                    cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    cella.Width = New RelativeWidth(10)
                    cella.Paddings.Top = 5
                    cella.Paddings.Horizontal = 3
                    cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = cella.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = StyleDatiTestata
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                        Dim percsconto As String = ""
                        ' A zero discount is left out and each non-zero one is shown with two
                        ' decimals and a "%". Discounts of 10 and 5 give "10.00%,5.00%". With
                        ' Sconto1 at 0 and Sconto2 at 5, the text is "5.00%".
                        If RigaFattura.Sconto1 <> 0 Then percsconto = percsconto & RigaFattura.Sconto1.ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                        If RigaFattura.Sconto2 <> 0 Then percsconto = percsconto & If(percsconto = "", "", ",") & RigaFattura.Sconto2.ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                        If RigaFattura.Sconto3 <> 0 Then percsconto = percsconto & If(percsconto = "", "", ",") & RigaFattura.Sconto3.ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                        text.AddContent(percsconto)
                    End If

                    ' Importo netto
                    cella = row.AddCell
                    cella.Width = New RelativeWidth(10)
                    cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    cella.Paddings.Top = 5
                    cella.Paddings.Horizontal = 3
                    cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = cella.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    text.Style = StyleDatiTestata

                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                        ' Rounded to 2 decimals with the default of Math.Round, which sends halves
                        ' to the even digit, so 2.345 shows as 2.34; the N format then adds en-US
                        ' grouping.
                        text.AddContent(Math.Round(PrezzoScontatoRiga, 2).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                    End If

                    ' Codice iva
                    cella = row.AddCell
                    cella.Width = New RelativeWidth(5)
                    cella.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    cella.Paddings.Top = 5
                    cella.Paddings.Horizontal = 3
                    cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    text = cella.AddText
                    text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    text.Style = StyleDatiTestata
                    ' The VAT column shows the line's code as stored, while the tax rows show its
                    ' description.
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then text.AddContent(RigaFattura.CodiceIva)

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' aggiungo le dichiarazioni di iva della riga al Hashtable
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Chiave RigaFattura.CodiceIva
                    ' Valore PrezzoScontatoRiga
                    If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                        ' Esiste già la dichiarazione nella hash allora addiziono al valore esistente il valore della riga corrente
                        Dim PrezzoImponibile As Decimal = CDec(ElencoImponibili.Item(RigaFattura.CodiceIva))
                        ' The amount is fetched again from
                        ' CalcolaPrezzoScontatoRigaFatturaProforma and rounded to 2 decimals
                        ' before being added, so the VAT base is a sum of rounded line amounts
                        ' while the subtotal sums unrounded ones. Lines of 1.004 and 2.004 give a
                        ' base of 3.00 and a subtotal of 3.008, which prints as 3.01.
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Or RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_nuovo Then
                            PrezzoImponibile += Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita, 2)
                        Else
                            PrezzoImponibile += Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2)
                        End If
                        ' Hashtable values are Objects; the stored Decimal is read back with CDec
                        ' and the new sum written over it.
                        ElencoImponibili.Item(RigaFattura.CodiceIva) = PrezzoImponibile

                    Else
                        ' Non esiste la dichiarazione nella hash perciò creo la dichiarazione con il suo valore
                        Dim PrezzoImponibile As Decimal = New Decimal
                        ' First line with this code: the same type rule and rounding decide the
                        ' starting value of its entry.
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Or RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto_nuovo Then
                            PrezzoImponibile = Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita, 2)
                        Else
                            PrezzoImponibile = Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2)
                        End If
                        ' The first line with a code creates its entry; a blank CodiceIva gets an
                        ' entry too, under an empty key, and every reader of the table skips it.
                        ElencoImponibili.Add(RigaFattura.CodiceIva, PrezzoImponibile)
                    End If
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    ' Aggiungo le note della riga
                    PDF_Body_RigheDoc_Dati_Note(Table, RigaFattura)
                End If
            Next

            ' A pass with no selected lines, or whose amounts sum to 0 or less, adds no Sub total
            ' row.
            If conta > 0 Then
                If subtotale > 0 Then PDF_Body_RigheDoc_Dati_SubTotale(Table, subtotale)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row per note of the line whose RIPORTASUFATTURA value, after Trim, is exactly
    ''' "true"; this check does not lower-case, so "True" is skipped. The note goes into the
    ''' description cell, indented 8 units, and the other cells carry only borders to keep the grid.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Note(ByRef Table As Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim Style As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Italic), Graphics.Brushes.Black)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Note
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Stampo solo le note da riportare in fattura
                If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").Trim <> "true" Then
                Else
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Aggiungo riga Note
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Dim Row As Table.IRow = Table.AddRow

                    ' Cell per il num pos or 
                    Dim Cell As Table.ICell = Row.AddCell
                    Cell.Width = New RelativeWidth(4)
                    Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Dim Text As Text.IText = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

                    ' Cell nota
                    Cell = Row.AddCell
                    Cell.Width = New RelativeWidth(46)
                    Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Paddings.Right = 3
                    Cell.Paddings.Left = 8
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = Style
                    ' The lines were fetched with HTML notes, and AddRichContent reads the note's
                    ' markup as formatting instead of printing it as text.
                    Text.AddRichContent(Nota.Nota)

                    ' Cella quantità
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(5)

                    ' Cella Prezzo
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    ' Cella Prezzo scontato
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    ' Cella % Sconto
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)

                    ' Cella Importo Totale
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(10)
                    ' Cella codice iva
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                    Cell.Width = New RelativeWidth(5)
                End If
            Next
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a bold Sub total row with the amount in the net-amount column, formatted with two
    ''' decimals in the current culture. The SubTotale &gt; 0 check repeats the caller's, so a zero
    ''' or negative amount adds nothing whichever code calls it.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_SubTotale(ByRef Table As Table.ITable, ByVal SubTotale As Decimal)
        Try
            Dim StyleDatiTestataimporti As New Text.Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)

            If SubTotale > 0 Then
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                ' Stampo riga per riportare il totale del progressivo della pagina
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Dim Row As Table.IRow = Table.AddRow

                Dim Cell As Table.ICell = Row.AddCell
                Cell.Width = New RelativeWidth(4)
                Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Dim Text As Text.IText = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(46)
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                ' Ten units of vertical padding, as in the tax rows, set the subtotal apart from
                ' the lines.
                Cell.Paddings.Vertical = 10
                Cell.Paddings.Horizontal = 5
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDatiTestataimporti
                Text.AddContent("Sub total: ")
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(5)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                ' Importo Netto
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Paddings.Vertical = 10
                Cell.Paddings.Horizontal = 3
                Cell.Width = New RelativeWidth(10)
                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDatiTestataimporti
                ' The Decimal goes through Decimal.Parse, which converts it to text in the current
                ' culture and reads it back, before the N2 format.
                Text.AddContent(Decimal.Parse(SubTotale).ToString("N2"))

                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Width = New RelativeWidth(5)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Sets the divider of the line table, marked Inner, to one full-width cell with a black top
    ''' line and the centred text CONTINUA ALLA PROSSIMA PAGINA in 8-point type. TestataFattura is
    ''' passed but not read.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)
        Try
            Dim StyleDivider As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
            Dim Divider As Table.IDivider = TablePrincipale.Divider

            Divider.Inner = True

            Dim Cell As Table.ICell = Divider.AddCell
            Dim TableIntestazione As Table.ITable = Cell.AddTable
            TableIntestazione.Spacings.All = 0
            ' Zero spacing and padding keep the divider text close to its top line.
            TableIntestazione.Paddings.All = 0

            Dim Row As Table.IRow = TableIntestazione.AddRow
            Dim Cell2 As Table.ICell = Row.AddCell
            Cell2.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell2.Alignment.Vertical = Alignment.Middle
            Dim Text As Text.IText = Cell2.AddText
            Text.Style = StyleDivider
            Text.Alignment = TextAlignment.Center
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PDF_Body_Footer(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Forwards to PDF_Body_Footer_TotaleFattura with the same arguments and logs anything that
        ' escapes from it.
        Try
            Dim StyleDatiTestataimporti As New Text.Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyleDatiTestata As New Text.Style(New Graphics.Font("Arial", 9), Graphics.Brushes.Black)

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Stampo il total della fattura che riporta anche la tabella dei vari imponibili
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            PDF_Body_Footer_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the closing 50-unit row of TableDettagli with three boxes: the VAT breakdown with any
    ''' exemption note (33 units), the due dates (42) and the grand total (25). The VAT breakdown is
    ''' built first because it sums TotaleImposta, which both the computed due dates and the grand
    ''' total use. With a header key of 0 or less, the due dates are skipped and the total box holds
    ''' only a space.
    ''' </summary>
    Private Sub PDF_Body_Footer_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StyleTotaleFattura As New Text.Style(New Graphics.Font("Arial", 10, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyleTotaleFatturaValuta As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
            Dim StyleFormaPagamento As New Text.Style(New Graphics.Font("Arial", 4), Graphics.Brushes.Black)
            Dim StyleTastoSconto As New Text.Style(New Graphics.Font("Arial", 6), Graphics.Brushes.Black)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo il la riga per racchiudere la scadenza e i totali
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Row As Table.IRow = Table.AddRow
            ' Fixed height of 50 for the totals row.
            Row.Height = New FixedHeight(50)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo la cell per la scadenza e le dichiarazioni di esenzione IVA
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim Cell As Table.ICell = Row.AddCell

            ' The VAT box has borders on the top, left and bottom; the box to its right supplies
            ' the line between them.
            Cell.Width = New RelativeWidth(33)
            Cell.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim TableDichIVA As Siberix.Report.Table.ITable = Cell.AddTable

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo riga titoli IVA
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim RowSub As Table.IRow = TableDichIVA.AddRow
            ' Title row of the VAT table: VAT code 50, taxable 25, tax 25, in 4-point type.
            Dim CellSub As Table.ICell = RowSub.AddCell
            CellSub.Paddings.Vertical = 1
            CellSub.Paddings.Horizontal = 1
            CellSub.Width = New RelativeWidth(50)
            Dim TextSub As Text.IText = CellSub.AddText
            TextSub.Style = StyleFormaPagamento
            If Language.ContainsKey("htpdoc_iva") Then
                TextSub.AddContent(Language.Item("htpdoc_iva"))
            Else
                TextSub.AddContent("iva")
            End If

            CellSub = RowSub.AddCell
            CellSub.Paddings.Vertical = 1
            CellSub.Paddings.Horizontal = 1
            CellSub.Width = New RelativeWidth(25)
            TextSub = CellSub.AddText
            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextSub.Style = StyleFormaPagamento
            If Language.ContainsKey("htpdoc_imponibile") Then
                TextSub.AddContent(Language.Item("htpdoc_imponibile"))
            Else
                TextSub.AddContent("imponibile")
            End If

            CellSub = RowSub.AddCell
            CellSub.Paddings.Vertical = 1
            CellSub.Paddings.Horizontal = 1
            CellSub.Width = New RelativeWidth(25)
            TextSub = CellSub.AddText
            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextSub.Style = StyleFormaPagamento
            If Language.ContainsKey("htpdoc_imposta") Then
                TextSub.AddContent(Language.Item("htpdoc_imposta"))
            Else
                TextSub.AddContent("imposta")
            End If

            ' Running sum of the per-code taxes, each already rounded to 2 decimals, so it equals
            ' the sum of the figures printed in the table.
            Dim TotaleImposta As Decimal = New Decimal()
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Stampo le varie dichiarazioni di esenzione IVA 
            ' Se esistono in hashtable
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If Not ElencoImponibili Is Nothing Then
                ' Same loop and formula as the tax rows in the line table: each non-blank code
                ' gets a row with its description, taxable amount and tax, both amounts in en-US
                ' format, and codes with 0 tax are listed here as well. A taxable 1000.00 at rate
                ' 10 gives 100.00, and 20.00 at rate 5.5 gives 1.10, so TotaleImposta becomes
                ' 101.10.
                For Each Dichiarazione In ElencoImponibili
                    If CStr(Dichiarazione.key.ToString & "").trim <> "" Then
                        Dim body As Table.IRow = TableDichIVA.AddRow
                        Dim cella As Table.ICell = body.AddCell
                        cella.Paddings.Vertical = 1
                        cella.Paddings.Horizontal = 1
                        cella.Width = New RelativeWidth(50)
                        Dim text As Text.IText = cella.AddText()
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        text.Style = StyleTastoSconto

                        ' When the code has an extra description, the cell uses rich content:
                        ' code, " - ", the extra text, a <br> line break and the main description;
                        ' without one it is plain "code - description".
                        Dim descrizione As String = Utility.GetCodeValue(DBData, "an_assogiva", Dichiarazione.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                        If (descrizione & "").Trim <> "" Then
                            text.AddRichContent(Dichiarazione.key.ToString & " - " & descrizione & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Dichiarazione.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                        Else
                            text.AddContent(Dichiarazione.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Dichiarazione.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                        End If

                        Dim Imponibile As Decimal = Dichiarazione.value
                        Dim PercentualeIva As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Dichiarazione.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
                        Dim ImpostaTotale As Decimal = Math.Round((Imponibile / 100) * PercentualeIva, 2, MidpointRounding.AwayFromZero)
                        TotaleImposta += ImpostaTotale

                        cella = body.AddCell
                        cella.Paddings.Vertical = 1
                        cella.Paddings.Horizontal = 1
                        cella.Width = New RelativeWidth(25)
                        text = cella.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        text.Style = StyleTastoSconto
                        ' The en-US N format gives two decimals with comma grouping: 1234.5 prints
                        ' as 1,234.50.
                        text.AddContent(Imponibile.ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                        cella = body.AddCell
                        cella.Paddings.Vertical = 1
                        cella.Paddings.Horizontal = 1
                        cella.Width = New RelativeWidth(25)
                        text = cella.AddText
                        text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        text.Style = StyleTastoSconto
                        text.AddContent(ImpostaTotale.ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                    End If
                Next
            End If

            Dim DichiarazioneEsenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione
            DichiarazioneEsenzione = Nothing

            ' A positive EsenzioneIVA loads the exemption declaration; the -1 branch does nothing,
            ' so for any other value no declaration is loaded.
            If TestataFattura.EsenzioneIVA > 0 Then
                DichiarazioneEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIVA)
            ElseIf TestataFattura.EsenzioneIVA = -1 Then
            End If

            ' A declaration with a positive Codice adds its note in a full-width row below the VAT
            ' rows.
            If DichiarazioneEsenzione.Codice > 0 Then
                '''''''''''''''''''''''''''''''''''''''''''''''''''
                ' Stampo la dichiarazione di esenzione IVA 
                ' e la recupero hdalla tabella se esiste
                '''''''''''''''''''''''''''''''''''''''''''''''''''''
                Dim Body As Table.IRow = TableDichIVA.AddRow
                Dim Cella As Table.ICell = Body.AddCell
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Width = New RelativeWidth(100)
                Dim Text As Text.IText = Cella.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleTotaleFatturaValuta
                Text.AddContent(DichiarazioneEsenzione.Nota)
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo la cell per le note per aventuali scadenze
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Cell = Row.AddCell

            ' Due-date box, 42 units wide, with top, left and bottom borders like the VAT box.
            Cell.Width = New RelativeWidth(42)
            Cell.Borders.Top = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            TableDichIVA = Cell.AddTable
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo riga titolo Modalità pagamento 1
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            RowSub = TableDichIVA.AddRow
            ' Title row of the due-date box, one full-width cell with the dictionary label.
            CellSub = RowSub.AddCell
            CellSub.Paddings.Vertical = 1
            CellSub.Paddings.Horizontal = 1
            CellSub.Width = New RelativeWidth(100)
            TextSub = CellSub.AddText
            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextSub.Style = StyleFormaPagamento
            If Language.ContainsKey("htpdoc_scadenze") Then
                TextSub.AddContent(Language.Item("htpdoc_scadenze"))
            Else
                TextSub.AddContent("scadenze")
            End If

            Dim ModalitaPag As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim CalcoloScadenze As ArrayList
            ' Conta is set to 1 but the due-date grid below indexes the list directly.
            Dim Conta As Integer = 1

            ' Due dates need a saved invoice: with a key of 0 or less this block is skipped and
            ' the box shows only its title.
            If TestataFattura.Chiave > 0 Then
                ' Advance payments: the sum of VALORE in dt_fatven_acco for this invoice, read
                ' with a parameter; SUM over no rows returns NULL, which arrives as DBNull and
                ' leaves the advance at 0.
                Dim strSQL As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
                Dim valore As Object
                Using Comando As New OdbcCommand(strSQL, DBData)
                    ' ODBC parameters are positional, so the value fills the single ? marker
                    ' whatever name is given here.
                    Comando.Parameters.AddWithValue("CHIAVEFATTURA", CStr(TestataFattura.Chiave))
                    valore = Comando.ExecuteScalar()
                End Using
                Dim accontoTutteLeRate As Decimal = New Decimal()
                If Not valore Is DBNull.Value Then
                    ' The scalar result is converted to Decimal on assignment.
                    accontoTutteLeRate = valore
                End If

                ' Stored due dates come first; only when the invoice has none are they computed
                ' from the payment terms further down.
                CalcoloScadenze = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)

                ' Up to nine due dates are laid out column by column in three rows: row 1 holds
                ' items 0, 3 and 6, row 2 items 1, 4 and 7, row 3 items 2, 5 and 8, and a missing
                ' slot gets a single space. With five due dates the rows read 0, 3, blank; 1, 4,
                ' blank; 2, blank, blank. Items from index 9 on are not printed.
                If Not CalcoloScadenze Is Nothing AndAlso CalcoloScadenze.Count > 0 Then

                    Dim RigaScadenzaAttuale As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma

                    If CalcoloScadenze.Count >= 1 Then

                        RowSub = TableDichIVA.AddRow
                        CellSub = RowSub.AddCell
                        CellSub.Paddings.Vertical = 1
                        CellSub.Paddings.Horizontal = 1
                        CellSub.Width = New RelativeWidth(34)
                        TextSub = CellSub.AddText
                        TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextSub.Style = StyleTastoSconto
                        ' Each entry shows the due date as dd/MM/yyyy, three spaces and the
                        ' amount.
                        RigaScadenzaAttuale = CalcoloScadenze.Item(0)
                        ' A negative stored amount is printed with its sign removed, so -250.00
                        ' and 250.00 look the same; stored amounts use the current culture's N
                        ' format, unlike the computed ones.
                        If RigaScadenzaAttuale.Importo < 0 Then
                            TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RigaScadenzaAttuale.Importo).ToString("N"))
                        Else
                            TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RigaScadenzaAttuale.Importo.ToString("N"))
                        End If

                        If CalcoloScadenze.Count >= 4 Then
                            ' Second slot of the first row: item 3 when there are at least four
                            ' due dates, otherwise a space.
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(34)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            RigaScadenzaAttuale = CalcoloScadenze.Item(3)
                            If RigaScadenzaAttuale.Importo < 0 Then
                                TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RigaScadenzaAttuale.Importo).ToString("N"))
                            Else
                                TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RigaScadenzaAttuale.Importo.ToString("N"))
                            End If
                        Else
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(34)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            TextSub.AddContent(" ")
                        End If

                        If CalcoloScadenze.Count >= 7 Then
                            ' Third slot of the first row: item 6 when there are at least seven
                            ' due dates, otherwise a space.
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(34)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            RigaScadenzaAttuale = CalcoloScadenze.Item(6)
                            If RigaScadenzaAttuale.Importo < 0 Then
                                TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RigaScadenzaAttuale.Importo).ToString("N"))
                            Else
                                TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RigaScadenzaAttuale.Importo.ToString("N"))
                            End If
                        Else
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(34)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            TextSub.AddContent(" ")
                        End If
                    End If

                    If CalcoloScadenze.Count >= 2 Then
                        ' Second row starts with item 1 and exists only when there are at least
                        ' two due dates.
                        RowSub = TableDichIVA.AddRow
                        CellSub = RowSub.AddCell
                        CellSub.Paddings.Vertical = 1
                        CellSub.Paddings.Horizontal = 1
                        CellSub.Width = New RelativeWidth(33)
                        TextSub = CellSub.AddText
                        TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextSub.Style = StyleTastoSconto

                        Dim RowScadenzaAttuale As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma
                        RowScadenzaAttuale = CalcoloScadenze.Item(1)
                        If RowScadenzaAttuale.Importo < 0 Then
                            TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RowScadenzaAttuale.Importo).ToString("N"))
                        Else
                            TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScadenzaAttuale.Importo.ToString("N"))
                        End If

                        If CalcoloScadenze.Count >= 5 Then
                            ' Item 4 in the middle slot when there are at least five due dates,
                            ' otherwise a space.
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto

                            RowScadenzaAttuale = CalcoloScadenze.Item(4)
                            If RowScadenzaAttuale.Importo < 0 Then
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RowScadenzaAttuale.Importo).ToString("N"))
                            Else
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScadenzaAttuale.Importo.ToString("N"))
                            End If
                        Else
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            TextSub.AddContent(" ")
                        End If

                        If CalcoloScadenze.Count >= 8 Then
                            ' Item 7 in the last slot when there are at least eight due dates,
                            ' otherwise a space.
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto

                            RowScadenzaAttuale = CalcoloScadenze.Item(7)
                            If RowScadenzaAttuale.Importo < 0 Then
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RowScadenzaAttuale.Importo).ToString("N"))
                            Else
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScadenzaAttuale.Importo.ToString("N"))
                            End If
                        Else
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            TextSub.AddContent(" ")
                        End If
                    End If

                    If CalcoloScadenze.Count >= 3 Then
                        ' Third row starts with item 2 and exists only when there are at least
                        ' three due dates.
                        RowSub = TableDichIVA.AddRow
                        CellSub = RowSub.AddCell
                        CellSub.Paddings.Vertical = 1
                        CellSub.Paddings.Horizontal = 1
                        CellSub.Width = New RelativeWidth(33)
                        TextSub = CellSub.AddText
                        TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TextSub.Style = StyleTastoSconto

                        Dim RowScadenzaAttuale As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma
                        RowScadenzaAttuale = CalcoloScadenze.Item(2)
                        If RowScadenzaAttuale.Importo < 0 Then
                            TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RowScadenzaAttuale.Importo).ToString("N"))
                        Else
                            TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScadenzaAttuale.Importo.ToString("N"))
                        End If

                        If CalcoloScadenze.Count >= 6 Then
                            ' Item 5 in the middle slot when there are at least six due dates,
                            ' otherwise a space.
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto

                            RowScadenzaAttuale = CalcoloScadenze.Item(5)
                            If RowScadenzaAttuale.Importo < 0 Then
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RowScadenzaAttuale.Importo).ToString("N"))
                            Else
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScadenzaAttuale.Importo.ToString("N"))
                            End If
                        Else
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            TextSub.AddContent(" ")
                        End If

                        If CalcoloScadenze.Count >= 9 Then
                            ' Item 8 in the last slot when there are at least nine due dates,
                            ' otherwise a space.
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto

                            RowScadenzaAttuale = CalcoloScadenze.Item(8)
                            If RowScadenzaAttuale.Importo < 0 Then
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Decimal.Negate(RowScadenzaAttuale.Importo).ToString("N"))
                            Else
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScadenzaAttuale.Importo.ToString("N"))
                            End If
                        Else
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            TextSub.AddContent(" ")
                        End If
                    End If
                Else
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' Prelevo le modalità di pagamento e la loro validazione e le stampo
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    CalcoloScadenze = ModalitaPag.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - accontoTutteLeRate, TotaleImposta, Intestatario.AttributiFinanziari, 0, 0)

                    ' Computed due dates use the invoice date, the payment terms, the total less
                    ' all advances as the base, TotaleImposta as the tax and the owner's financial
                    ' attributes; a total of 1000.00 with 200.00 in advances passes 800.00. The
                    ' entries go into the same three-row grid as the stored due dates.
                    If Not CalcoloScadenze Is Nothing AndAlso CalcoloScadenze.Count > 0 Then

                        Dim RigaScadenzaAttuale As PWKernel.FunzioniModalitaPagamento.Scadenza

                        If CalcoloScadenze.Count >= 1 Then
                            RowSub = TableDichIVA.AddRow
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(34)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto
                            RigaScadenzaAttuale = CalcoloScadenze.Item(0)
                            ' Each computed entry prints ValoreRata plus ValoreIva in en-US
                            ' format, so an installment of 400.00 with 44.00 of VAT shows 444.00
                            ' after its date.
                            TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RigaScadenzaAttuale.ValoreRata + RigaScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            If CalcoloScadenze.Count >= 4 Then
                                ' Item 3 fills the second slot of the first row when there are
                                ' four or more computed due dates.
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(34)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto
                                RigaScadenzaAttuale = CalcoloScadenze.Item(3)
                                TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RigaScadenzaAttuale.ValoreRata + RigaScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(34)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto
                                TextSub.AddContent(" ")
                            End If

                            If CalcoloScadenze.Count >= 7 Then
                                ' Item 6 fills the last slot of the first row when there are seven
                                ' or more.
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(34)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto
                                RigaScadenzaAttuale = CalcoloScadenze.Item(6)
                                TextSub.AddContent(Date.ParseExact(RigaScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RigaScadenzaAttuale.ValoreRata + RigaScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(34)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto
                                TextSub.AddContent(" ")
                            End If
                        End If

                        If CalcoloScadenze.Count >= 2 Then
                            ' Second row of computed due dates, built only when there are at least
                            ' two.
                            RowSub = TableDichIVA.AddRow
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto

                            Dim RowScadenzaAttuale As PWKernel.FunzioniModalitaPagamento.Scadenza
                            RowScadenzaAttuale = CalcoloScadenze.Item(1)
                            TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScadenzaAttuale.ValoreRata + RowScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            If CalcoloScadenze.Count >= 5 Then
                                ' Items 4 and 7 fill the later slots of this row when the list
                                ' reaches five and eight entries.
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(33)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto

                                RowScadenzaAttuale = CalcoloScadenze.Item(4)
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScadenzaAttuale.ValoreRata + RowScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(33)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto
                                TextSub.AddContent(" ")
                            End If

                            If CalcoloScadenze.Count >= 8 Then
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(33)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto

                                RowScadenzaAttuale = CalcoloScadenze.Item(7)
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScadenzaAttuale.ValoreRata + RowScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(33)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto
                                TextSub.AddContent(" ")
                            End If
                        End If

                        If CalcoloScadenze.Count >= 3 Then
                            ' Third row of computed due dates, built only when there are at least
                            ' three.
                            RowSub = TableDichIVA.AddRow
                            CellSub = RowSub.AddCell
                            CellSub.Paddings.Vertical = 1
                            CellSub.Paddings.Horizontal = 1
                            CellSub.Width = New RelativeWidth(33)
                            TextSub = CellSub.AddText
                            TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TextSub.Style = StyleTastoSconto

                            Dim RowScadenzaAttuale As PWKernel.FunzioniModalitaPagamento.Scadenza
                            RowScadenzaAttuale = CalcoloScadenze.Item(2)
                            TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScadenzaAttuale.ValoreRata + RowScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            If CalcoloScadenze.Count >= 6 Then
                                ' Items 5 and 8 fill the later slots of this row when the list
                                ' reaches six and nine entries.
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(33)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto

                                RowScadenzaAttuale = CalcoloScadenze.Item(5)
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScadenzaAttuale.ValoreRata + RowScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(33)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto
                                TextSub.AddContent(" ")
                            End If

                            If CalcoloScadenze.Count >= 9 Then
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(33)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto

                                RowScadenzaAttuale = CalcoloScadenze.Item(8)
                                TextSub.AddContent(Date.ParseExact(RowScadenzaAttuale.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScadenzaAttuale.ValoreRata + RowScadenzaAttuale.ValoreIva).ToString("N", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                CellSub = RowSub.AddCell
                                CellSub.Paddings.Vertical = 1
                                CellSub.Paddings.Horizontal = 1
                                CellSub.Width = New RelativeWidth(33)
                                TextSub = CellSub.AddText
                                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TextSub.Style = StyleTastoSconto
                                TextSub.AddContent(" ")
                            End If
                        End If
                    End If
                End If
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Aggiungo la cell per il totale della fattura
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If TestataFattura.Chiave > 0 Then
                ' Grand total: the header Totale plus TotaleImposta, printed after the
                ' dictionary's totale label and the currency code in en-US format; a Totale of
                ' 1000.00 with 101.10 of tax and Valuta USD prints "totale: USD 1,101.10".
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(25)
                ' Borders on all four sides close the right end of the totals row.
                Cell.Borders.All = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

                TextSub = Cell.AddText
                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TextSub.Style = StyleTotaleFattura
                If Language.ContainsKey("totale") Then
                    TextSub.AddContent(Language.Item("totale"))
                Else
                    TextSub.AddContent("totale")
                End If
                TextSub.AddContent(": ")
                ' The sum goes through Decimal.Parse, which turns it into text in the current
                ' culture and reads it back, before the en-US N2 format.
                TextSub.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleImposta).ToString("N2", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))
            Else
                ' With no saved key the total box keeps its borders and holds only a space.
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(25)
                Cell.Borders.All = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

                TextSub = Cell.AddText
                TextSub.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TextSub.Style = StyleTotaleFattura
                TextSub.AddContent(" ")
            End If
        Catch ex As Exception
            ' A failure anywhere in the totals row is logged, and the boxes already added stay in
            ' the document.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#End Region
End Class
