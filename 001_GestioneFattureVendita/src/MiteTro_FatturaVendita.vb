''' <summary>
''' Produces the PDF of a sales invoice, pre-invoice or credit note with Siberix, over one ODBC
''' connection that GeneraStampa opens and closes. GeneraStampa loads the labels into the shared
''' Language field, fetches the invoice header and calls PDF, which sets up the page, letterhead and
''' page numbering and then hands over to PDF_Body. PDF_Body draws the heading, the lines and the
''' totals band, in that order, into one inner table. The lines pass fills a per-VAT-code Hashtable
''' of taxable amounts, which the totals pass reads for tax, due dates and grand total. Methods that
''' log and rethrow stop the print, while those that only log let it continue.
''' </summary>
Public Class MiteTro_FatturaVendita

    ''' <summary>
    ''' The login structure shared by every helper built in this class. Its DBAziendaString opens
    ''' the connection, and its Utente is the user written with each logged error.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from Login in the constructor. It supplies the label dictionary, the file paths, table
    ''' code lookups, path encryption and error logging used throughout the class.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Nothing until GeneraStampa assigns it. Every label lookup in the drawing methods calls
    ''' ContainsKey on it first and falls back to fixed text, so the drawing methods depend on
    ''' GeneraStampa having set it.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Kept from the constructor and passed unchanged as the second argument of
    ''' Utility.GetDictionary each time GeneraStampa loads the labels.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' Created once per instance with the same Login and reused for the header, lines, heading
    ''' notes and stored due dates. The DDT, product and payment helpers are instead created inside
    ''' the methods that need them.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    ''' <summary>
    ''' Used for the account holder, the billing and shipping records, their addresses and the
    ''' exemption declaration lookup.
    ''' </summary>
    Private FunzioniElementi As PWKernel.FunzioniElementi

    ''' <summary>
    ''' Only stores its arguments and builds the helpers. No connection is opened and no data is
    ''' read until GeneraStampa runs.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Login = LoginValue
        ' Because Utility is built from the same Login, logging and code lookups belong to the
        ' same user and company as the kernel helpers created below.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue

        ' Both helpers receive the same Login, so every later lookup through them works on the
        ' same company data as the connection opened in GeneraStampa.
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
    End Sub

    ''' <summary>
    ''' Builds the invoice or credit-note PDF for the given invoice key and returns the path of the
    ''' saved file in encrypted form. On any exception caught here it logs the error and returns "".
    ''' Most errors inside the drawing methods are logged where they occur and do not reach this handler.
    ''' A missing account holder or a failed invoice line does reach it, and no file is published.
    ''' </summary>
    Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Declared before Try so the Finally block can check its state and close it whatever
        ' happens inside.
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            ' This open connection is passed down by reference to the drawing methods that read
            ' data. It must stay open until PDF has returned, and it is closed only after Publish.
            DBData.Open()

            ' Labels always come from the "en" dictionary, whatever language the user has.
            Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")

            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita

            ' The header fetched here is the only source of invoice-level data. It travels through
            ' PDF into every section, and its number and date also name the output file.
            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)

            Dim NomeFile As String
            Dim PathFile As String
            ' The file name is made from the invoice number and the raw stored date, e.g. number
            ' 125 dated 20240131 gives "FTV_125_20240131.pdf". Printing the same invoice again
            ' targets the same name.
            NomeFile = "FTV_" & TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura & ".pdf"
            ' The file name is appended straight to the directory string that CreatePath returns
            ' for the GenericSaveTo type and the "GENERIC" argument.
            PathFile = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GenericSaveTo, "GENERIC") & NomeFile

            ' A new Report is created for each call. PDF adds a single section to it, and nothing
            ' is written to disk until Publish.
            Dim Report As New Siberix.Report.Report
            ' If PDF rethrows, Publish and the encryption below are skipped and control goes to
            ' the Catch. After the Finally closes the connection, the method falls through to
            ' return "".
            PDF(DBData, Report, TestataFattura)
            ' Publish renders the report built by PDF and writes it to PathFile as a PDF. An
            ' exception here also goes to the Catch, so no encrypted path is returned.
            Report.Publish(PathFile, Siberix.Report.FileFormat.Pdf)

            ' The connection is closed before encrypting the path. The Finally block checks the
            ' state, so a second Close does not happen.
            DBData.Close()

            ' The caller receives the path in the form produced by CryptData, not the plain path.
            ' The connection is already closed at this point.
            Return Utility.CryptData(PathFile)

        Catch ex As Exception
            ' Rethrown errors arrive here already logged by each method they passed through. A
            ' product lookup failing on one invoice line is therefore recorded five times: by
            ' PDF_Body_RigheDoc_Dati, PDF_Body_RigheDoc, PDF_Body, PDF and finally here.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' This runs on success and on failure, so the connection is released even when the
            ' header lookup or Publish throws.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        ' This is reached only after an exception. Callers must treat "" as "no file produced".
        Return ""
    End Function

#Region " Report "

    ''' <summary>
    ''' Sets up one A4 portrait section, adds the repeating page header and footer, then draws the
    ''' whole document body into a single container.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        ' Errors from the section setup or from PDF_Body are logged here and rethrown, so
        ' GeneraStampa does not publish a report whose body threw.
        Try

            Dim Section As Siberix.Report.Section.ISection
            ' Header, footer, page numbering and body all belong to this one section, so every
            ' page of the document shares the A4 portrait format.
            Section = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' PDF_Header and PDF_Footer catch their own errors and only log them. A missing
            ' letterhead or page number therefore does not stop the body from being drawn.
            PDF_Header(Section)
            PDF_Footer(Section)

            Dim Container As Siberix.Report.IContainer
            ' The body goes into a container named "ContainerDati". PDF_Body adds a single
            ' full-width table to it.
            Container = Section.AddContainer("ContainerDati")
            ' PDF_Body receives the connection and header unchanged. Anything it rethrows has
            ' already been logged there and is logged again below.
            PDF_Body(DBData, Container, TestataFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Throw without an argument rethrows the same exception with its stack trace. That is
            ' what makes GeneraStampa skip Publish.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Draws the letterhead on every page: logo, company name and the administrative office block,
    ''' within a 60-unit header.
    ''' </summary>
    Private Sub PDF_Header(ByRef Section As Siberix.Report.Section.ISection)
        Try
            ' Two styles are used: 9-point bold Arial for the company name, and 7-point Arial for
            ' the office caption and details.
            Dim StylebodyFatt As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleLeft As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Section.IHeader
            Header = Section.AddHeader
            ' With Repeat set, the letterhead is drawn on every page of the section, not only the
            ' first.
            Header.Repeat = True
            Header.Height = 60

            Dim pathlogo As String
            ' The logo is read from the GenericDirectory path for "GENERIC". That is a different
            ' path type from the GenericSaveTo folder where GeneraStampa writes the PDF.
            pathlogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GenericDirectory, "GENERIC") & "LogoAzienda.png"
            ' The logo is optional. Without the file the header keeps its text and leaves the logo
            ' area empty.
            If IO.File.Exists(pathlogo) Then
                Dim image As New Siberix.Graphics.Image(pathlogo)
                ' The logo is placed at x 20, y 10, to the left of the text blocks, which start at
                ' x 245.
                Dim file As Siberix.Report.IImage = Header.AddImage(image, 20, 10)
                ' Fixed logo size, so any image is scaled to 96 by 62 whatever its pixel size.
                file.Width = New Siberix.Report.FixedWidth(96)
                file.Height = New Siberix.Report.FixedHeight(62)
            End If

            Dim TextContent As Siberix.Report.Text.IText

            ' Text blocks are placed at fixed coordinates. The company name is at x 245, y 12. The
            ' caption is at x 245 and the details at x 325, both at y 25, so caption and details
            ' sit side by side.
            TextContent = Header.AddText(245, 12)
            TextContent.Style = StylebodyFatt
            TextContent.Alignment = Siberix.Report.TextAlignment.Left
            ' The company name is fixed text. It is not read from the database or the language
            ' dictionary.
            TextContent.AddContent("SAMPLE TRADING COMPANY")

            TextContent = Header.AddText(245, 25)
            TextContent.Style = StyleLeft
            TextContent.Alignment = Siberix.Report.TextAlignment.Left

            Dim testo As String
            testo = ""
            testo += "Administrative office:"
            testo += System.Environment.NewLine
            testo += System.Environment.NewLine

            ' The caption is followed by two line breaks. The details go into their own block at x
            ' 325 rather than under the caption.
            TextContent.AddContent(testo)

            TextContent = Header.AddText(325, 25)
            TextContent.Style = StyleLeft
            TextContent.Alignment = Siberix.Report.TextAlignment.Left

            testo = ""
            ' Four lines of office details are joined with NewLine. They are fixed text and change
            ' only in this code.
            testo += "Sample Business Park -  PO Box 0000, Sample City"
            testo += System.Environment.NewLine + "Tel: +00 (00) 0000000   -  Fax: +00 (00) 0000001"
            testo += System.Environment.NewLine + "e-mail:  sales@company.example"
            testo += System.Environment.NewLine + "Paid Up Share Capital of AED 1,000,000.00"

            TextContent.AddContent(testo)
        Catch ex As Exception
            ' Errors are logged and swallowed. The letterhead may be only partly drawn, and the
            ' report still goes on to the body.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeating footer with a light grey rule and the page number.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            ' 8-point Arial, used only for the page number text.
            Dim StyleLeft As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter
            Footer = Section.AddFooter
            ' Repeat puts the grey rule and the page number area on every page.
            Footer.Repeat = True
            Footer.Height = 20

            Dim Tbl As Siberix.Report.Table.ITable
            ' This empty table only draws the grey top rule across the 575-unit width.
            Tbl = Footer.AddTable(10, 0)
            Tbl.Width = New Siberix.Report.FixedWidth(575)
            Tbl.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' Page numbering is a property of the section and is assigned at the end of this
            ' method. It is not content added to the footer itself.
            Dim PN As New Siberix.Report.Section.PageNumbering
            ' In the template, {0} takes the current page and {1} the page count.
            PN.Template = "Pagina {0} di {1}"
            PN.Style = StyleLeft
            ' OffsetY 9 sets the vertical offset of the number text, which places it below the
            ' rule at the top of the footer.
            PN.OffsetY = 9
            PN.Continue = False
            PN.SkipFirst = False

            ' Assigning PageNumbering to the section is what makes the template appear. The
            ' settings made on PN above have no effect without this assignment.
            Section.PageNumbering = PN
        Catch ex As Exception
            ' On error the pages may lack the rule or the numbering, but the report continues to
            ' the body.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the document body as a single-cell table. Heading, lines and totals are then drawn in
    ''' that order into the same inner table.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, Container As Siberix.Report.IContainer, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            'Tabella principale
            Dim TablePrincipale As Siberix.Report.Table.ITable
            ' The outer table spans the whole container width. The 20-unit spacings inset the
            ' content on the top, left and right, with only 5 at the bottom.
            TablePrincipale = Container.AddTable
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' Holds the taxable amount per VAT code. The line pass fills it and the totals pass
            ' reads it, so the totals call must follow the line call.
            Dim ListaImponibili As New Hashtable

            ' One row with one cell. Everything else nests inside TableData, which is added to
            ' that cell below.
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            Dim Cell As Siberix.Report.Table.ICell
            Cell = Row.AddCell
            ' The heading, the line-table row and the totals row are all added to TableData. Its
            ' header therefore carries the heading onto every page.
            Dim TableData As Siberix.Report.Table.ITable = Cell.AddTable
            ' Zero spacing lets the nested tables sit flush inside the cell.
            TableData.Spacings.All = 0

            Dim AnagraficaIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi

            ' The account holder is looked up from IntestatarioOriginale with full address
            ' retrieval. Unlike the billing lookup in PDF_Body_Intestazione, this call gets no
            ' connection argument.
            AnagraficaIntestatario = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TotaleCompleto, , True)
            ' Without a valid account holder the exception skips all three body parts. It is
            ' passed on to the caller, so no file is published.
            If (AnagraficaIntestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")


            ' The order matters. The lines must be drawn before the footer, because the footer
            ' computes VAT from ListaImponibili.
            PDF_Body_Intestazione(DBData, TableData, TestataFattura, AnagraficaIntestatario)
            ' The lines method rethrows. A failure there skips the totals call and reaches
            ' GeneraStampa, which then publishes nothing.
            PDF_Body_RigheDoc(DBData, TableData, TestataFattura, ListaImponibili, AnagraficaIntestatario)
            ' The totals method only logs its errors. A failure there still leaves a publishable
            ' report, with a partial totals band.
            PDF_Body_Footer(DBData, TableData, TestataFattura, ListaImponibili, AnagraficaIntestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrown after logging, so PDF and GeneraStampa log the error again and the file is
            ' not published.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Draws the document heading: title, billing and shipping addresses, number, date, customer,
    ''' causale, VAT and tax codes, then payment, delivery, shipping and weights. The header is
    ''' repeated on each page.
    ''' </summary>
    Private Sub PDF_Body_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' StyleInvoice is the 11-point bold title. StyleBoldCenter, 8-point bold, is used for
            ' the document number and date. StyleBoldLeft is regular 8-point for the other values.
            ' StyleFooter, 5-point, is used for every caption.
            Dim StyleInvoice As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleHeader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBoldCenter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleBoldLeft As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StyleFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Table.IHeader
            ' This is the header of the TableData built in PDF_Body. PDF_Body_RigheDoc_Header
            ' later sets the header of a different table nested inside it.
            Header = TablePrincipale.Header
            ' Repeating the header puts the addresses and document data on every page of a
            ' multi-page invoice.
            Header.Repeat = True

            Dim Cell As Siberix.Report.Table.ICell
            ' This single header cell holds two stacked tables: first the title with the address
            ' box, then the grid of document data.
            Cell = Header.AddCell

            Dim AnagraficaFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi
            ' The billing customer is read through the connection from ClienteFatturazione. That
            ' is a separate header field from the account holder printed in the customer column.
            AnagraficaFatturazione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TotaleCompleto, , True)
            ' A missing billing customer throws. The handler below then drops the rest of the
            ' heading, but the line table is still drawn.
            If (AnagraficaFatturazione.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")


            Dim AnagraficaSpedizione As PWKernel.FunzioniElementi.AnagraficaElementi
            AnagraficaSpedizione = New PWKernel.FunzioniElementi.AnagraficaElementi
            ' An empty RifClieSped still splits into one element, so it goes through the lookup.
            ' It then falls back to the billing customer below. With more than one comma-separated
            ' reference, AnagraficaSpedizione stays a new empty record.
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then
                ' Looked up by the whole RifClieSped text, with the connection and full address
                ' retrieval.
                AnagraficaSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.TotaleCompleto, , True)
                ' When the shipping customer is not found, the billing customer's details are used
                ' for shipping.
                If (AnagraficaSpedizione.Codice & "").Trim = "" Then AnagraficaSpedizione = AnagraficaFatturazione
            End If

            ' The causale type decides the document labels. Type "N" switches the title and the
            ' number and date captions to the credit-note wording.
            Dim Causale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE") & ""


            Dim CellTable As Siberix.Report.Table.ITable
            ' The first nested table of the header cell, with 10 units of space above it. It has
            ' one row holding the title cell and the address box.
            CellTable = Cell.AddTable
            CellTable.Spacings.Top = 10

            Dim CellRow As Siberix.Report.Table.IRow
            CellRow = CellTable.AddRow

            Dim RowCell As Siberix.Report.Table.ICell
            RowCell = CellRow.AddCell
            ' The title takes 40 and the address block 60 of the row width.
            RowCell.Width = New Siberix.Report.RelativeWidth(40)
            RowCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TestoCella As Siberix.Report.Text.IText
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleInvoice
            TestoCella.Paddings.Vertical = 3
            ' Every label first looks up its key in the language dictionary. The hard-coded text
            ' is used only when the key is missing. GeneraStampa always loads the "en" dictionary.
            If Causale = "N" Then
                If Language.ContainsKey("htpdoc_notaaccredito") Then
                    TestoCella.AddContent(Language("htpdoc_notaaccredito"))
                Else
                    TestoCella.AddContent("CREDIT NOTE")
                End If
            Else
                ' A pre-invoice gets its own title only when the causale is not a credit note. The
                ' credit-note title always takes precedence.
                If TestataFattura.PreFattura Then
                    If Language.ContainsKey("htpdoc_prefatturavendita") Then
                        TestoCella.AddContent(Language("htpdoc_prefatturavendita"))
                    Else
                        TestoCella.AddContent("PREFATTURA VENDITA")
                    End If
                Else
                    If Language.ContainsKey("htpdoc_fatturavendita") Then
                        TestoCella.AddContent(Language("htpdoc_fatturavendita"))
                    Else
                        TestoCella.AddContent("INVOICE")
                    End If
                End If
            End If

            RowCell = CellRow.AddCell
            RowCell.Width = New Siberix.Report.RelativeWidth(60)
            Dim TableTitolo As Siberix.Report.Table.ITable
            ' TableTitolo is a two-by-two box: captions on the first row and addresses on the
            ' second, with each column taking half of the address cell.
            TableTitolo = RowCell.AddTable

            Dim TRowCella As Siberix.Report.Table.IRow
            TRowCella = TableTitolo.AddRow

            Dim TCella As Siberix.Report.Table.ICell
            TCella = TRowCella.AddCell
            TCella.Paddings.Vertical = 2
            TCella.Paddings.Horizontal = 3
            ' Only the left cell draws a left border, and both cells draw right and top borders.
            ' The shared vertical edge is therefore drawn once, and the caption row is closed on
            ' top.
            TCella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCella.Width = New Siberix.Report.RelativeWidth(50)
            TestoCella = TCella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                TestoCella.AddContent(Language("htpdoc_indirizzofatturazione"))
            Else
                TestoCella.AddContent("indirizzo fatturazione")
            End If

            TCella = TRowCella.AddCell
            TCella.Paddings.Vertical = 2
            TCella.Paddings.Horizontal = 3
            TCella.Width = New Siberix.Report.RelativeWidth(50)
            TCella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = TCella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_indirizzospedizione") Then
                TestoCella.AddContent(Language("htpdoc_indirizzospedizione"))
            Else
                TestoCella.AddContent("indirizzo spedizione")
            End If


            TRowCella = TableTitolo.AddRow
            TCella = TRowCella.AddCell
            TCella.Paddings.Vertical = 2
            TCella.Paddings.Horizontal = 3
            TCella.Width = New Siberix.Report.RelativeWidth(50)
            ' The address row keeps the left and right borders of the captions above, so the two
            ' rows read as one frame.
            TCella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TCella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = TCella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            ' The full billing address is printed only when a billing address key is set.
            ' Otherwise only the company name appears.
            If TestataFattura.IndirizzoClieFatt > 0 Then
                ' The billing address is four lines: company name, then street and number, then
                ' postcode with locality and province, then the country description.
                Dim AnagraficaIndirizzi As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)
                Dim testo As String = AnagraficaFatturazione.RagioneSociale & Environment.NewLine & AnagraficaIndirizzi.Via & ", " & AnagraficaIndirizzi.Civico
                testo = testo & Environment.NewLine & AnagraficaIndirizzi.CAP & " " & AnagraficaIndirizzi.Localita & " " & AnagraficaIndirizzi.Provincia
                ' The country code is turned into its DESCRIZIONE from an_nazioni. Both shipping
                ' address branches below do the same.
                testo = testo & Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzi.Nazione, "CODICE", "DESCRIZIONE", False) & ""
                TestoCella.AddContent(testo)
            Else
                ' Without an address key, the cell holds only the billing company name on a single
                ' line.
                Dim testo As String = AnagraficaFatturazione.RagioneSociale
                TestoCella.AddContent(testo)
            End If

            TCella = TRowCella.AddCell
            TCella.Paddings.Vertical = 2
            TCella.Paddings.Horizontal = 3
            TCella.Width = New Siberix.Report.RelativeWidth(50)
            TCella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = TCella.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            ' A specific shipping address is used only with a single shipping reference and an
            ' address key. Otherwise the first address of the account holder is printed. If the
            ' holder has no addresses, only its name is printed.
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                ' This lookup passes no connection, unlike the billing address lookup above.
                Dim AnagraficaIndirizzi As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                ' Same four-line layout as the billing address, but with the shipping customer's
                ' name. That name is the billing customer's when the shipping lookup found
                ' nothing.
                Dim testo As String = AnagraficaSpedizione.RagioneSociale & Environment.NewLine & AnagraficaIndirizzi.Via & ", " & AnagraficaIndirizzi.Civico
                testo = testo & Environment.NewLine & AnagraficaIndirizzi.CAP & " " & AnagraficaIndirizzi.Localita & " " & AnagraficaIndirizzi.Provincia
                testo = testo & Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzi.Nazione, "CODICE", "DESCRIZIONE", False) & ""
                TestoCella.AddContent(testo)
            Else
                If Intestatario.Indirizzi.Count > 0 Then
                    ' This fallback uses the account holder, not the billing or shipping customer,
                    ' and takes its first address in list order.
                    Dim AnagraficaIndirizzi As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Intestatario.Indirizzi(0)
                    Dim testo As String = Intestatario.RagioneSociale & Environment.NewLine & AnagraficaIndirizzi.Via & ", " & AnagraficaIndirizzi.Civico
                    testo = testo & Environment.NewLine & AnagraficaIndirizzi.CAP & " " & AnagraficaIndirizzi.Localita & " " & AnagraficaIndirizzi.Provincia
                    testo = testo & Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzi.Nazione, "CODICE", "DESCRIZIONE", False) & ""
                    TestoCella.AddContent(testo)
                Else
                    ' With no addresses, the cell holds the holder's name followed by an empty
                    ' line.
                    Dim testo As String = Intestatario.RagioneSociale & Environment.NewLine
                    TestoCella.AddContent(testo)
                End If


            End If


            ' The second nested table of the header cell. It has caption and value rows for the
            ' document data, then caption and value rows for payment, delivery, shipping and
            ' weights.
            CellTable = Cell.AddTable
            CellRow = CellTable.AddRow

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            ' The widths of the six data columns are 15+15+15+25+15+15 = 100. The value row below
            ' must repeat the same widths so the captions sit over their values.
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            ' The first cell of each row carries the left border, and every cell carries a right
            ' one. Caption rows add a top border, and only the last value row adds a bottom one,
            ' which closes the grid.
            RowCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            ' Only the number and date captions change for a credit note. The other captions read
            ' the same for every causale.
            If Causale = "N" Then
                If Language.ContainsKey("htpdoc_numeronota") Then
                    TestoCella.AddContent(Language("htpdoc_numeronota"))
                Else
                    TestoCella.AddContent("NUMERO NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_numerofattura") Then
                    TestoCella.AddContent(Language("htpdoc_numerofattura"))
                Else
                    TestoCella.AddContent("NUMERO FATTURA")
                End If
            End If


            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Causale = "N" Then
                If Language.ContainsKey("htpdoc_datanota") Then
                    TestoCella.AddContent(Language("htpdoc_datanota"))
                Else
                    TestoCella.AddContent("DATA NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_datafattura") Then
                    TestoCella.AddContent(Language("htpdoc_datafattura"))
                Else
                    TestoCella.AddContent("DATA FATTURA")
                End If
            End If


            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_cliente") Then
                TestoCella.AddContent(Language("htpdoc_cliente"))
            Else
                TestoCella.AddContent("CLIENTE")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(25)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_causale") Then
                TestoCella.AddContent(Language("htpdoc_causale"))
            Else
                TestoCella.AddContent("CAUSALE")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_partitaiva") Then
                TestoCella.AddContent(Language("htpdoc_partitaiva"))
            Else
                TestoCella.AddContent("P.IVA")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_codicefiscale") Then
                TestoCella.AddContent(Language("htpdoc_codicefiscale"))
            Else
                TestoCella.AddContent("COD.FIS.")
            End If


            CellRow = CellTable.AddRow
            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldCenter
            ' The number is printed as stored in the header, with no formatting.
            TestoCella.AddContent(TestataFattura.NumeroFattura)

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldCenter
            ' DataFattura is stored as yyyyMMdd and printed as dd/MM/yyyy. A value that IsDate
            ' rejects leaves the cell blank, so ParseExact is never reached for it.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                ' The "/" in the output pattern is the date-separator placeholder, and ToString is
                ' given no culture. The printed separator therefore follows the current thread
                ' culture.
                TestoCella.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TestoCella.AddContent(" ")
            End If


            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            ' This column prints the account-holder code from IntestatarioOriginale, not a name.
            TestoCella.AddContent(TestataFattura.IntestatarioOriginale)

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(25)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            ' A blank causale code leaves the cell empty instead of looking up a description.
            If (TestataFattura.Causale & "").Trim <> "" Then
                ' The description is the DESCRIZIONE column of an_causaliven, looked up by CODICE
                ' with the header's causale code.
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            ' A VAT number of "0" is treated as missing and printed as a blank cell, the same as
            ' an empty one.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                ' The VAT number comes from the account holder, not from the billing customer
                ' shown in the address box.
                TestoCella.AddContent(Intestatario.PartitaIVA)
            Else
                TestoCella.AddContent(" ")
            End If


            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            ' A tax code of "0" is treated as missing, the same as an empty one.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                ' Like the VAT number, the tax code is taken from the account holder record.
                TestoCella.AddContent(Intestatario.CodiceFiscale)
            Else
                TestoCella.AddContent(" ")
            End If

            CellRow = CellTable.AddRow
            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            ' The shipping and weight block has widths 23+22+25+15+15 = 100. The value row below
            ' must keep these widths.
            RowCell.Width = New Siberix.Report.RelativeWidth(23)
            ' As in the grid above, only the first cell of the row draws the left border.
            RowCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_modalitapagamento") Then
                TestoCella.AddContent(Language("htpdoc_modalitapagamento"))
            Else
                TestoCella.AddContent("MODALITA' DI PAGAMENTO")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(22)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_modalitaconsegna") Then
                TestoCella.AddContent(Language("htpdoc_modalitaconsegna"))
            Else
                TestoCella.AddContent("MODALITA CONSEGNA")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(25)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_modalitaspedizione") Then
                TestoCella.AddContent(Language("htpdoc_modalitaspedizione"))
            Else
                TestoCella.AddContent("MODALITA SPEDIZIONE")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_pesonetto") Then
                TestoCella.AddContent(Language("htpdoc_pesonetto"))
            Else
                TestoCella.AddContent("PESO NETTO")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleFooter
            If Language.ContainsKey("htpdoc_pesolordo") Then
                TestoCella.AddContent(Language("htpdoc_pesolordo"))
            Else
                TestoCella.AddContent("PESO LORDO")
            End If

            CellRow = CellTable.AddRow
            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(23)
            ' These value cells add the bottom border that closes the whole data grid.
            RowCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            ' A blank payment method code leaves a blank cell instead of looking it up.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                ' Payment, delivery and shipping each map their code to DESCRIZIONE in their own
                ' table: an_modpag here, then an_modcons and an_modsped.
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TestoCella.AddContent(" ")
            End If


            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(22)
            RowCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                ' Same blank-code rule as for the payment method, using an_modcons.
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TestoCella.AddContent(" ")
            End If

            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(25)
            RowCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = StyleBoldLeft
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                ' Same rule again, using an_modsped.
                TestoCella.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "")
            Else
                TestoCella.AddContent(" ")
            End If


            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = StyleBoldLeft
            If TestataFattura.PesoNetto > 0 Then
                ' Weights are printed in en-US format with two decimals, e.g. 1234.5 shows as
                ' "1,234.50 KG". A weight of zero or below leaves the cell blank.
                TestoCella.AddContent(TestataFattura.PesoNetto.ToString("N2", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & " KG")
            Else
                TestoCella.AddContent(" ")
            End If


            RowCell = CellRow.AddCell
            RowCell.Paddings.Vertical = 2
            RowCell.Paddings.Horizontal = 3
            RowCell.Width = New Siberix.Report.RelativeWidth(15)
            RowCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RowCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCella = RowCell.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = StyleBoldLeft
            If TestataFattura.PesoLordo > 0 Then
                ' The printed gross weight adds the pallet weight: 120.5 plus 25 prints "145.50
                ' KG". The check is on PesoLordo alone, so with PesoLordo 0 the pallet weight is
                ' not shown either.
                TestoCella.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & " KG")
            Else
                TestoCella.AddContent(" ")
            End If


        Catch ex As Exception
            ' Logged and swallowed. The cells added before the error stay in the repeating header,
            ' and the body goes on with the lines.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the line table: repeating column headings, all lines with their notes, the page-break
    ''' divider, and a closing row that carries the column borders down.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc(ByRef DBData As System.Data.Odbc.OdbcConnection, TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try


            Dim RowPrincipale As Siberix.Report.Table.IRow

            ' A new row of TableData holds its own nested table, TableDataHeader. That table
            ' receives the column headings, all line rows, the page-break divider and the closing
            ' row.
            RowPrincipale = TablePrincipale.AddRow
            Dim CellPrincipale As Siberix.Report.Table.ICell = RowPrincipale.AddCell
            Dim TableDataHeader = CellPrincipale.AddTable
            TableDataHeader.Spacings.Vertical = 3

            ' The top border of the nested table draws the line that separates the document
            ' heading from the column headings.
            TableDataHeader.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            PDF_Body_RigheDoc_Header(TableDataHeader)
            ' ListaImponibili is passed by reference and filled here. PDF_Body hands the same
            ' Hashtable to the totals afterwards.
            PDF_Body_RigheDoc_Dati(DBData, TableDataHeader, TestataFattura, ListaImponibili, Intestatario)
            ' The divider belongs to this nested table. Its continuation text is therefore tied to
            ' breaks in the line rows, not in the heading or the totals.
            PDF_Body_Divider(TableDataHeader, TestataFattura)

            ' The closing row keeps the seven-column layout 50/5/10/10/10/10/5. Its borders must
            ' match those of the line rows to form continuous column lines.
            Dim Table As Siberix.Report.Table.ITable = TableDataHeader
            ' Added after the data, so this closing row is always the last row of the line table.
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow

            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Only the first cell has a left border, as in the line rows. Every cell has a bottom
            ' border, which closes the columns.
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The stretcher lets this closing row grow so the column borders run on below the last
            ' line. Clearance sets the space it leaves below.
            Dim Grp As Siberix.Report.IGroup = Cell.AddGroup
            Dim Stretcher As Siberix.Report.IStretcher = Grp.AddStretcher
            Stretcher.Clearance = 55


            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(5)

            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)


            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)


            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            Cell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrown, so PDF_Body skips the totals and GeneraStampa publishes nothing.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Draws the grey column-heading row of the line table. It repeats on each page.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            ' 8-point bold Arial for every column heading.
            Dim Styleheader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' A grey fill with red, green and blue all at 218, painted behind each heading cell.
            Dim Background As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(218, 218, 218))

            Dim Header As Siberix.Report.Table.IHeader
            Header = TablePrincipale.Header
            Header.Repeat = True

            Dim Cell As Siberix.Report.Table.ICell
            ' The header holds one cell. That cell's nested table has a single row carrying the
            ' seven heading cells.
            Cell = Header.AddCell

            Dim TableData As Siberix.Report.Table.ITable
            TableData = Cell.AddTable
            ' Zero spacing keeps the heading cells flush with the column borders of the line rows
            ' below.
            TableData.Spacings.All = 0

            Dim RowData As Siberix.Report.Table.IRow
            RowData = TableData.AddRow

            Dim CellData As Siberix.Report.Table.ICell
            Dim TestoCella As Siberix.Report.Text.IText

            CellData = RowData.AddCell
            CellData.Background.Brush = Background
            ' Column widths 50+5+10+10+10+10+5 = 100. Every row added to this table by the methods
            ' below must use the same seven widths in the same order, or the columns stop lining
            ' up.
            CellData.Width = New Siberix.Report.RelativeWidth(50)
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = Styleheader
            If Language.ContainsKey("htpdoc_articolo") Then
                TestoCella.AddContent(Language("htpdoc_articolo"))
            Else
                TestoCella.AddContent("articolo")
            End If

            CellData = RowData.AddCell
            CellData.Background.Brush = Background
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Width = New Siberix.Report.RelativeWidth(5)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Styleheader
            ' The unit-of-measure heading is fixed as "um" and is not looked up in Language.
            TestoCella.AddContent("um")

            CellData = RowData.AddCell
            CellData.Background.Brush = Background
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Width = New Siberix.Report.RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Styleheader
            If Language.ContainsKey("htpdoc_quantita") Then
                TestoCella.AddContent(Language("htpdoc_quantita"))
            Else
                TestoCella.AddContent("quantità")
            End If

            CellData = RowData.AddCell
            CellData.Background.Brush = Background
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Width = New Siberix.Report.RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Styleheader
            If Language.ContainsKey("htpdoc_prezzo") Then
                TestoCella.AddContent(Language("htpdoc_prezzo"))
            Else
                TestoCella.AddContent("prezzo")
            End If


            CellData = RowData.AddCell
            CellData.Background.Brush = Background
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Width = New Siberix.Report.RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Styleheader
            If Language.ContainsKey("htpdoc_sconti") Then
                TestoCella.AddContent(Language("htpdoc_sconti"))
            Else
                TestoCella.AddContent("sconti")
            End If

            CellData = RowData.AddCell
            CellData.Background.Brush = Background
            CellData.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Width = New Siberix.Report.RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Styleheader
            If Language.ContainsKey("htpdoc_importonetto") Then
                TestoCella.AddContent(Language("htpdoc_importonetto"))
            Else
                TestoCella.AddContent("importo netto")
            End If

            CellData = RowData.AddCell
            CellData.Background.Brush = Background
            CellData.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellData.Width = New Siberix.Report.RelativeWidth(5)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Styleheader
            ' This heading and the VAT summary caption in the totals band share the htpdoc_iva
            ' key, so changing that label changes both.
            If Language.ContainsKey("htpdoc_iva") Then
                TestoCella.AddContent(Language("htpdoc_iva"))
            Else
                TestoCella.AddContent("iva")
            End If

            Header.Repeat = True
        Catch ex As Exception
            ' Logged and swallowed. The lines are still drawn, even without their column headings.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row naming the DDT that the following lines come from, with its number and date.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ChiaveDDT As Integer)
        Try
            ' A new DDT helper is created on each call, which is once for each change of DDT key
            ' in the lines.
            Dim FunzioniDDT As New PWKernel.FunzioniDDTVendita(Login)
            ' The empty record is replaced by the lookup result on the next statement.
            Dim TestataDDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita


            TestataDDT = FunzioniDDT.RecuperaTestataDDTVendita(DBData, ChiaveDDT)

            ' An unknown DDT key throws. The local handler logs it and the reference row is
            ' skipped while the lines continue.
            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

            Dim Styleheader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Setting Bold on the italic font gives bold italic 8-point text for the reference
            ' row.
            Styleheader.Font.Bold = True


            Dim RowPresentazione As Siberix.Report.Table.IRow
            RowPresentazione = Table.AddRow

            Dim CellePresentazione As Siberix.Report.Table.ICell
            CellePresentazione = RowPresentazione.AddCell
            ' The row uses the same seven widths as the line rows, so the column borders run
            ' through it.
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
            CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' A top padding of 8, against 5 for a line row, sets the reference apart from the line
            ' above.
            CellePresentazione.Paddings.Top = 8
            CellePresentazione.Paddings.Bottom = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim TestoCella As Siberix.Report.Text.IText
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = Styleheader

            Dim Testo As String = ""
            If Language.ContainsKey("htpdoc_riferimentiddt") Then
                Testo = Language("htpdoc_riferimentiddt")
            Else
                Testo = "Nostra DDT"
            End If

            Testo += ": "
            ' The text is built from the caption, ": ", the number padded with spaces, "date" and
            ' the formatted date. With the fallback caption and DDT number 57 it starts "Nostra
            ' DDT:  57 date ".
            Testo += " " & TestataDDT.NumeroDDT & " "
            Testo += "date"
            ' DataDDT is expected as yyyyMMdd and is printed as dd/MM/yyyy.
            Testo += " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            TestoCella.AddContent(Testo)


            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Styleheader
            ' The other six cells carry only borders and empty text. They keep the column lines
            ' continuous through the reference row.
            TestoCella.AddContent(" ")


            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")

            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")


            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")

            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")

            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row with the line's reference and its date, in the same seven-column layout as the
    ''' lines.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            ' Same bold italic 8-point style as the DDT reference row.
            Dim Styleheader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Styleheader.Font.Bold = True


            Dim RowPresentazione As Siberix.Report.Table.IRow
            RowPresentazione = Table.AddRow

            Dim CellePresentazione As Siberix.Report.Table.ICell
            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
            CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Top padding of 8, as in the DDT row, to separate the reference from the line above.
            CellePresentazione.Paddings.Top = 8
            CellePresentazione.Paddings.Bottom = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim TestoCella As Siberix.Report.Text.IText
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = Styleheader

            Dim Testo As String = ""
            ' The caption key is htpdoc_riferimenti. The caption and colon are printed even when
            ' the reference itself is blank.
            If Language.ContainsKey("htpdoc_riferimenti") Then
                Testo = Language("htpdoc_riferimenti")
            Else
                Testo = "Riferimenti"
            End If

            Testo += ": "
            ' With a blank reference only the caption and colon are printed. The date is shown
            ' only when IsDate accepts it.
            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                ' Example: reference "ORD 12" with an accepted date gives "Riferimenti: ORD 12
                ' date " followed by the date. It has two spaces, because one is added here and
                ' another comes before "date".
                Testo += RigaFattura.Riferimenti
                Testo += " "
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    Testo += " date " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If

            TestoCella.AddContent(Testo)


            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Styleheader
            ' The remaining cells only keep the column borders.
            TestoCella.AddContent(" ")


            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")

            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")


            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")

            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")

            CellePresentazione = RowPresentazione.AddCell
            CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
            CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellePresentazione.Paddings.Vertical = 3
            CellePresentazione.Paddings.Horizontal = 3
            CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TestoCella = CellePresentazione.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCella.Style = Styleheader
            TestoCella.AddContent("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the heading notes, each invoice line, the bottom notes and the advances already paid.
    ''' It also fills ElencoImponibili with the taxable amount per VAT code.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            ' Created for each call and used to read the product of each goods line for its
            ' description.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)

            ' 8-point Arial for every line row, heading note, bottom note and advance row.
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim RowPresentazione As Siberix.Report.Table.IRow
            Dim CellePresentazione As Siberix.Report.Table.ICell
            Dim TestoCella As Siberix.Report.Text.IText


            ' Heading notes are fetched once, and the same list is scanned twice: for "TESTATA"
            ' notes before the lines and for "FONDO" notes after them.
            Dim ListaNoteTestata As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloTestoConverti, PWKernel.FunzioniCommenti.NoteDaRecuperare.Intestazione)


            For Each Nota As PWKernel.FunzioniCommenti.Nota In ListaNoteTestata
                ' A heading note is printed only when POSIZIONE is "TESTATA" and FATTURA is
                ' "true", with FATTURA compared case-insensitively. Other notes are skipped.
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    ' Each heading note is one row in the seven-column layout, with its text in
                    ' the 50-wide first cell.
                    RowPresentazione = Table.AddRow
                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Paddings.Horizontal = 3
                    CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                    TestoCella = CellePresentazione.AddText
                    TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TestoCella.Style = Style
                    ' Heading notes are added as plain content, unlike line notes, which go
                    ' through AddRichContent.
                    TestoCella.AddContent(Nota.Nota)

                    ' The remaining six cells are empty, but they keep the column borders
                    ' continuous through the note row.
                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)


                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                End If
            Next

            ' LastddtProc holds the previous line's DDT key as text, and LastRifProc with
            ' LastDataRifProc hold its reference and reference date. They carry state from one
            ' loop pass to the next and are not reset inside the loop.
            Dim LastddtProc As String = ""
            Dim LastRifProc As String = ""
            Dim LastDataRifProc As Integer = 0

            ' The lines come back in the order the kernel returns them. DDT and reference grouping
            ' below depends on that order.
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, , True)

            ' Each line produces, in this order: an optional DDT row, an optional reference row,
            ' the line row itself, then the line's own notes.
            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe


                ' A DDT reference row is emitted each time ChiaveDDT differs from the previous
                ' line's. Lines of one DDT get a single reference row only if they come
                ' consecutively in ListaRighe. If they are interleaved, the reference repeats.
                If LastddtProc <> Riga.ChiaveDDT.ToString Then
                    LastddtProc = Riga.ChiaveDDT.ToString
                    ' A DDT key of 0 or less means the line comes from no DDT, so no reference row
                    ' is printed for it. LastddtProc is still updated, so the next DDT line
                    ' triggers its row.
                    If Integer.Parse(LastddtProc) > 0 Then
                        ' Example: DDT keys 10, 10, 0, 10 on four lines give a DDT row before the
                        ' first and the fourth line only.
                        PDF_Body_RigheDoc_Dati_RiferimentiDDT(DBData, Table, LastddtProc)
                    End If
                End If
                ' A reference row is printed whenever the reference text or its date changes from
                ' the previous line. The starting values are "" and 0, and VB treats Nothing and
                ' "" as equal in this comparison. So a first line with no reference and date 0
                ' prints no reference row.
                If Riga.Riferimenti <> LastRifProc OrElse Riga.DataRiferimenti <> LastDataRifProc Then
                    PDF_Body_RigheDoc_Dati_Riferimenti(Table, Riga)
                End If
                ' Updated for every line, whether or not a reference row was printed.
                LastRifProc = Riga.Riferimenti
                LastDataRifProc = Riga.DataRiferimenti



                ' The line row holds the description in the 50-wide first cell, then unit,
                ' quantity, price, discounts, net amount and VAT code.
                RowPresentazione = Table.AddRow
                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
                CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Paddings.Top = 5
                CellePresentazione.Paddings.Horizontal = 3
                CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TestoCella = CellePresentazione.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TestoCella.Style = Style
                ' A row type not listed below leaves the description cell without text. Its unit
                ' and quantity stay empty, but its price, discounts, net amount and VAT code are
                ' still printed.
                Select Case Riga.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Corpo_movimento
                        Dim ProdottoFatturato As PWKernel.FunzioniProdotti.Prodotto
                        ' Each goods line reads its product through the connection, using the
                        ' line's product code.
                        ProdottoFatturato = FunzioniProdotti.PrelevaProdotto(DBData, Riga.Prodotto, True)
                        ' A product code that resolves to no product throws here. The exception is
                        ' logged by this method's handler and passed on, so all remaining lines are
                        ' skipped and no file is published.
                        If (ProdottoFatturato.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                        Dim DescrizioneFatt = ProdottoFatturato.Descrizione
                        For Each DescL As PWKernel.FunzioniProdotti.DescrizioneProdotto In ProdottoFatturato.DescrizioniInLingua
                            ' An English description of type Sintetica or Libera replaces the base
                            ' description. The first non-blank match in DescrizioniInLingua wins.
                            ' Otherwise the product's own Descrizione is used.
                            If DescL.Lingua = "EN" AndAlso (DescL.Valore & "").Trim <> "" AndAlso (DescL.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Sintetica OrElse DescL.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Libera) Then
                                DescrizioneFatt = DescL.Valore
                                Exit For
                            End If
                        Next
                        ' Printed as code, " - ", description. For example, product A100 with
                        ' description Bolt gives "A100 - Bolt".
                        TestoCella.AddContent(Riga.Prodotto & " - " & DescrizioneFatt)
                    ' Free-text, subtotal and shipping-block lines print only their stored
                    ' description, with no product code.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.testo_libero, TelnoVan.TelnoVan.TipoRigaCicloAttivo.TotaleParziale, TelnoVan.TelnoVan.TipoRigaCicloAttivo.BloccoSpedizione
                        TestoCella.AddContent(Riga.DescrizioneProdotto)

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.FineMacroblocco
                        ' Macro-block end lines print the stored code and description without a
                        ' product lookup, so an unknown code here does not throw.
                        TestoCella.AddContent(Riga.Prodotto & " - " & Riga.DescrizioneProdotto)

                End Select


                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
                CellePresentazione.Paddings.Top = 5
                CellePresentazione.Paddings.Horizontal = 3
                CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                ' Unit of measure and quantity are shown only for goods lines and free-text lines.
                ' Subtotal, shipping-block and macro-block end lines leave these cells empty.
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Corpo_movimento OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.testo_libero Then
                    TestoCella = CellePresentazione.AddText
                    TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    TestoCella.Style = Style
                    ' The unit of measure is printed as stored on the line.
                    TestoCella.AddContent(Riga.UnitaMisura)
                End If

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
                CellePresentazione.Paddings.Top = 5
                CellePresentazione.Paddings.Horizontal = 3
                CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Corpo_movimento OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.testo_libero Then
                    TestoCella = CellePresentazione.AddText
                    TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TestoCella.Style = Style
                    ' Quantities are printed with no decimals in en-US format, e.g. 1234.4 shows
                    ' as "1,234".
                    TestoCella.AddContent(Riga.Quantita.ToString("N0", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                End If

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
                CellePresentazione.Paddings.Top = 5
                CellePresentazione.Paddings.Horizontal = 3
                CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TestoCella = CellePresentazione.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TestoCella.Style = Style
                ' The price uses five decimals, e.g. 12.5 prints as "12.50000". It is hidden only
                ' for shipping-block lines.
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.BloccoSpedizione Then TestoCella.AddContent(Riga.Prezzo.ToString("N5", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
                CellePresentazione.Paddings.Top = 5
                CellePresentazione.Paddings.Horizontal = 3
                CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TestoCella = CellePresentazione.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TestoCella.Style = Style

                ' Shipping-block lines get a discount cell with no content.
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.BloccoSpedizione Then
                    Dim Sconti As String = ""
                    ' Each non-zero discount is printed with two decimals and a percent sign,
                    ' joined by commas. Discounts of 10 and 5 give "10.00%,5.00%". Zero discounts
                    ' are left out.
                    If Riga.Sconto1 <> 0 Then
                        Sconti += Riga.Sconto1.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                    End If

                    If Riga.Sconto2 <> 0 Then
                        ' The separator is added only when something is already in the string.
                        ' With Sconto1 at 0 and Sconto2 at 5, the cell reads "5.00%" with no
                        ' leading comma.
                        Sconti += If(Sconti = "", "", ",") & Riga.Sconto2.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                    End If

                    If Riga.Sconto3 <> 0 Then
                        Sconti += If(Sconti = "", "", ",") & Riga.Sconto3.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")) & "%"
                    End If

                    ' With no discounts, the empty string is added and the cell stays blank.
                    TestoCella.AddContent(Sconti)
                End If

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Paddings.Top = 5
                CellePresentazione.Paddings.Horizontal = 3
                CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TestoCella = CellePresentazione.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TestoCella.Style = Style

                ' The net amount is rounded to 2 decimals and printed in en-US format. For
                ' example, 1234.567 shows as "1,234.57".
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.BloccoSpedizione Then TestoCella.AddContent(Math.Round(Riga.VaTot, 2).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Paddings.Top = 5
                CellePresentazione.Paddings.Horizontal = 3
                CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TestoCella = CellePresentazione.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TestoCella.Style = Style

                ' The VAT code is printed for every line except shipping blocks.
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.BloccoSpedizione Then TestoCella.AddContent(Riga.CodiceIva)


                'Calcolo imponibili
                If ElencoImponibili.ContainsKey(Riga.CodiceIva) Then
                    'Recupero il valore dell'imponibile
                    Dim Val As Decimal = CDec(ElencoImponibili(Riga.CodiceIva))
                    ' Each line amount is rounded to 2 decimals before it is summed, with the same
                    ' rounding used for the printed "importo netto" column. So the taxable base of
                    ' a VAT code always equals the sum of the amounts printed for it. Math.Round
                    ' on a Decimal rounds half to even: 10.005 becomes 10.00 and 10.015 becomes
                    ' 10.02.
                    Val = Val + Math.Round(Riga.VaTot, 2)
                    'Aggiorno il valore in lista
                    ElencoImponibili(Riga.CodiceIva) = Val
                Else
                    Dim Val As Decimal = 0
                    Val = Math.Round(Riga.VaTot, 2)
                    ' The first line with a given CodiceIva creates the entry. Later lines with
                    ' the same code add to it, so each VAT code appears once in the summary. Every
                    ' line type is summed here, including shipping-block lines whose amount is not
                    ' printed in the line table.
                    ElencoImponibili.Add(Riga.CodiceIva, Val)
                End If


                ' Detail notes are added right after their own line, so they stay under it in the
                ' printout.
                PDF_Body_RigheDoc_Dati_RigaDettagliata(Table, Riga)

            Next

            ' True until the first bottom note is drawn, so only that note gets the larger top
            ' padding.
            Dim PrimaNotaFondo As Boolean = True

            For Each Nota As PWKernel.FunzioniCommenti.Nota In ListaNoteTestata
                ' Bottom notes use the same FATTURA flag rule as heading notes, with POSIZIONE
                ' "FONDO".
                If (Nota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Nota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                    ' Each bottom note is one row in the same seven-column layout as the lines.
                    RowPresentazione = Table.AddRow
                    ' Keeps each bottom note on one page instead of splitting it at a page break.
                    RowPresentazione.KeepSolid = True

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
                    CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    If PrimaNotaFondo = True Then
                        ' Only the first bottom note gets 50 units of top padding, to set the
                        ' notes apart from the last line.
                        CellePresentazione.Paddings.Top = 50
                        CellePresentazione.Paddings.Bottom = 3
                        PrimaNotaFondo = False
                    Else
                        ' Later bottom notes get 3 units of padding above and below.
                        CellePresentazione.Paddings.Vertical = 3
                    End If
                    CellePresentazione.Paddings.Horizontal = 3
                    CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                    TestoCella = CellePresentazione.AddText
                    TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TestoCella.Style = Style
                    ' Plain content, as for heading notes.
                    TestoCella.AddContent(Nota.Nota)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)


                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Paddings.Vertical = 3
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next

            ' Each advance already paid on this invoice gets its own row under the lines.
            Dim Sql As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            ' ODBC binds parameters by the position of each "?". The name given below is only a
            ' label, and the order of the AddWithValue calls is what counts.
            Dim Command As Odbc.OdbcCommand = New Odbc.OdbcCommand(Sql, DBData)
            Command.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
            Dim Adapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Command)
            Dim DT As DataTable = New DataTable

            ' The connection is already open, so Fill uses it as it is and leaves it open for the
            ' lookups that follow.
            Adapter.Fill(DT)

            ' One row per advance, in the order the query returns them. The query has no ORDER BY.
            For Each Row In DT.Rows
                RowPresentazione = Table.AddRow
                ' Advance rows use the same seven widths and borders as the lines, so the columns
                ' run through them.
                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
                CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Paddings.Vertical = 3
                CellePresentazione.Paddings.Horizontal = 3
                CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                ' The caption that starts this text is fixed Italian wording and is not taken from
                ' Language.
                TestoCella = CellePresentazione.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TestoCella.Style = Style
                ' DATA is read as yyyyMMdd and VALORE is shown with two decimals in en-US format,
                ' e.g. 1500 shows as "1,500.00".
                TestoCella.AddContent("Già pagato con acconto in data " & Date.ParseExact(Row("DATA"), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Row("VALORE")).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Paddings.Vertical = 3
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Paddings.Vertical = 3
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Paddings.Vertical = 3
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Paddings.Vertical = 3
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Paddings.Vertical = 3
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)


                CellePresentazione = RowPresentazione.AddCell
                CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellePresentazione.Paddings.Vertical = 3
                CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrown, so one failing line, note list or advance row stops the whole print.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds the line's notes that are marked for the invoice, in small italic text under the line.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            ' 7-point italic Arial, smaller than the 8-point line text.
            Dim StylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            Dim RowPresentazione As Siberix.Report.Table.IRow
            Dim CellePresentazione As Siberix.Report.Table.ICell
            Dim TestoCella As Siberix.Report.Text.IText

            ' Notes are read from the line's ListaNote. This method makes no database call.
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' A note is printed only when RIPORTASUFATTURA is "true" and its type is not
                ' Interna. An empty TIPONOTA becomes "0" before the comparison.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.Interna Then

                    RowPresentazione = Table.AddRow
                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
                    CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Paddings.Right = 3
                    ' A left padding of 8, against 3 for the line text, indents each note under
                    ' its line.
                    CellePresentazione.Paddings.Left = 8
                    CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                    TestoCella = CellePresentazione.AddText
                    TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TestoCella.Style = StylePiccolo
                    ' Rich content lets formatting markup stored in the note be rendered, not
                    ' printed as text.
                    TestoCella.AddRichContent(Nota.Nota)

                    ' The other six cells only carry right borders, so the columns run through the
                    ' note row.
                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)


                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
                End If
            Next
        Catch ex As Exception
            ' Logged and swallowed. An error stops the remaining notes of this line only, and the
            ' next line is still drawn.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a customs tariff row for goods lines. The product reference's tariff is preferred over
    ''' the product's own tariff.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_TariffaDogonale(ByRef Table As Siberix.Report.Table.ITable, RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, Prodotto As PWKernel.FunzioniProdotti.Prodotto, Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto)
        Try
            ' No tariff row is added when Intestatario.Nazione is 82 or the line is not a goods
            ' line.
            If Intestatario.Nazione <> 82 AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Corpo_movimento Then
                ' 8-point Arial, the same size as the line text.
                Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
                Dim RowPresentazione As Siberix.Report.Table.IRow
                Dim CellePresentazione As Siberix.Report.Table.ICell
                Dim TestoCella As Siberix.Report.Text.IText


                ' The reference tariff is used only when the reference exists (Chiave above 0) and
                ' has a non-blank tariff. Otherwise the product tariff is used if it is set.
                If Referenza.Chiave > 0 AndAlso (Referenza.TariffaDoganale & "").Trim <> "" Then

                    RowPresentazione = Table.AddRow
                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
                    CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Paddings.Right = 3
                    ' A left padding of 10 indents the tariff under the line, slightly more than
                    ' the 8 used for line notes.
                    CellePresentazione.Paddings.Left = 10
                    CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                    TestoCella = CellePresentazione.AddText
                    TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TestoCella.Style = Style
                    ' The reference tariff is printed after a fixed English caption.
                    TestoCella.AddContent("customs tariff: " & Referenza.TariffaDoganale)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
                ElseIf (Prodotto.TariffaDoganale & "").Trim <> "" Then
                    RowPresentazione = Table.AddRow
                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(50)
                    CellePresentazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Paddings.Right = 3
                    CellePresentazione.Paddings.Left = 10
                    CellePresentazione.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                    TestoCella = CellePresentazione.AddText
                    TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TestoCella.Style = Style
                    TestoCella.AddContent("customs tariff " & Prodotto.TariffaDoganale)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(10)

                    CellePresentazione = RowPresentazione.AddCell
                    CellePresentazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellePresentazione.Width = New Siberix.Report.RelativeWidth(5)
                End If
            End If
        Catch ex As Exception
            ' Logged and swallowed, so the line table continues.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the table divider that marks a page break inside the line table.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try

            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Divider As Siberix.Report.Table.IDivider
            ' The divider belongs to the nested line table that PDF_Body_RigheDoc passes in.
            Divider = TablePrincipale.Divider
            ' With Inner set, the divider appears at breaks within the table, so the "continues"
            ' text shows at the bottom of a page that does not end the lines.
            Divider.Inner = True


            Dim Cell As Siberix.Report.Table.ICell
            Cell = Divider.AddCell

            Dim Table As Siberix.Report.Table.ITable
            ' A nested table with zero spacing and padding keeps the divider to a thin band.
            Table = Cell.AddTable
            Table.Spacings.All = 0
            Table.Paddings.All = 0

            Dim Row As Siberix.Report.Table.IRow
            Row = Table.AddRow

            Dim RigaCella As Siberix.Report.Table.ICell
            RigaCella = Row.AddCell

            ' The top border draws a full-width rule where the lines break.
            RigaCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RigaCella.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Dim Testo As Siberix.Report.Text.IText
            Testo = RigaCella.AddText
            Testo.Style = Style
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            ' The continuation text is fixed Italian wording and is not looked up in Language.
            Testo.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            Dim temp As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            temp.Chiave = -1
        Catch ex As Exception
            ' Logged and swallowed. Without the divider, the lines still break across pages.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the closing totals band by delegating to PDF_Body_Footer_TotaleFattura.
    ''' </summary>
    Private Sub PDF_Body_Footer(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ElencoImponibili As Hashtable, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StyleTotale As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            ' All drawing is delegated. PDF_Body_Footer_TotaleFattura catches and logs its own
            ' errors inside its own handler.
            PDF_Body_Footer_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the totals band in one row: VAT summary, exemption note, due dates, and the grand
    ''' total. Column widths are 33 + 42 + 10 + 15 = 100.
    ''' </summary>
    Private Sub PDF_Body_Footer_TotaleFattura(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ElencoImponibili As Hashtable, Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StyleTotale As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)


            ' Smallfont, 4-point, is for the captions of the VAT and due-date blocks, and
            ' middlefont, 6-point, for their figures. Style, 8-point, is for the exemption note
            ' and the grand total, and StyleTotale, 9-point bold, for the total caption.
            Dim Smallfont As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim middlefont As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Dim Row As Siberix.Report.Table.IRow
            ' The band is a single row added to TableData after the line-table row, so it follows
            ' the last line.
            Row = Table.AddRow
            ' The totals row has a fixed height of 50. Long VAT or due-date lists are limited by
            ' it.
            Row.Height = New Siberix.Report.FixedHeight(50)


            Dim RigaCella As Siberix.Report.Table.ICell


            RigaCella = Row.AddCell
            ' The VAT summary block takes 33 of the band width and has its own table of a caption
            ' row and one row per code.
            RigaCella.Width = New Siberix.Report.RelativeWidth(33)
            RigaCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RigaCella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RigaCella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RigaCella.Paddings.Vertical = 1
            RigaCella.Paddings.Horizontal = 1
            RigaCella.Alignment.Vertical = Siberix.Report.Alignment.Top

            ' A nested table with three columns of 50, 25 and 25 for description, taxable base and
            ' tax.
            Dim TableData = RigaCella.AddTable
            Dim CellRow As Siberix.Report.Table.IRow
            Dim RowData As Siberix.Report.Table.ICell
            Dim TestoCella As Siberix.Report.Text.IText
            CellRow = TableData.AddRow
            RowData = CellRow.AddCell
            RowData.Paddings.Vertical = 1
            RowData.Paddings.Horizontal = 1
            RowData.Width = New Siberix.Report.RelativeWidth(50)
            TestoCella = RowData.AddText
            TestoCella.Style = Smallfont
            If Language.ContainsKey("htpdoc_iva") Then
                TestoCella.AddContent(Language("htpdoc_iva"))
            Else
                TestoCella.AddContent("iva")
            End If


            RowData = CellRow.AddCell
            RowData.Paddings.Vertical = 1
            RowData.Paddings.Horizontal = 1
            RowData.Width = New Siberix.Report.RelativeWidth(25)
            TestoCella = RowData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = Smallfont
            If Language.ContainsKey("htpdoc_imponibile") Then
                TestoCella.AddContent(Language("htpdoc_imponibile"))
            Else
                TestoCella.AddContent("imponibile")
            End If


            RowData = CellRow.AddCell
            RowData.Paddings.Vertical = 1
            RowData.Paddings.Horizontal = 1
            RowData.Width = New Siberix.Report.RelativeWidth(25)
            TestoCella = RowData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCella.Style = Smallfont
            If Language.ContainsKey("htpdoc_imposta") Then
                TestoCella.AddContent(Language("htpdoc_imposta"))
            Else
                TestoCella.AddContent("imposta")
            End If

            ' Imposta collects the rounded tax of every printed VAT code. The computed due dates
            ' and the grand total both need it later, so this block must be built before them.
            Dim Imposta As Decimal = 0

            If Not ElencoImponibili Is Nothing Then
                ' Hashtable enumeration does not follow insertion order, so the VAT codes appear
                ' in no guaranteed sequence.
                For Each OneImponibile In ElencoImponibili
                    ' Lines with a blank VAT code still count in the taxable sums but get no row
                    ' in the summary. They add no tax.
                    If (OneImponibile.key.ToString & "").Trim <> "" Then
                        CellRow = TableData.AddRow
                        RowData = CellRow.AddCell
                        RowData.Paddings.Vertical = 1
                        RowData.Paddings.Horizontal = 1
                        RowData.Width = New Siberix.Report.RelativeWidth(50)
                        TestoCella = RowData.AddText
                        TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoCella.Style = middlefont

                        ' The extra description is DESCRIZIONEAGGIUNTIVA from an_assogiva.
                        ' Appending "" lets a missing value test as blank.
                        Dim testo As String = Utility.GetCodeValue(DBData, "an_assogiva", OneImponibile.key.ToString(), "CODICE", "DESCRIZIONEAGGIUNTIVA") & ""
                        ' When the VAT code has an extra description, it is shown on its own line
                        ' above the standard description through a rich-content line break.
                        If testo.Trim <> "" Then
                            TestoCella.AddRichContent(OneImponibile.key.ToString() & " - " & testo & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", OneImponibile.key, "CODICE", "DESCRIZIONE").ToString)
                        Else
                            TestoCella.AddContent(OneImponibile.key.ToString() & " - " & Utility.GetCodeValue(DBData, "an_assogiva", OneImponibile.key, "CODICE", "DESCRIZIONE").ToString)
                        End If

                        Dim Valore As Decimal = OneImponibile.value
                        ' ALIQUOTA is the rate as a percentage, read from an_assogiva for the same
                        ' code. A base of 200.00 at rate 22 gives a tax of 44.00.
                        Dim Aliquota As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", OneImponibile.key, "CODICE", "ALIQUOTA")
                        ' Tax is computed once per VAT code on the summed base, not per line, and
                        ' rounded half away from zero. Example: base 100.25 at rate 10 gives
                        ' 10.025, which becomes 10.03 (half-to-even would give 10.02). Imposta is
                        ' the sum of these rounded figures, so the printed total tax equals the
                        ' sum of the printed per-code taxes.
                        Dim Imp As Decimal = Math.Round((Valore / 100) * Aliquota, 2, MidpointRounding.AwayFromZero)
                        Imposta = Imposta + Imp

                        RowData = CellRow.AddCell
                        RowData.Paddings.Vertical = 1
                        RowData.Paddings.Horizontal = 1
                        RowData.Width = New Siberix.Report.RelativeWidth(25)
                        TestoCella = RowData.AddText
                        TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        TestoCella.Style = middlefont
                        ' The taxable base is printed as summed, with two decimals in en-US
                        ' format.
                        TestoCella.AddContent(Valore.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                        RowData = CellRow.AddCell
                        RowData.Paddings.Vertical = 1
                        RowData.Paddings.Horizontal = 1
                        RowData.Width = New Siberix.Report.RelativeWidth(25)
                        TestoCella = RowData.AddText
                        TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        TestoCella.Style = middlefont
                        ' The per-code tax, already rounded, is printed the same way.
                        TestoCella.AddContent(Imp.ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                    End If
                Next

            End If


            Dim DichiarazioneEsenzioneoperation As PWKernel.FunzioniElementi.DichiarazioneEsenzione
            DichiarazioneEsenzioneoperation = Nothing
            ' A positive EsenzioneIva is the key of the exemption declaration whose note is
            ' printed under the VAT summary.
            If TestataFattura.EsenzioneIva > 0 Then
                ' Read through the connection, using the declaration key stored in the header.
                DichiarazioneEsenzioneoperation = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            End If

            If DichiarazioneEsenzioneoperation.Codice > 0 Then
                CellRow = TableData.AddRow
                RowData = CellRow.AddCell
                RowData.Paddings.Vertical = 1
                RowData.Paddings.Horizontal = 1
                RowData.Width = New Siberix.Report.RelativeWidth(100)
                TestoCella = RowData.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TestoCella.Style = Style
                ' The exemption note is added as a full-width row under the VAT codes, in 8-point
                ' plain text.
                TestoCella.AddContent(DichiarazioneEsenzioneoperation.Nota)
            End If


            ' Used only when no due dates are stored and they have to be computed.
            Dim FunzioneModPag As New PWKernel.FunzioniModalitaPagamento(Login)

            'Sezione delle scadenze

            Dim AltraAlliquota As Integer = 1

            ' The due-date block takes 42 of the band width.
            RigaCella = Row.AddCell
            RigaCella.Width = New Siberix.Report.RelativeWidth(42)
            RigaCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RigaCella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RigaCella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            RigaCella.Paddings.Vertical = 1
            RigaCella.Paddings.Horizontal = 1
            RigaCella.Alignment.Vertical = Siberix.Report.Alignment.Top

            ' The due-date block gets its own nested table: a caption row, then up to three grid
            ' rows.
            TableData = RigaCella.AddTable

            ' The caption row has a single full-width cell.
            CellRow = TableData.AddRow
            Dim ColData As Siberix.Report.Table.ICell = CellRow.AddCell
            ColData.Paddings.Vertical = 1
            ColData.Paddings.Horizontal = 1
            ColData.Width = New Siberix.Report.RelativeWidth(100)
            TestoCella = ColData.AddText
            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCella.Style = Smallfont
            If Language.ContainsKey("htpdoc_scadenze") Then
                TestoCella.AddContent(Language("htpdoc_scadenze"))
            Else
                TestoCella.AddContent("scadenze")
            End If


            ' An invoice without a positive key gets no due dates and a blank total cell. The band
            ' keeps its layout.
            If TestataFattura.Chiave > 0 Then


                Dim Sql As String
                Dim cmd As Odbc.OdbcCommand
                ' The sum of the advances already paid on this invoice. It reduces the amount
                ' spread over computed due dates.
                Dim TotAcco As Decimal = 0

                ' Reads the same table as the advance rows printed under the lines, summed here
                ' into one figure.
                Sql = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
                cmd = New Odbc.OdbcCommand(Sql, DBData)
                ' The key is passed as text here. As in the earlier query, only the position of
                ' "?" matters for binding.
                cmd.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave.ToString)
                Dim obj As Object = cmd.ExecuteScalar()
                ' SUM over no matching rows returns DBNull, so with no advances TotAcco stays 0.
                If obj IsNot DBNull.Value Then TotAcco = obj

                ' The stored due dates for the invoice. Each item has DataScadenza as yyyyMMdd
                ' text and an Importo.
                Dim Scadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)

                ' Stored due dates always take precedence. The calculation from the payment method
                ' runs only when the stored list is Nothing or empty.
                If Not Scadenze Is Nothing AndAlso Scadenze.Count > 0 Then
                    ' Due dates go in a grid of at most three rows by three columns, filled down
                    ' each column. Row one shows items 0, 3, 6, row two shows 1, 4, 7 and row
                    ' three shows 2, 5, 8. With 5 due dates, row one holds 0 and 3, row two holds
                    ' 1 and 4, and row three holds only 2. Empty slots get a blank cell so the
                    ' columns stay aligned. Items after the ninth are not printed.
                    If Scadenze.Count >= 1 Then
                        ' Each grid row is started only when there are enough due dates for its
                        ' first column: one for row one, two for row two, three for row three.
                        CellRow = TableData.AddRow
                        ColData = CellRow.AddCell
                        ColData.Paddings.Vertical = 1
                        ColData.Paddings.Horizontal = 1
                        ColData.Width = New Siberix.Report.RelativeWidth(34)
                        TestoCella = ColData.AddText
                        TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoCella.Style = middlefont
                        Dim Item As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze(0)
                        ' Credit-note due dates are stored as negative amounts and are printed
                        ' with the sign removed. The stored-date branch formats with "N" under the
                        ' current thread culture. The computed branch below uses en-US.
                        If Item.Importo < 0 Then ' SE LE SCADENZE SONO A CREDITO, E QUINDI NEGATIVE CHE  LE STAMPI CON SEGNO POSITIVO
                            ' An Importo of -150.5 prints as 150.50, with separators that depend
                            ' on the culture. A positive amount prints unchanged.
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                        Else
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                        End If

                        ' The second column of the first row holds the fourth due date. It is
                        ' blank when there are fewer than four.
                        If Scadenze.Count >= 4 Then
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(34)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            ' Index 3 is the fourth due date, at the top of the second column.
                            Item = Scadenze(3)
                            If Item.Importo < 0 Then ' SE LE SCADENZE SONO A CREDITO, E QUINDI NEGATIVE CHE  LE STAMPI CON SEGNO POSITIVO
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                            Else
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                            End If
                        Else
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(34)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            TestoCella.AddContent(" ")
                        End If

                        ' The third column of the first row holds the seventh due date, index 6.
                        ' It is blank when there are fewer than seven.
                        If Scadenze.Count >= 7 Then
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(34)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            Item = Scadenze(6)
                            If Item.Importo < 0 Then ' SE LE SCADENZE SONO A CREDITO, E QUINDI NEGATIVE CHE  LE STAMPI CON SEGNO POSITIVO
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                            Else
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                            End If
                        Else
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(34)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            TestoCella.AddContent(" ")
                        End If
                    End If

                    ' The second grid row starts from the second due date.
                    If Scadenze.Count >= 2 Then
                        CellRow = TableData.AddRow
                        ColData = CellRow.AddCell
                        ColData.Paddings.Vertical = 1
                        ColData.Paddings.Horizontal = 1
                        ColData.Width = New Siberix.Report.RelativeWidth(33)
                        TestoCella = ColData.AddText
                        TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoCella.Style = middlefont
                        Dim Item As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze(1)
                        If Item.Importo < 0 Then
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                        Else
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                        End If

                        ' Index 4 is the fifth due date, below the fourth. It is blank when there
                        ' are fewer than five.
                        If Scadenze.Count >= 5 Then
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            Item = Scadenze(4)
                            If Item.Importo < 0 Then
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                            Else
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                            End If
                        Else
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            TestoCella.AddContent(" ")
                        End If

                        ' Index 7 is the eighth due date. It is blank when there are fewer than
                        ' eight.
                        If Scadenze.Count >= 8 Then
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            Item = Scadenze(7)
                            If Item.Importo < 0 Then ' SE LE SCADENZE SONO A CREDITO, E QUINDI NEGATIVE CHE  LE STAMPI CON SEGNO POSITIVO
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                            Else
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                            End If
                        Else
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            TestoCella.AddContent(" ")
                        End If
                    End If

                    ' The third grid row starts from the third due date.
                    If Scadenze.Count >= 3 Then
                        CellRow = TableData.AddRow
                        ColData = CellRow.AddCell
                        ColData.Paddings.Vertical = 1
                        ColData.Paddings.Horizontal = 1
                        ColData.Width = New Siberix.Report.RelativeWidth(33)
                        TestoCella = ColData.AddText
                        TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoCella.Style = middlefont
                        Dim Item As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Scadenze(2)
                        If Item.Importo < 0 Then ' SE LE SCADENZE SONO A CREDITO, E QUINDI NEGATIVE CHE  LE STAMPI CON SEGNO POSITIVO
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                        Else
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                        End If

                        ' Index 5 is the sixth due date, at the bottom of the second column.
                        If Scadenze.Count >= 6 Then
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            Item = Scadenze(5)
                            If Item.Importo < 0 Then
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                            Else
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                            End If
                        Else
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            TestoCella.AddContent(" ")
                        End If

                        ' Index 8 is the ninth and last due date that fits in the grid.
                        If Scadenze.Count >= 9 Then
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            Item = Scadenze(8)
                            If Item.Importo < 0 Then
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-Item.Importo).ToString("N"))
                            Else
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Item.Importo.ToString("N"))
                            End If
                        Else
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            TestoCella.AddContent(" ")
                        End If

                    End If
                Else

                    ' This branch runs only when no due dates are stored for the invoice. Dates
                    ' are then computed from the payment method. Advances are taken off the net
                    ' amount and the tax is passed separately. Example: Totale 1000 with 200
                    ' already paid on account splits 800 plus the 220 of tax across the
                    ' instalments.
                    Dim ScadenzeCalcolate As ArrayList = FunzioneModPag.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotAcco, Imposta, Intestatario.AttributiFinanziari, 0, 0)

                    ' If the calculation returns Nothing or an empty list, the block shows only
                    ' its caption.
                    If Not ScadenzeCalcolate Is Nothing AndAlso ScadenzeCalcolate.Count > 0 Then

                        If ScadenzeCalcolate.Count >= 1 Then
                            CellRow = TableData.AddRow
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(34)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            Dim Item As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeCalcolate(0)
                            ' Computed instalments show instalment plus VAT with two decimals in
                            ' en-US format, e.g. 400 plus 110 prints "1/…   510.00".
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))

                            ' Computed instalments use the same column-wise three-by-three grid as
                            ' the stored ones, with blank cells for missing slots.
                            If ScadenzeCalcolate.Count >= 4 Then
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(34)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                Item = ScadenzeCalcolate(3)
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(34)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                TestoCella.AddContent(" ")
                            End If

                            ' The seventh computed instalment, index 6, tops the third column.
                            If ScadenzeCalcolate.Count >= 7 Then
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(34)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                Item = ScadenzeCalcolate(6)
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(34)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                TestoCella.AddContent(" ")
                            End If
                        End If


                        If ScadenzeCalcolate.Count >= 2 Then
                            CellRow = TableData.AddRow
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            Dim Item As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeCalcolate(1)
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))


                            ' The fifth computed instalment, index 4.
                            If ScadenzeCalcolate.Count >= 5 Then
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(33)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                Item = ScadenzeCalcolate(4)
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(33)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                TestoCella.AddContent(" ")
                            End If

                            ' The eighth computed instalment, index 7.
                            If ScadenzeCalcolate.Count >= 8 Then
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(33)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                Item = ScadenzeCalcolate(7)
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(33)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                TestoCella.AddContent(" ")
                            End If
                        End If

                        If ScadenzeCalcolate.Count >= 3 Then
                            CellRow = TableData.AddRow
                            ColData = CellRow.AddCell
                            ColData.Paddings.Vertical = 1
                            ColData.Paddings.Horizontal = 1
                            ColData.Width = New Siberix.Report.RelativeWidth(33)
                            TestoCella = ColData.AddText
                            TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoCella.Style = middlefont
                            Dim Item As PWKernel.FunzioniModalitaPagamento.Scadenza = ScadenzeCalcolate(2)
                            TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))


                            ' The sixth computed instalment, index 5.
                            If ScadenzeCalcolate.Count >= 6 Then
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(33)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                Item = ScadenzeCalcolate(5)
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(33)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                TestoCella.AddContent(" ")
                            End If

                            ' The ninth computed instalment, index 8. Later instalments are not
                            ' shown.
                            If ScadenzeCalcolate.Count >= 9 Then
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(33)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                Item = ScadenzeCalcolate(8)
                                TestoCella.AddContent(Date.ParseExact(Item.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Item.ValoreRata + Item.ValoreIva).ToString("N", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
                            Else
                                ColData = CellRow.AddCell
                                ColData.Paddings.Vertical = 1
                                ColData.Paddings.Horizontal = 1
                                ColData.Width = New Siberix.Report.RelativeWidth(33)
                                TestoCella = ColData.AddText
                                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TestoCella.Style = middlefont
                                TestoCella.AddContent(" ")
                            End If
                        End If
                    End If
                End If

            End If

            ' Totals are printed only for a saved invoice, with the same key check as the due
            ' dates above.
            If TestataFattura.Chiave > 0 Then
                RigaCella = Row.AddCell
                ' Both the caption and value cells draw top and bottom borders. The caption adds
                ' the left edge and the value the right edge, so together they form one box.
                RigaCella.Width = New Siberix.Report.RelativeWidth(10)
                RigaCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Paddings.Vertical = 3
                RigaCella.Paddings.Horizontal = 3
                RigaCella.Alignment.Vertical = Siberix.Report.Alignment.Top

                TestoCella = RigaCella.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TestoCella.Style = StyleTotale
                ' This label uses the key "totale", without the htpdoc_ prefix that the other
                ' labels use.
                If Language.ContainsKey("totale") Then
                    TestoCella.AddContent(Language("totale"))
                Else
                    TestoCella.AddContent("totale")
                End If

                ' Added as a second piece of content in the same text, so with the fallback the
                ' cell reads "totale: ".
                TestoCella.AddContent(": ")

                RigaCella = Row.AddCell
                RigaCella.Width = New Siberix.Report.RelativeWidth(15)
                RigaCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Paddings.Vertical = 3
                RigaCella.Paddings.Horizontal = 3
                RigaCella.Alignment.Vertical = Siberix.Report.Alignment.Top

                TestoCella = RigaCella.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TestoCella.Style = Style
                ' The grand total is Totale plus the tax computed in this method. Totale is
                ' therefore taken as the net amount before VAT. Advances in dt_fatven_acco are not
                ' subtracted here. Example: Totale 1000 and Imposta 220 print as "<Valuta>
                ' 1,220.00".
                TestoCella.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + Imposta).ToString("N2", Globalization.CultureInfo.CreateSpecificCulture("en-US")))
            Else
                ' For an invoice without a positive key, two blank cells of the same widths keep
                ' the band's layout intact.
                RigaCella = Row.AddCell
                RigaCella.Width = New Siberix.Report.RelativeWidth(10)
                RigaCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Paddings.Vertical = 3
                RigaCella.Paddings.Horizontal = 3
                RigaCella.Alignment.Vertical = Siberix.Report.Alignment.Top

                TestoCella = RigaCella.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TestoCella.Style = StyleTotale
                TestoCella.AddContent(" ")

                RigaCella = Row.AddCell
                RigaCella.Width = New Siberix.Report.RelativeWidth(15)
                RigaCella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                RigaCella.Paddings.Vertical = 3
                RigaCella.Paddings.Horizontal = 3
                RigaCella.Alignment.Vertical = Siberix.Report.Alignment.Top

                TestoCella = RigaCella.AddText
                TestoCella.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TestoCella.Style = Style
                TestoCella.AddContent(" ")
            End If
        Catch ex As Exception
            ' Logged and swallowed. A failure partway still lets GeneraStampa publish the report
            ' with the totals band as far as it got.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

End Class
