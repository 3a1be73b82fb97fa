' Produces a pro-forma sales invoice as a PDF and returns the encrypted path of the published
' file, or an empty string on failure. GeneraStampa opens the company and system connections,
' reads the invoice header and holder, picks the Italian or English label dictionary, and calls
' PDF. PDF builds one A4 section with the shared page header, a page-number footer and a body
' container. The body is drawn in a fixed order: the header grid, then the lines table, then the
' totals row. The lines step sums taxable amounts per VAT code into a Hashtable that the totals
' step reads, and it fills the instance's tariff-weight table, which it reads back itself. PDF,
' PDF_Body, PDF_Body_RigheDoc and PDF_Body_RigheDoc_Dati log and rethrow, so a failure there stops
' publication; the other drawing helpers log and go on with a partial document.
Imports System.IO
Imports PWKernel
Imports TelnoVan
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Graphics

''' <summary>
''' Builds the pro-forma invoice PDF for one invoice key. The instance holds state between calls:
''' Language, set by each print, and HashTariffaPeso, emptied and refilled by each print. The
''' drawing methods therefore rely on GeneraStampa having run first on the same instance.
''' </summary>
Public Class GALDANEX_FatturaProforma


#Region "Variabili"

    ''' <summary>
    ''' Login supplies both connection strings opened in GeneraStampa and Utente, the user name
    ''' passed with every LogRecord call. Each helper object built in the constructor also receives
    ''' it, so all lookups of a print run under the same login.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' One utility object, built from Login, serves every dictionary load, code-table lookup, date
    ''' check, output path, encryption and log call in this class. Every print on the instance
    ''' therefore uses the same utility and the same user.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' GeneraStampa sets this from the holder's nation before any drawing method runs. Every label
    ''' lookup below reads it and falls back to a fixed literal when a key is missing, so a
    ''' dictionary without a key still prints text. That text is usually Italian.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Set once by the constructor and passed as the second argument of GetDictionary on every
    ''' print. It never changes during the life of the instance, so every print reads its labels
    ''' from the same location and changes only the language code.
    ''' </summary>
    Dim IndirizzoDictionary As String
    ''' <summary>
    ''' Supplies everything read about the pro-forma itself: header, lines, notes, stored due-date
    ''' schedule and the discounted price of each line. Each of those calls takes the DBData
    ''' connection of the current print explicitly.
    ''' </summary>
    Dim FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    ''' <summary>
    ''' Reads registry data: the holder and billing customer records, a single address by key, and
    ''' the VAT exemption declaration printed in the totals summary.
    ''' </summary>
    Dim FunzioniElementi As FunzioniElementi


    ''' <summary>
    ''' Customs tariff code mapped to accumulated weight. Only
    ''' PDF_Body_RigheDoc_Dati_TariffaDogonale writes it, and the end of PDF_Body_RigheDoc_Dati
    ''' reads it. Only the constructor creates it, so it lives as long as the instance, not as long
    ''' as one print.
    ''' </summary>
    Dim HashTariffaPeso As Hashtable


#End Region


#Region "Metodi"


    ''' <summary>
    ''' No connection is opened here; GeneraStampa opens and closes its own pair for every print.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Login = LoginValue
        ' The utility is built from the login received here, so dictionary loads, code lookups and
        ' log records of every later print run under that user.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        ' The data helpers are created once and reused by every GeneraStampa call on this
        ' instance. They are handed no connection here; each data call below passes DBData itself,
        ' so they do not keep one open between prints.
        FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        ' This is the only allocation of the tariff table. Later prints reuse the same object,
        ' which is why PDF_Body_RigheDoc_Dati clears it at its start instead of creating a new
        ' one.
        HashTariffaPeso = New Hashtable

    End Sub


    ''' <summary>
    ''' Returns the encrypted output path. It returns "" when the header record is missing, a
    ''' connection cannot be opened or publishing fails. Errors of the page, the body, the lines
    ''' section and the line loop are logged where they occur and passed on, so no file is published;
    ''' errors of the other helpers are logged there and never reach this method.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String

        ' Both connections are created before the Try so that the Finally block can test their
        ' State even when opening or reading fails. DBData holds the company data and DBSys the
        ' system database.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBSys As New Odbc.OdbcConnection

        ' Assigned inside the Try only after the header and the dictionary are ready, so a failure
        ' before that point leaves it unset, and nothing after the Catch reads it.
        Dim PrintReport As Siberix.Report.Report

        Try

            ' DBAziendaString is the company database. Through DBData it is the source of the
            ' header, the registry records, products, notes, advances and both stored schedules
            ' read during this print.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The system connection is opened up front even though only the page header reads it.
            ' If it cannot be opened, the print stops in the Catch before any invoice data is
            ' read.
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            ' TestataFatturaProforma.Chiave <= 0 means no header record was found. The throw jumps
            ' to the Catch, which logs the error and returns "" before any file is written.
            Dim TestataFatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, ChiaveFattura)

            If TestataFatturaProforma.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma")
            End If

            ' The invoice holder (IntestatarioOriginale) decides the language, VAT number, fiscal
            ' code, weight format, the fallback shipping address and the tariff rows. The billing
            ' box is the only part that uses ClienteFatturazione.
            Dim AnagraficaIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaProforma.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RedirectIndirizzoSpedizione, True)

            ' Nation 0 or 82 selects the Italian dictionary; any other code selects English. The
            ' header's weight format uses the same test. The tariff rows test only for 82.
            If AnagraficaIntestatario.Nazione <> 0 AndAlso AnagraficaIntestatario.Nazione <> 82 Then
                ' GetDictionary receives the language code, the location given to the constructor
                ' and the section name "application". The returned dictionary replaces whatever an
                ' earlier print on this instance left in Language, so the labels always follow
                ' this invoice's holder.
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            ' The file name joins NumeroFattura and DataFattura exactly as stored. For example,
            ' invoice number 57 gives "FTP_57_", then the raw date string, then ".pdf".
            Dim nomefile As String = "FTP_" & TestataFatturaProforma.NumeroFattura & "_" & TestataFatturaProforma.DataFattura & ".pdf"
            ' CreatePath returns the folder for generic output and the file name is appended by
            ' plain concatenation, so the separator between folder and name has to come from
            ' CreatePath's result. An invoice number 57 gives a name starting "FTP_57_" inside
            ' that folder.
            Dim path As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.pathGenerico, "GENERIC") + nomefile

            ' A fresh report object per print means no section, row or header from an earlier call
            ' can carry into this document.
            PrintReport = New Siberix.Report.Report


            ' PDF logs its own exceptions and passes them on, so Publish below does not run when
            ' drawing stopped partway.
            PDF(DBData, DBSys, PrintReport, TestataFatturaProforma, AnagraficaIntestatario)

            ' Publish runs only after PDF has returned normally, when the whole tree of sections,
            ' repeating headers, lines and totals is complete, so the page layout and page count
            ' are computed on the final content.
            PrintReport.Publish(path)

            ' The connections are closed as soon as the file exists and before encryption; nothing
            ' after this point reads either database.
            DBData.Close()
            DBSys.Close()

            ' Both connections are already closed here. The Finally block checks State, so on this
            ' path it does not close them again.
            Return Utility.CryptData(path)


        Catch ex As Exception


            ' The error goes to the log with the login's user name. No exception leaves this
            ' method, whichever step failed, so callers must test the returned string.
            Utility.LogRecord(ex, Login.Utente)

            ' An empty string is the only failure signal callers get; the exception details go
            ' only to the log.
            Return ""

        Finally

            ' This covers exits from Try before the explicit Close calls, such as a failed lookup
            ' or a Publish error.
            If DBData.State <> ConnectionState.Closed Then
                ' A connection whose Open failed stays Closed and is skipped. One left open by an
                ' exception raised between Open and the explicit Close calls is closed here.
                DBData.Close()
            End If

            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If

        End Try

    End Function


    ''' <summary>
    ''' Builds one A4 portrait section with the shared page header, the page-number footer and the
    ''' body container. Any exception is logged and passed on here, so GeneraStampa publishes
    ''' nothing.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal FatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Dim Sezione As Siberix.Report.Section.ISection
        Dim Page As PWKernel.Report
        Dim ContainerDati As Siberix.Report.IContainer

        Try

            ' A single section is added, so the whole invoice shares one page setup, one page
            ' header, one footer and one page-number sequence, however many lines it has.
            Sezione = Report.AddSection
            ' A4 portrait fixes the page width that the relative column widths of every table in
            ' the body divide up.
            Sezione.PageSize = Siberix.Report.PageSizes.A4
            Sezione.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' The shared page builder is created per print from the same login. It draws the page
            ' header into this section before the footer and the body are added.
            Page = New PWKernel.Report(Login)

            ' This is the only place DBSys is used. All invoice, customer, product and schedule
            ' data comes from DBData.
            Page.GALDANEX_Header_V(Sezione, DBSys)

            ' The footer is attached before the body so that every page of the section, the first
            ' included, gets the grey rule and the page numbers.
            PDF_Footer(Sezione)

            ' The body sits in a named container of the section, placed between the page header
            ' and the footer.
            ContainerDati = Sezione.AddContainer("ContainerDati")

            ' Only the holder record is passed down. The billing customer is fetched inside the
            ' header step from the invoice's ClienteFatturazione, so the billing box and the rest
            ' of the document can name different parties.
            PDF_Body(DBData, ContainerDati, FatturaProforma, Intestatario)


        Catch ex As Exception


        ' Errors from the page header or the body arrive here. PDF_Footer handles its own
        ' exceptions, so a footer failure never reaches this Catch.
        Utility.LogRecord(ex, Login.Utente)
        Throw

        End Try


    End Sub

#Region "Footer"

    ''' <summary>
    ''' Adds a page footer with a light grey top rule and "Pagina x di y" numbering.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)

        Dim Style As Siberix.Report.Text.Style
        Dim FooterTable As Siberix.Report.Table.ITable
        Dim PageNumbering As Siberix.Report.Section.PageNumbering

        Try

            ' Eight-point black Arial, handed to the page numbering below; the footer table itself
            ' carries no text.
            Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter
            Footer = Section.AddFooter
            ' With Repeat set, the footer is laid out on every page of the section, not only on
            ' the first.
            Footer.Repeat = True
            ' A height of 20 gives room both for the rule table and for the page numbers, which
            ' are placed with an OffsetY of 9 inside the footer.
            Footer.Height = 20


            FooterTable = Footer.AddTable(10)
            ' The rule has a fixed width of 575. The body tables use relative widths, so this rule
            ' does not follow changes to the body's side spacing.
            FooterTable.Width = New Siberix.Report.FixedWidth(575)
            ' Only the top border is set, so the footer shows a single light grey line above the
            ' page numbers and no box around them.
            FooterTable.Borders.Top = New Siberix.Report.Border(Pens.LightGray)


            PageNumbering = New Siberix.Report.Section.PageNumbering
            ' The template is fixed Italian, not taken from Language, so English invoices show it
            ' too. {0} is the current page and {1} the page count.
            PageNumbering.Template = "Pagina {0} di {1}"
            ' The numbers reuse the 8-point style created above, so a three-page invoice prints
            ' "Pagina 2 di 3" in 8-point black Arial on its second page.
            PageNumbering.Style = Style
            PageNumbering.OffsetY = 9
            ' Numbering belongs to this section alone and also counts the first page.
            PageNumbering.Continue = False
            ' With Continue False and SkipFirst False, a one-page invoice still prints "Pagina 1
            ' di 1".
            PageNumbering.SkipFirst = False


            ' The template, style and offsets set above take effect only through this assignment
            ' to the section; without it the footer would show the grey rule alone.
            Section.PageNumbering = PageNumbering


        Catch ex As Exception

            ' Footer errors are logged and swallowed, so the body is still drawn and the file
            ' still published, possibly without the rule or the numbers.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region


#Region "Body"

    ''' <summary>
    ''' The three calls must stay in this order. PDF_Body_RigheDoc fills ElencoImponibili, and
    ''' PDF_Body_Footer reads it to build the VAT summary, the computed due dates and the total.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        ' Outer wrapper table; its spacings act as the body's margins inside the container.
        Dim TablePrincipale As Siberix.Report.Table.ITable

        Try

            ' Keys are the VAT code strings and values the Decimal taxable amounts. Hashtable is a
            ' reference type, so amounts added inside PDF_Body_RigheDoc are visible to
            ' PDF_Body_Footer, whether each signature passes it ByRef or ByVal.
            Dim ElencoImponibili As New Hashtable

            TablePrincipale = Container.AddTable()
            ' The wrapper spans the whole container width. The margins come from the spacings set
            ' below, not from the width.
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)

            ' These spacings frame the body: 20 on top, right and left, and only 5 at the bottom,
            ' leaving the gap above the footer small.
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' One row and one cell wrap the nested table, so the margins apply once around the
            ' header, the lines and the totals together rather than to each part.
            Dim RowPrincipale As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim CellaPrincipale As Siberix.Report.Table.ICell = RowPrincipale.AddCell()


            Dim TablePadre As Siberix.Report.Table.ITable
            ' All three parts go into this nested table. Its repeating Header, set in
            ' PDF_Body_Intestazione, is drawn above the lines on every page.
            TablePadre = CellaPrincipale.AddTable
            ' Zero spacing lets the three parts meet, so the borders of the header grid, the lines
            ' table and the totals row join without gaps.
            TablePadre.Spacings.All = 0

            ' Runs first because it sets TablePadre's repeating Header, which must exist before
            ' rows are added below it. Its own Catch swallows failures, so a broken header never
            ' stops the lines.
            PDF_Body_Intestazione(DBData, TablePadre, TestataFattura, Intestatario)

            ' If the lines step fails, PDF_Body_RigheDoc rethrows and the Catch below logs and
            ' rethrows again. PDF_Body_Footer is then skipped for this print and GeneraStampa
            ' returns an empty string.
            PDF_Body_RigheDoc(DBData, TablePadre, TestataFattura, ElencoImponibili, Intestatario)

            ' By now ElencoImponibili holds one entry per VAT code found on the lines. Failures
            ' inside the totals are swallowed there, so this call does not stop publication.
            PDF_Body_Footer(DBData, TablePadre, TestataFattura, ElencoImponibili, Intestatario)


        Catch ex As Exception

            ' A failure in the line loop is logged by PDF_Body_RigheDoc_Dati, by
            ' PDF_Body_RigheDoc, here, in PDF and finally in GeneraStampa, so one error can
            ' produce five log records.
            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try

    End Sub

#Region "Intestazione"


    ''' <summary>
    ''' Builds the document header. It holds the title, the billing and shipping boxes, and a grid
    ''' with number, date, holder code, reason, VAT number, fiscal code, payment, delivery, shipping
    ''' and weights. An exception anywhere stops the header at that point; the lines and totals are
    ''' still drawn.
    ''' </summary>
    Private Sub PDF_Body_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try


            ' Style1 (11 bold) is the title; Style3 (8 bold) the invoice number and date values;
            ' Style4 (8 plain) the addresses and other values; Style5 (5 plain) every small
            ' caption of the header block.
            Dim Style1 As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, FontStyle.Bold), Brushes.Black)
            Dim Style2 As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim Style3 As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)
            Dim Style4 As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim Style5 As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Brushes.Black)


            ' TablePrincipale here is TablePadre from PDF_Body. Its Header holds the title, both
            ' address boxes and the four-row data grid, all repeated above the lines.
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' With Repeat set, the whole customer and document block is drawn again on each page
            ' the lines run onto.
            Header.Repeat = True

            ' The single header cell holds two tables added one after the other, so they stack:
            ' the title-and-address row first, the data grid beneath it.
            Dim CellaHeader As Siberix.Report.Table.ICell = Header.AddCell()

            Dim TableHeader As Siberix.Report.Table.ITable = CellaHeader.AddTable()
            ' A top spacing of 10 separates this block from the page header above it; the data
            ' grid added later to the same cell gets no extra spacing.
            TableHeader.Spacings.Top = 10

            Dim TipoCausale As String

            ' TIPOCAUSALE of the invoice's reason. & "" turns a missing value into "", so the
            ' comparisons with "N" below always get a string.
            TipoCausale = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True) & ""


            Dim RowHeader As Siberix.Report.Table.IRow = TableHeader.AddRow
            Dim CellaHeader1 As Siberix.Report.Table.ICell = RowHeader.AddCell
            ' The title cell takes 40 of the header row and the address pair takes the other 60.
            CellaHeader1.Width = New Siberix.Report.RelativeWidth(40)

            ' A nested one-row table holds only the title inside the 40-wide cell.
            Dim TableTitolo As Siberix.Report.Table.ITable = CellaHeader1.AddTable()


            Dim RowTitolo1 As Siberix.Report.Table.IRow = TableTitolo.AddRow
            Dim CellaTitolo1 As Siberix.Report.Table.ICell = RowTitolo1.AddCell
            CellaTitolo1.Width = New Siberix.Report.RelativeWidth(100)
            ' Top padding of 25 lowers the title inside its cell. The left padding of 3 matches
            ' the horizontal padding of the address boxes beside it.
            CellaTitolo1.Paddings.Top = 25
            CellaTitolo1.Paddings.Left = 3

            Dim TitoloFattura As Siberix.Report.Text.IText = CellaTitolo1.AddText
            TitoloFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            TitoloFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            TitoloFattura.Style = Style1

            ' Every label in this class follows this pattern: ContainsKey first, then Item, so a
            ' key missing from the loaded dictionary does not throw and the fixed literal prints
            ' instead.
            If Language.ContainsKey("htpdoc_fatturaproforma") Then
                TitoloFattura.AddContent(Language.Item("htpdoc_fatturaproforma"))
            Else
                ' The same Italian literal is the fallback on English invoices when the English
                ' dictionary lacks the key.
                TitoloFattura.AddContent("FATTURA PROFORMA")
            End If

            '-----------------------------------------------------------------------
            'inzio gestione indirizzo fatturazione indirizzo spedizione
            Dim AnagraficaCliente As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RedirectIndirizzoSpedizione, False)


            ' The billing block uses ClienteFatturazione, which can differ from the holder used
            ' everywhere else. An empty code throws, and this method's own Catch swallows it. The
            ' header then keeps only the title, and the lines and totals are still drawn.
            If If(AnagraficaCliente.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If


            ' The variables of the title cell are reused for the second header cell, which takes
            ' the remaining 60 of the row.
            CellaHeader1 = RowHeader.AddCell
            CellaHeader1.Width = New Siberix.Report.RelativeWidth(60)


            ' A two-row table inside the 60 cell: captions in the first row, the billing and
            ' shipping texts in the second.
            TableTitolo = CellaHeader1.AddTable

            RowTitolo1 = TableTitolo.AddRow
            CellaTitolo1 = RowTitolo1.AddCell
            CellaTitolo1.Paddings.Vertical = 2
            CellaTitolo1.Paddings.Horizontal = 3
            ' The billing caption carries left, right and top borders; the shipping caption adds
            ' only right and top, so the line between the two boxes is drawn once.
            CellaTitolo1.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo1.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo1.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The two address cells split the 60 evenly. Borders are set per cell, with the left
            ' edge only on the first cell, so together the cells form one framed box.
            CellaTitolo1.Width = New Siberix.Report.RelativeWidth(50)

            TitoloFattura = CellaTitolo1.AddText
            TitoloFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            TitoloFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            ' Style5 is 5-point Arial, used for these captions and for every caption of the data
            ' grid below.
            TitoloFattura.Style = Style5

            If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                TitoloFattura.AddContent(Language.Item("htpdoc_indirizzofatturazione"))
            Else
                TitoloFattura.AddContent("indirizzo fatturazione")
            End If


            ' The shipping caption cell starts here; its left edge is the billing cell's right
            ' border.
            CellaTitolo1 = RowTitolo1.AddCell
            CellaTitolo1.Paddings.Vertical = 2
            CellaTitolo1.Paddings.Horizontal = 3

            CellaTitolo1.Width = New Siberix.Report.RelativeWidth(50)
            CellaTitolo1.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo1.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TitoloFattura = CellaTitolo1.AddText
            TitoloFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            TitoloFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            TitoloFattura.Style = Style5

            If Language.ContainsKey("htpdoc_indirizzospedizione") Then
                TitoloFattura.AddContent(Language.Item("htpdoc_indirizzospedizione"))
            Else
                TitoloFattura.AddContent("indirizzo spedizione")
            End If


            ' The second row holds the address texts with side borders only. The grid added below
            ' starts with top borders, and those close the bottom of the address box.
            RowTitolo1 = TableTitolo.AddRow

            CellaTitolo1 = RowTitolo1.AddCell
            CellaTitolo1.Paddings.Vertical = 2
            CellaTitolo1.Paddings.Horizontal = 3
            CellaTitolo1.Width = New Siberix.Report.RelativeWidth(50)
            ' Left and right borders here; the shipping text cell beside it adds only a right
            ' border, so the frame keeps a single middle rule.
            CellaTitolo1.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaTitolo1.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            TitoloFattura = CellaTitolo1.AddText
            TitoloFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            TitoloFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            ' Addresses use Style4, 8-point plain, larger than the 5-point captions above them.
            TitoloFattura.Style = Style4


            ' Only the first address of the billing customer is printed; with no addresses, only
            ' the company name appears. The nation line shows the description from an_nazioni, and
            ' & "" turns an unknown code into an empty line.
            If AnagraficaCliente.Indirizzi IsNot Nothing AndAlso AnagraficaCliente.Indirizzi.Count > 0 Then
                ' Item(0) is the address used. CType converts the Object returned by IIf back into
                ' the address type.
                Dim MyIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = CType(IIf(AnagraficaCliente.Indirizzi.Count > 0, AnagraficaCliente.Indirizzi.Item(0), New PWKernel.FunzioniElementi.AnagraficaIndirizzo), PWKernel.FunzioniElementi.AnagraficaIndirizzo)

                ' The text has four lines: company name, street and number, postcode with city and
                ' province, and the nation description. For example street X with number 5 gives
                ' the second line "X, 5".
                Dim Indir As String = AnagraficaCliente.RagioneSociale + System.Environment.NewLine + MyIndirizzo.Via + ", " + MyIndirizzo.Civico
                Indir = Indir + System.Environment.NewLine + MyIndirizzo.CAP & " " & MyIndirizzo.Localita & " " & MyIndirizzo.Provincia
                ' The nation code of this address, not of the customer record, drives the lookup.
                ' Unlike most code lookups in this class, this call passes no final True argument.
                Indir = Indir + System.Environment.NewLine + Utility.GetCodeValue(DBData, "an_nazioni", MyIndirizzo.Nazione, "CODICE", "DESCRIZIONE") & ""

                TitoloFattura.AddContent(Indir)

            Else

                ' The name alone, with no trailing line break, unlike the shipping box's fallback,
                ' which ends with one.
                Dim Indir As String = AnagraficaCliente.RagioneSociale
                TitoloFattura.AddContent(Indir)

            End If


            ' This cell keeps only a right border, which closes the right side of the frame; the
            ' billing cell's right border divides the two texts.
            CellaTitolo1 = RowTitolo1.AddCell
            CellaTitolo1.Paddings.Vertical = 2
            CellaTitolo1.Paddings.Horizontal = 3
            CellaTitolo1.Width = New Siberix.Report.RelativeWidth(50)
            CellaTitolo1.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            TitoloFattura = CellaTitolo1.AddText
            TitoloFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            TitoloFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            TitoloFattura.Style = Style4


            ' A non-empty IndirizzoAlternativo is read as a numeric address key. A value CInt
            ' cannot convert throws, and the Catch of this method ends the header at this point.
            ' The name printed above this address is always the holder's company name.
            If TestataFattura.IndirizzoAlternativo <> "" Then

                ' The address is fetched by key alone, without the DBData connection. A value such
                ' as "12" loads address 12 and prints it under the holder's company name.
                Dim IndirizzoSpedizione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(CInt(TestataFattura.IndirizzoAlternativo))

                ' Same four-line layout as the billing box: name, street and number, postcode city
                ' province, nation description.
                Dim Indir As String = Intestatario.RagioneSociale + System.Environment.NewLine + IndirizzoSpedizione.Via + ", " + IndirizzoSpedizione.Civico
                Indir = Indir + System.Environment.NewLine + IndirizzoSpedizione.CAP & " " & IndirizzoSpedizione.Localita & " " & IndirizzoSpedizione.Provincia
                Indir = Indir + System.Environment.NewLine + Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoSpedizione.Nazione, "CODICE", "DESCRIZIONE") & ""

                TitoloFattura.AddContent(Indir)

            ElseIf Intestatario.Indirizzi.Count > 0 Then

                ' The first address in the holder's list, which GeneraStampa loaded with the
                ' redirect-to-shipping mode.
                Dim Indirizzosedeoperativa As PWKernel.FunzioniElementi.AnagraficaIndirizzo = CType(IIf(Intestatario.Indirizzi.Count > 0, Intestatario.Indirizzi.Item(0), New PWKernel.FunzioniElementi.AnagraficaIndirizzo), PWKernel.FunzioniElementi.AnagraficaIndirizzo)

                Dim Indir As String = Intestatario.RagioneSociale + System.Environment.NewLine + Indirizzosedeoperativa.Via + ", " + Indirizzosedeoperativa.Civico
                Indir = Indir + System.Environment.NewLine + Indirizzosedeoperativa.CAP & " " & Indirizzosedeoperativa.Localita & " " & Indirizzosedeoperativa.Provincia
                Indir = Indir + System.Environment.NewLine + Utility.GetCodeValue(DBData, "an_nazioni", Indirizzosedeoperativa.Nazione, "CODICE", "DESCRIZIONE") & ""

                ' Shipping text built from the holder's first address, used when the invoice names
                ' no alternative address.
                TitoloFattura.AddContent(Indir)
            Else

                ' With no alternative address and no holder address, the shipping box shows only
                ' the holder's name.
                Dim Indir As String = Intestatario.RagioneSociale + System.Environment.NewLine
                TitoloFattura.AddContent(Indir)

            End If


            ' This second table in the same header cell is stacked below the address row. Its
            ' first two rows split 15+15+15+25+15+15 = 100.
            Dim TableDatiFatt As Siberix.Report.Table.ITable = CellaHeader.AddTable()

            ' RowHeader is reused for the grid's four rows. Each row's widths must total 100 so
            ' that its vertical rules line up with the rows above and below.
            RowHeader = TableDatiFatt.AddRow
            Dim CellaDatiFatt As Siberix.Report.Table.ICell = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            ' Each grid row's first cell carries the left border and every cell a right border, so
            ' each vertical rule is drawn once.
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)

            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim DatiFattura As Siberix.Report.Text.IText = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            ' Captions use the 5-point Style5 and are centred vertically; the values in the next
            ' row use larger styles and align to the top.
            DatiFattura.Style = Style5

            ' Reason type "N" switches the number and date labels to the htpdoc_numeronota and
            ' htpdoc_datanota keys; any other type keeps the invoice wording.
            If TipoCausale = "N" Then
                If Language.ContainsKey("htpdoc_numeronota") Then
                    DatiFattura.AddContent(Language.Item("htpdoc_numeronota"))
                Else
                    DatiFattura.AddContent("NUMERO NOTA")
                End If
            Else

                If Language.ContainsKey("htpdoc_numerofattura") Then
                    DatiFattura.AddContent(Language.Item("htpdoc_numerofattura"))
                Else
                    DatiFattura.AddContent("NUMERO FATTURA")
                End If

            End If


            ' The date caption cell. Like every later caption cell of this row it has only right
            ' and top borders.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5

            ' The same reason-type test as for the number caption, so the number and date captions
            ' always switch together between invoice and note wording.
            If TipoCausale = "N" Then

                If Language.ContainsKey("htpdoc_datanota") Then
                    DatiFattura.AddContent(Language.Item("htpdoc_datanota"))
                Else
                    DatiFattura.AddContent("DATA NOTA")
                End If

            Else

                If Language.ContainsKey("htpdoc_datafattura") Then
                    DatiFattura.AddContent(Language.Item("htpdoc_datafattura"))
                Else
                    DatiFattura.AddContent("DATA FATTURA")
                End If

            End If

            ' Third caption: the column whose value, in the next row, is the holder's code.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5

            If Language.ContainsKey("htpdoc_cliente") Then
                DatiFattura.AddContent(Language.Item("htpdoc_cliente"))
            Else
                DatiFattura.AddContent("CLIENTE")
            End If


            ' The reason column is the widest of the first band at 25; its value below is a
            ' description looked up from the reason code.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(25)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5

            If Language.ContainsKey("htpdoc_causale") Then
                DatiFattura.AddContent(Language.Item("htpdoc_causale"))
            Else
                DatiFattura.AddContent("CAUSALE")
            End If


            ' VAT number caption, 15 wide.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5

            ' The fallback "p.IVA" keeps its lower-case p, unlike the upper-case fallbacks around
            ' it.
            If Language.ContainsKey("htpdoc_partitaiva") Then
                DatiFattura.AddContent(Language.Item("htpdoc_partitaiva"))
            Else
                DatiFattura.AddContent("p.IVA")
            End If

            ' Fiscal code caption, the last of the first band, where 15+15+15+25+15+15 reaches
            ' 100.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5

            If Language.ContainsKey("htpdoc_codicefiscale") Then
                DatiFattura.AddContent(Language.Item("htpdoc_codicefiscale"))
            Else
                DatiFattura.AddContent("COD.FIS.")
            End If


            ' Second grid row: one value under each caption. These cells have no top border, so
            ' each caption and its value read as one framed cell.
            RowHeader = TableDatiFatt.AddRow

            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            ' Only the first value cell has a left border; the rest add right borders only.
            CellaDatiFatt.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            ' Values align to the top, while the captions above are centred vertically.
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style3
            ' The invoice number prints as stored, without formatting, in 8-point bold.
            DatiFattura.AddContent(TestataFattura.NumeroFattura)


            ' Date value cell, under the date caption.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style3
            ' DataFattura is a yyyyMMdd string, and IsDate guards ParseExact, which would
            ' otherwise throw and end the header. The output is always dd/MM/yyyy, because the
            ' format info passed is a new culture-independent instance.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                DatiFattura.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                ' A single space keeps the cell from being empty when DataFattura is blank or is
                ' not a valid yyyyMMdd date.
                DatiFattura.AddContent(" ")
            End If


            ' Holder code value cell, under the CLIENTE caption.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style4
            ' This column shows the holder's raw code, not a name.
            DatiFattura.AddContent(TestataFattura.IntestatarioOriginale)


            ' Reason description cell, 25 wide to match its caption.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(25)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style4
            ' A blank reason code skips the description lookup and leaves the cell empty.
            If If(TestataFattura.Causale, "").Trim <> "" Then
                ' The description is read from an_causaliven by CODICE. The & "" turns a missing
                ' record into an empty string, which leaves the cell blank.
                DatiFattura.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "")
            End If


            ' VAT number value cell.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style4
            ' Both an empty value and "0" count as no VAT number. The single space keeps the cell
            ' from being empty, as in the other optional cells of this grid.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                ' The VAT number prints as it comes from the holder record, without formatting.
                DatiFattura.AddContent(Intestatario.PartitaIVA)
            Else
                DatiFattura.AddContent(" ")
            End If


            ' Fiscal code value cell, the last one of the second row.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style4
            ' The fiscal code follows the VAT number's rule: empty or "0" prints a single space.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                DatiFattura.AddContent(Intestatario.CodiceFiscale)
            Else
                DatiFattura.AddContent(" ")
            End If


            RowHeader = TableDatiFatt.AddRow
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            ' The third and fourth rows use a different split, 23+22+25+15+15 = 100.
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(23)
            ' Left, right and top borders start the second band. The top border separates the
            ' first band's values from the new captions.
            CellaDatiFatt.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            ' Captions of the second band are again 5-point and centred vertically.
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5
            If Language.ContainsKey("htpdoc_modalitapagamento") Then
                DatiFattura.AddContent(Language.Item("htpdoc_modalitapagamento"))
            Else
                ' The fallback keeps the apostrophe of "MODALITA'", unlike the delivery and
                ' shipping fallbacks.
                DatiFattura.AddContent("MODALITA' DI PAGAMENTO")
            End If


            ' Delivery caption, 22 wide.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(22)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5
            If Language.ContainsKey("htpdoc_modalitaconsegna") Then
                DatiFattura.AddContent(Language.Item("htpdoc_modalitaconsegna"))
            Else
                DatiFattura.AddContent("MODALITA CONSEGNA")
            End If

            ' Shipping caption, 25 wide.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(25)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5
            If Language.ContainsKey("htpdoc_modalitaspedizione") Then
                DatiFattura.AddContent(Language.Item("htpdoc_modalitaspedizione"))
            Else
                DatiFattura.AddContent("MODALITA SPEDIZIONE")
            End If

            ' Net weight caption.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5
            If Language.ContainsKey("htpdoc_pesonetto") Then
                DatiFattura.AddContent(Language.Item("htpdoc_pesonetto"))
            Else
                DatiFattura.AddContent("PESO NETTO")
            End If

            ' Gross weight caption, closing the band at 23+22+25+15+15 = 100.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style5
            If Language.ContainsKey("htpdoc_pesolordo") Then
                DatiFattura.AddContent(Language.Item("htpdoc_pesolordo"))
            Else
                DatiFattura.AddContent("PESO LORDO")
            End If

            ' Last grid row. Its cells add bottom borders, which close the whole header block.
            RowHeader = TableDatiFatt.AddRow
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(23)
            CellaDatiFatt.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The left border is on the first value cell only, as in the other grid rows.
            CellaDatiFatt.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style4
            ' Payment, delivery and shipping each show the description looked up by code. A blank
            ' code skips the lookup and prints a space.
            If If(TestataFattura.ModalitaPagamento, "").Trim <> "" Then
                DatiFattura.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
            Else
                ' A space keeps the row height when the payment code is blank.
                DatiFattura.AddContent(" ")
            End If

            ' Delivery value cell; the same lookup pattern, on an_modcons.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(22)
            CellaDatiFatt.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style4
            If If(TestataFattura.ModalitaConsegna, "").Trim <> "" Then
                DatiFattura.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True) & "")
            Else
                DatiFattura.AddContent(" ")
            End If


            ' Shipping value cell; the same lookup pattern, on an_modsped.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(25)
            CellaDatiFatt.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Left
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Top
            DatiFattura.Style = Style4
            If If(TestataFattura.ModalitaSpedizione, "").Trim <> "" Then
                DatiFattura.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True) & "")
            Else
                DatiFattura.AddContent(" ")
            End If


            ' Net weight value cell.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            ' Weights are right-aligned and centred vertically, unlike the other values of the
            ' row.
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Right
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style4
            ' Foreign nations get two decimals; nation 0 or 82 gets whole kilos. A weight of 12.25
            ' prints "12.25 KG" or "12 KG".
            If TestataFattura.PesoNetto > 0 Then
                If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                    DatiFattura.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
                Else
                    DatiFattura.AddContent(TestataFattura.PesoNetto.ToString("N0") & " KG")
                End If

            Else
                ' A zero or negative net weight prints a space, not "0 KG".
                DatiFattura.AddContent(" ")
            End If

            ' Gross weight value cell, the last cell of the header block.
            CellaDatiFatt = RowHeader.AddCell
            CellaDatiFatt.Paddings.Vertical = 2
            CellaDatiFatt.Paddings.Horizontal = 3
            CellaDatiFatt.Width = New Siberix.Report.RelativeWidth(15)
            CellaDatiFatt.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaDatiFatt.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            DatiFattura = CellaDatiFatt.AddText
            DatiFattura.Alignment.Horizontal = ReportConstants.Alignment.Right
            DatiFattura.Alignment.Vertical = ReportConstants.Alignment.Middle
            DatiFattura.Style = Style4
            ' Only PesoLordo decides whether a gross weight is printed; the printed value adds
            ' PesoPallet. So a zero PesoLordo leaves the cell blank even when there is a pallet
            ' weight. PesoLordo 100 with PesoPallet 25 prints "125.00 KG" for a foreign nation and
            ' "125 KG" for nation 0 or 82 (decimal separator per culture).
            If TestataFattura.PesoLordo > 0 Then
                If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                    DatiFattura.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2") & " KG")
                Else
                    DatiFattura.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N0") & " KG")
                End If

            Else
                ' A zero or negative PesoLordo prints a space, whatever PesoPallet holds.
                DatiFattura.AddContent(" ")
            End If


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try


    End Sub

#End Region


#Region "RigheDoc"

    ''' <summary>
    ''' Draws the lines table: the repeating column header, the lines, the page-break divider, then
    ''' a spacer row that carries the column borders down to the totals. ListaImponibili is filled
    ''' along the way.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            ' The lines table goes into a new row of TablePadre, under the repeating document
            ' header.
            Dim RowRigheDoc As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim CellaRigheDoc As Siberix.Report.Table.ICell = RowRigheDoc.AddCell


            ' Every line, note, reference heading, tariff row, tariff total and the spacer are
            ' rows of this one table, so they share its repeating column header and its divider.
            Dim TableRigheDoc As Siberix.Report.Table.ITable = CellaRigheDoc.AddTable()
            ' A vertical spacing of 3 separates this table from the header block above and from
            ' the totals row below.
            TableRigheDoc.Spacings.Vertical = 3
            ' The top border closes the frame over the column header.
            TableRigheDoc.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The column header must exist before the data rows; the divider and spacer row are
            ' set after the data.
            PDF_Body_RigheDoc_Header(TableRigheDoc)

            ' The line loop rethrows any failure and the Catch below rethrows again, so the
            ' divider and the spacer row are never added after a failed loop.
            PDF_Body_RigheDoc_Dati(DBData, TableRigheDoc, TestataFattura, ListaImponibili, Intestatario)

            '*** Divider 
            'setta la prosecuzione alla fine di ogni tabella 
            PDF_Body_Divider(TableRigheDoc, TestataFattura)

            ''*** Footer ***

            ' Spaziatura tra elenco prodotti e footer
            Dim RowFooter As Siberix.Report.Table.IRow = TableRigheDoc.AddRow
            ' The spacer row's first cell is 50 wide with left, right and bottom borders. The
            ' bottom borders across this row close the lines frame just above the totals.
            Dim CellaFooter As Siberix.Report.Table.ICell = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(50)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' The group exists only to hold the stretcher; the cell itself has no text.
            Dim Group As Siberix.Report.IGroup = CellaFooter.AddGroup()
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher()
            ' The stretcher gives the spacer row a variable height with a Clearance of 55. The
            ' cells below repeat the 50/5/10/10/10/10/5 column split so the vertical rules
            ' continue down to the totals.
            Stretcher.Clearance = 55

            ' The remaining cells carry right and bottom borders only; their widths 5, 10, 10, 10,
            ' 10, 5 match the column header.
            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)


            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)


            CellaFooter = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            CellaFooter = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(5)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


        Catch ex As Exception

            ' When the error started in PDF_Body_RigheDoc_Dati it was already logged there; this
            ' logs it again before passing it on.
            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try

    End Sub

#Region "Header"

    ''' <summary>
    ''' Builds the column header, which repeats on every page of the lines table. Its widths are
    ''' 50/5/10/10/10/10/5 = 100. Every row added to this table keeps that split so the vertical
    ''' borders line up; line rows divide the first 50 into 23+27.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)

        Dim Style As Siberix.Report.Text.Style
        ' A single background colour, created once and used for all seven header cells.
        Dim Extracolor As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(128, 191, 231))


        Try

            ' 8-point bold Arial for every column caption.
            Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold), Brushes.Black)

            ' This Header belongs to the lines table, not to TablePadre. Both repeat, so each page
            ' shows the document block first and then these captions.
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True


            ' The captions go in a nested table with zero spacing, so their cell borders sit on
            ' the lines table's frame.
            Dim CellaHeader1 As Siberix.Report.Table.ICell = Header.AddCell()
            Dim TableHeader As Siberix.Report.Table.ITable
            TableHeader = CellaHeader1.AddTable()
            TableHeader.Spacings.All = 0


            Dim RowHeader1 As Siberix.Report.Table.IRow = TableHeader.AddRow
            Dim CellaHeader2 As Siberix.Report.Table.ICell = RowHeader1.AddCell
            ' The same brush object fills all seven caption cells.
            CellaHeader2.Background.Brush = Extracolor
            CellaHeader2.Width = New Siberix.Report.RelativeWidth(50)

            ' Only this first cell has a left border; each later cell adds right and bottom, so
            ' each vertical rule is drawn once.
            CellaHeader2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaHeader2.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaHeader2.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            ' Padding 3 on all sides for every caption, with the text centred vertically.
            CellaHeader2.Paddings.Vertical = 3
            CellaHeader2.Paddings.Horizontal = 3
            CellaHeader2.Alignment.Vertical = ReportConstants.Alignment.Middle


            Dim TextHeader2 As Siberix.Report.Text.IText = CellaHeader2.AddText
            ' The article caption is left-aligned; the six captions after it are centred.
            TextHeader2.Alignment.Horizontal = ReportConstants.Alignment.Left
            TextHeader2.Style = Style
            If Language.ContainsKey("htpdoc_articolo") Then
                TextHeader2.AddContent(Language.Item("htpdoc_articolo"))
            Else
                ' Fallbacks in this row are lower case, unlike the upper-case fallbacks of the
                ' document header.
                TextHeader2.AddContent("articolo")
            End If


            '*** Riga Header ***
            CellaHeader2 = RowHeader1.AddCell
            CellaHeader2.Background.Brush = Extracolor
            CellaHeader2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaHeader2.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Unit of measure column, 5 wide.
            CellaHeader2.Width = New Siberix.Report.RelativeWidth(5)

            CellaHeader2.Paddings.Vertical = 3
            CellaHeader2.Paddings.Horizontal = 3
            CellaHeader2.Alignment.Vertical = ReportConstants.Alignment.Middle

            TextHeader2 = CellaHeader2.AddText
            TextHeader2.Alignment.Horizontal = ReportConstants.Alignment.Center
            TextHeader2.Style = Style
            ' "um" is a literal, not a dictionary key, so it prints the same in both languages.
            TextHeader2.AddContent("um")

            CellaHeader2 = RowHeader1.AddCell
            CellaHeader2.Background.Brush = Extracolor
            CellaHeader2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaHeader2.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Quantity column, 10 wide; line values in it are right-aligned and printed without
            ' decimals.
            CellaHeader2.Width = New Siberix.Report.RelativeWidth(10)

            CellaHeader2.Paddings.Vertical = 3
            CellaHeader2.Paddings.Horizontal = 3
            CellaHeader2.Alignment.Vertical = ReportConstants.Alignment.Middle

            TextHeader2 = CellaHeader2.AddText
            TextHeader2.Alignment.Horizontal = ReportConstants.Alignment.Center
            TextHeader2.Style = Style
            If Language.ContainsKey("htpdoc_quantita") Then
                TextHeader2.AddContent(Language.Item("htpdoc_quantita"))
            Else
                ' The Italian fallback keeps its accented "à".
                TextHeader2.AddContent("quantità")
            End If

            CellaHeader2 = RowHeader1.AddCell
            CellaHeader2.Background.Brush = Extracolor
            CellaHeader2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaHeader2.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Price column; line values print with five decimals.
            CellaHeader2.Width = New Siberix.Report.RelativeWidth(10)

            CellaHeader2.Paddings.Vertical = 3
            CellaHeader2.Paddings.Horizontal = 3
            CellaHeader2.Alignment.Vertical = ReportConstants.Alignment.Middle

            TextHeader2 = CellaHeader2.AddText
            TextHeader2.Alignment.Horizontal = ReportConstants.Alignment.Center
            TextHeader2.Style = Style
            If Language.ContainsKey("htpdoc_prezzo") Then
                TextHeader2.AddContent(Language.Item("htpdoc_prezzo"))
            Else
                TextHeader2.AddContent("prezzo")
            End If

            CellaHeader2 = RowHeader1.AddCell
            CellaHeader2.Background.Brush = Extracolor
            CellaHeader2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaHeader2.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Discount column; line values list up to three discounts joined with commas.
            CellaHeader2.Width = New Siberix.Report.RelativeWidth(10)

            CellaHeader2.Paddings.Vertical = 3
            CellaHeader2.Paddings.Horizontal = 3
            CellaHeader2.Alignment.Vertical = ReportConstants.Alignment.Middle

            TextHeader2 = CellaHeader2.AddText
            TextHeader2.Alignment.Horizontal = ReportConstants.Alignment.Center
            TextHeader2.Style = Style
            If Language.ContainsKey("htpdoc_sconti") Then
                TextHeader2.AddContent(Language.Item("htpdoc_sconti"))
            Else
                TextHeader2.AddContent("sconti")
            End If

            CellaHeader2 = RowHeader1.AddCell
            CellaHeader2.Background.Brush = Extracolor
            CellaHeader2.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaHeader2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Net amount column, showing each line's amount rounded to 2 decimals.
            CellaHeader2.Width = New Siberix.Report.RelativeWidth(10)

            CellaHeader2.Paddings.Vertical = 3
            CellaHeader2.Paddings.Horizontal = 3
            CellaHeader2.Alignment.Vertical = ReportConstants.Alignment.Middle

            TextHeader2 = CellaHeader2.AddText
            TextHeader2.Alignment.Horizontal = ReportConstants.Alignment.Center
            TextHeader2.Style = Style
            If Language.ContainsKey("htpdoc_importonetto") Then
                TextHeader2.AddContent(Language.Item("htpdoc_importonetto"))
            Else
                TextHeader2.AddContent("importo netto")
            End If

            CellaHeader2 = RowHeader1.AddCell
            CellaHeader2.Background.Brush = Extracolor
            CellaHeader2.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaHeader2.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' VAT code column, 5 wide, the last of the 50/5/10/10/10/10/5 split.
            CellaHeader2.Width = New Siberix.Report.RelativeWidth(5)

            CellaHeader2.Paddings.Vertical = 3
            CellaHeader2.Paddings.Horizontal = 3
            CellaHeader2.Alignment.Vertical = ReportConstants.Alignment.Middle

            TextHeader2 = CellaHeader2.AddText
            TextHeader2.Alignment.Horizontal = ReportConstants.Alignment.Center
            TextHeader2.Style = Style
            If Language.ContainsKey("htpdoc_iva") Then
                TextHeader2.AddContent(Language.Item("htpdoc_iva"))
            Else
                TextHeader2.AddContent("iva")
            End If

            Header.Repeat = True


        Catch ex As Exception

            ' Errors are logged and swallowed; the lines are still drawn, possibly under an
            ' incomplete caption row.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region

#Region "Dati"

    ''' <summary>
    ''' Adds a bold italic row naming a sales delivery note by number and date, read through a new
    ''' FunzioniDDTVendita built from the login. A header whose Chiave is 0 or less throws before
    ''' any row is added, and the Catch only logs it.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ChiaveDDT As Integer)

        Try

            Dim FunzioniDDT As New PWKernel.FunzioniDDTVendita(Login)
            Dim TestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = Nothing

            TestataDDT = FunzioniDDT.RecuperaTestataDDTVendita(DBData, ChiaveDDT)

            If TestataDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita")
            End If

            ' The font is already created bold italic, so setting Bold afterwards leaves it as it
            ' is.
            Dim StyleBorder As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Bold Or FontStyle.Italic), Brushes.Black)
            StyleBorder.Font.Bold = True

            Dim RowFooter As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellaFooter As Siberix.Report.Table.ICell = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(50)
            CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Top padding 8 against bottom padding 3 puts the extra space above the reference row.
            CellaFooter.Paddings.Top = 8
            CellaFooter.Paddings.Bottom = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

            Dim TextFooter As Siberix.Report.Text.IText = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Left
            TextFooter.Style = StyleBorder
            Dim Testoriferimento As String = ""
            If Language.ContainsKey("htpdoc_riferimentiddt") Then
                Testoriferimento = Language.Item("htpdoc_riferimentiddt")
            Else
                Testoriferimento = "Nostra DDT"
            End If


            ' The label gets ": " and then " " before the number, so two spaces follow the colon:
            ' number 12 with the fallback label gives "Nostra DDT:  12 Del " and then the date.
            Testoriferimento = Testoriferimento + ": "

            Testoriferimento = Testoriferimento & " " & TestataDDT.NumeroDDT & " "

            If Language.ContainsKey("htpdoc_del") Then
                Testoriferimento = Testoriferimento + Language.Item("htpdoc_del")
            Else
                Testoriferimento = Testoriferimento + "Del"
            End If

            ' DataDDT is parsed without an IsDate check. An unparsable value throws, the Catch
            ' logs it, and the row keeps only its first cell, without text.
            Testoriferimento = Testoriferimento & " " + Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            TextFooter.AddContent(Testoriferimento)


            '*** Riga Footer 1 ***
            CellaFooter = RowFooter.AddCell
            ' The other six cells repeat the 5/10/10/10/10/5 split with right borders and no text,
            ' keeping the column rules continuous.
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(5)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Center
            TextFooter.Style = StyleBorder
            TextFooter.AddContent(" ")

            '*** Riga 3 - Importi diversi
            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")

            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")

            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")


            CellaFooter = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")

            CellaFooter = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(5)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")


        Catch ex As Exception

            ' Errors are logged and swallowed, so the caller never sees a failed delivery-note
            ' lookup.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Adds the bold italic reference row above a group of lines that share the same reference. It
    ''' shows the label, the reference text and, when the date is valid, its date.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)


        Try

            Dim StyleBorder As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, FontStyle.Italic), Brushes.Black)
            ' Setting Bold on top of the italic font gives bold italic.
            StyleBorder.Font.Bold = True

            ' The row follows the 50/5/10/10/10/10/5 split of the column header, so the vertical
            ' rules pass through it.
            Dim RowFooter As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellaFooter As Siberix.Report.Table.ICell = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(50)
            CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Top padding 8 against bottom padding 3 sets each group of lines apart from the group
            ' before it.
            CellaFooter.Paddings.Top = 8
            CellaFooter.Paddings.Bottom = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

            Dim TextFooter As Siberix.Report.Text.IText = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Left
            TextFooter.Style = StyleBorder
            Dim Testoriferimento As String = ""


            If Language.ContainsKey("htpdoc_riferimenti") Then
                Testoriferimento = Language.Item("htpdoc_riferimenti")
            Else
                Testoriferimento = "Riferimenti"
            End If


            ' The label is followed by ": " and then the reference text, for example "Riferimenti:
            ' ORD 7".
            Testoriferimento = Testoriferimento + ": "


            ' The label and ": " are printed even when the line has no reference text.
            If If(RigaFattura.Riferimenti, "").Trim <> "" Then
                ' The reference text is followed by one space, and the date part begins with " del
                ' ", so two spaces come before "del".
                Testoriferimento = Testoriferimento & RigaFattura.Riferimenti
                Testoriferimento = Testoriferimento & " "
                ' IsDate guards the ParseExact below, so an empty or invalid reference date just
                ' leaves the date out.
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    ' " del " is fixed Italian here, while the label before it comes from
                    ' Language.
                    Testoriferimento = Testoriferimento & " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                End If
            End If
            TextFooter.AddContent(Testoriferimento)


            '*** Riga Footer 1 ***
            CellaFooter = RowFooter.AddCell
            ' The six value cells stay empty but keep their right borders, so the columns run
            ' through the heading row.
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(5)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Center
            TextFooter.Style = StyleBorder
            TextFooter.AddContent(" ")

            '*** Riga 3 - Importi diversi
            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")

            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")

            CellaFooter = RowFooter.AddCell
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")


            CellaFooter = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")

            CellaFooter = RowFooter.AddCell
            CellaFooter.Width = New Siberix.Report.RelativeWidth(5)
            CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Paddings.Vertical = 3
            CellaFooter.Paddings.Horizontal = 3
            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
            TextFooter = CellaFooter.AddText
            TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
            TextFooter.Style = StyleBorder
            TextFooter.AddContent("")


        Catch ex As Exception

            ' Errors are logged and swallowed, so the line loop goes on and draws the line without
            ' this heading.
            Utility.LogRecord(ex, Login.Utente)

        End Try


    End Sub


    ''' <summary>
    ''' Draws, in this order: the document notes flagged for the header, each line (with its
    ''' reference heading, tariff row and line notes), the document notes flagged for the bottom,
    ''' and one weight total per customs tariff. It also fills ElencoImponibili. An exception stops
    ''' the whole method, so the remaining lines, notes and tariff totals are not drawn. The totals
    ''' footer is still drawn afterwards, from whatever was summed so far.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            ' The product helper is built per call and serves both the customer-reference lookup
            ' and the product master read of each product line.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            ' Clearing happens before any line is read, so totals left by an earlier print,
            ' including one that failed partway, cannot leak into this one.
            HashTariffaPeso.Clear()

            ' RIEPILOGO
            Dim StyleTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            ' These variables are reused for every row this method builds: top notes, lines,
            ' bottom notes and tariff totals.
            Dim RowFooter As Siberix.Report.Table.IRow
            Dim CellaFooter As Siberix.Report.Table.ICell
            Dim TextFooter As Siberix.Report.Text.IText

            ' Only active notes are fetched; the position and the invoice flag are filtered in the
            ' loops below.
            Dim ListaNote As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Raw, FunzioniCommenti.NoteDaRecuperare.Attive)

            ' Declared outside both loops because the bottom-note loop reuses it.
            Dim NotaTestata As FunzioniCommenti.Nota

            ' The note list is scanned twice, here for top notes and after the lines for bottom
            ' notes. A note with any other position, or without the invoice flag, appears in
            ' neither.
            For Each NotaTestata In ListaNote
                ' POSIZIONE must equal "TESTATA" exactly after Trim, so case matters. FATTURA is
                ' lower-cased before the comparison, so "True" also passes. & "" turns a Nothing
                ' field into "".
                If (NotaTestata.CampiCodice.Item("POSIZIONE") & "").trim = "TESTATA" AndAlso (NotaTestata.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                    ' Each top note becomes one row: the text in the 50 cell, then six empty cells
                    ' with right borders matching the column split.
                    RowFooter = Table.AddRow
                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(50)
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Paddings.Horizontal = 3
                    CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

                    TextFooter = CellaFooter.AddText
                    TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Left
                    TextFooter.Style = StyleTesto

                    ' Document notes go in as plain text through AddContent, while line notes use
                    ' AddRichContent.
                    TextFooter.AddContent(NotaTestata.Nota)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(10)


                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(5)
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                End If
            Next


            '*** Riga 1 - NStampa
            Dim RiferimentiDocOrigine As String = ""
            Dim RiferimentiDataDocOrigine As String = ""

            ' Holds the previous line's DataRiferimenti for the heading test; it starts at 0
            ' before the first line.
            Dim ProgressivoDocOrigine As Integer = 0

            ' Lines are drawn in the order this call returns them, and the heading logic depends
            ' on that order: a reference that reappears after a different one gets a second
            ' heading.
            Dim ListaRigheFatturte As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave)

            Dim RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma

            For Each RigaFattura In ListaRigheFatturte

                ' A reference heading goes before every line whose reference text or reference
                ' date differs from the previous line's, so consecutive lines from the same source
                ' document share one heading. The first line is compared with an empty reference
                ' and 0, so it normally gets a heading.
                If RigaFattura.Riferimenti <> RiferimentiDocOrigine OrElse RigaFattura.DataRiferimenti <> ProgressivoDocOrigine Then
                    PDF_Body_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                End If

                ' Both values are updated after every line, whether or not a heading was drawn, so
                ' each line is compared with the one just before it.
                RiferimentiDocOrigine = RigaFattura.Riferimenti
                ProgressivoDocOrigine = RigaFattura.DataRiferimenti


                ' One row per line: code or description, customer code, unit, quantity, price,
                ' discounts, amount and VAT code.
                RowFooter = Table.AddRow

                CellaFooter = RowFooter.AddCell
                ' On line rows the first 50 of the grid splits into 23 for the code or description
                ' and 27 for the customer's own code.
                CellaFooter.Width = New Siberix.Report.RelativeWidth(23)
                ' Left border only; the 27 cell beside it closes the 50 block with its right
                ' border.
                CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' Line cells pad 5 at the top and nothing at the bottom, so consecutive lines sit
                ' close together.
                CellaFooter.Paddings.Top = 5
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Left
                TextFooter.Style = StyleTesto

                ' Product lines show the product code. Comment, other and packing lines show their
                ' description. Attachment lines leave this cell empty.
                Select Case RigaFattura.TipoRiga

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        TextFooter.AddContent(RigaFattura.Prodotto)

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commenti, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Altro, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Imballo

                        TextFooter.AddContent(RigaFattura.DescrizioneProdotto)

                End Select


                '*** Riga 1 - Reference
                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(27)
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Top = 5

                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                TextFooter.Style = StyleTesto

                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto = Nothing

                Dim Testoreference As String

                ' The customer's own product code is looked up by product, line holder and line
                ' date, and is shown only when a reference with Chiave > 0 exists. For other line
                ' types ReferenzaProdotto stays Nothing, and it is passed on as Nothing to the
                ' tariff row.
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then

                    ' The lookup is keyed by the line's own holder and date, so the customer code
                    ' shown depends on those line fields, not on the header's holder.
                    ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, RigaFattura.Prodotto, RigaFattura.CodiceIntestatario, RigaFattura.DataFattura)
                    ' A Chiave of 0 or less means no reference exists, and the cell stays empty.
                    If ReferenzaProdotto.Chiave > 0 Then
                        Testoreference = ""
                        If Language.ContainsKey("htpdoc_vostrocodice") Then
                            Testoreference = Language.Item("htpdoc_vostrocodice")
                        Else
                            Testoreference = "vs. codice"
                        End If

                        ' For example, reference code AB12 with the fallback label prints "vs.
                        ' codice: AB12".
                        Testoreference = Testoreference + ": " + ReferenzaProdotto.CodiceReferenzaProdotto

                        TextFooter.AddContent(Testoreference)
                    End If


                End If

                '*** Riga 1 - UMprov
                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(5)
                CellaFooter.Paddings.Top = 5
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                ' Unit of measure and quantity are shown only for product and attachment lines;
                ' the cells stay empty for other types.
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Allegato Then
                    TextFooter = CellaFooter.AddText
                    TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Center
                    TextFooter.Style = StyleTesto
                    ' The unit prints as stored, centred in its 5-wide cell.
                    TextFooter.AddContent(RigaFattura.UnitaMisura)
                End If

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
                CellaFooter.Paddings.Top = 5
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Allegato Then
                    ' Quantità
                    TextFooter = CellaFooter.AddText
                    TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
                    TextFooter.Style = StyleTesto
                    ' The quantity is printed without decimals.
                    TextFooter.AddContent(RigaFattura.Quantita.ToString("N0"))
                End If


                '*** Riga 1 - prezzo lordo
                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
                CellaFooter.Paddings.Top = 5
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
                TextFooter.Style = StyleTesto
                ' Lines of type Altro show no price, discount, amount or VAT code. Their value
                ' still enters ElencoImponibili below, so they count towards the VAT summary.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Altro Then
                    ' The unit price is printed with five decimals, before discounts.
                    TextFooter.AddContent(RigaFattura.Prezzo.ToString("N5"))
                End If

                '*** Riga 1 - Sconti ***
                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
                CellaFooter.Paddings.Top = 5
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
                TextFooter.Style = StyleTesto
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Altro Then

                    ' Non-zero discounts are joined with commas, each with the culture's default
                    ' decimals. Discounts of 10 and 5 give "10.00%,5.00%" with a dot as decimal
                    ' separator and "10,00%,5,00%" with a comma.
                    Dim NumeroSconti As String = ""

                    If RigaFattura.Sconto1 <> 0 Then
                        ' Each discount after the first is prefixed with a comma whatever came
                        ' before, so a zero first discount with a second of 5 prints ",5.00%" in a
                        ' culture with a dot separator.
                        NumeroSconti += RigaFattura.Sconto1.ToString("N") + "%"
                    End If

                    If RigaFattura.Sconto2 <> 0 Then
                        NumeroSconti += "," + RigaFattura.Sconto2.ToString("N") + "%"
                    End If

                    If RigaFattura.Sconto3 <> 0 Then
                        NumeroSconti += "," + RigaFattura.Sconto3.ToString("N") + "%"
                    End If

                    ' With all three discounts zero the string stays empty and the cell is blank.
                    TextFooter.AddContent(NumeroSconti)

                End If


                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Top = 5
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
                TextFooter.Style = StyleTesto
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Altro Then

                    ' For comment and packing lines the discounted price is the line amount
                    ' itself; every other shown type multiplies it by the quantity. Both are
                    ' rounded to 2 decimals, half to even, the same way as the taxable sum below.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commenti OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Imballo Then
                        ' CalcolaPrezzoScontatoRigaFatturaProforma takes the line's key and
                        ' DBData. It is called again below for the taxable sum, so the shown
                        ' amount and the summed amount come from separate calls, rounded the same
                        ' way.
                        TextFooter.AddContent(Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2).ToString("N"))
                    Else
                        ' For example, a discounted price of 2.345 and quantity 10 give 23.45; a
                        ' price of 0.1234 and quantity 3 give 0.3702, which prints as 0.37.
                        TextFooter.AddContent(Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita, 2).ToString("N"))
                    End If
                End If

                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(5)
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Top = 5
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Center
                TextFooter.Style = StyleTesto
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Altro Then
                    ' The VAT code prints as stored; it is also the key under which the line's
                    ' amount is summed below.
                    TextFooter.AddContent(RigaFattura.CodiceIva)
                End If

                ' Running taxable amount per VAT code, kept in ElencoImponibili. Each line is
                ' rounded to 2 decimals with Math.Round's default (half to even) before it is
                ' added, so the summary adds up rounded line amounts: 2.345 becomes 2.34 and 2.355
                ' becomes 2.36. Product and attachment lines count discounted price × quantity.
                ' Every other type, including Altro, counts the discounted price once. Lines with
                ' an empty VAT code are summed under a blank key, which the VAT summary skips.
                If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then

                    ' The Hashtable returns an Object; assigning it to a Decimal converts the
                    ' stored value back.
                    Dim ImponibileParziale As Decimal = ElencoImponibili.Item(RigaFattura.CodiceIva)

                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Allegato Then
                        ImponibileParziale += Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita, 2)
                    Else
                        ImponibileParziale += Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2)
                    End If
                    ' The running total is written back under the same key, since the Hashtable
                    ' holds its own copy of the value, not a link to this local variable.
                    ElencoImponibili.Item(RigaFattura.CodiceIva) = ImponibileParziale

                Else


                    Dim ImponibileParziale As Decimal = 0

                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Allegato Then
                        ImponibileParziale = Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita, 2)
                    Else
                        ImponibileParziale = Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2)
                    End If

                    ' The first line with a given VAT code starts that code's total. For example,
                    ' two product lines at code 22 with amounts 10.00 and 5.50 leave 15.50 under
                    ' key 22.
                    ElencoImponibili.Add(RigaFattura.CodiceIva, ImponibileParziale)
                End If


                ' Only product lines reach the tariff step; other types skip it entirely.
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' Only product lines read the product master. An empty code throws, and the
                    ' Catch of this method passes it on, so the print fails.
                    Dim ProdottoFattura As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, RigaFattura.Prodotto, False, False)
                    ' An empty or missing code on the master record means the product was not
                    ' found.
                    If If(ProdottoFattura.Codice, "").Trim = "" Then
                        Throw New Exception("er_Prodotto")
                    End If

                    ' This must run inside the loop: it adds the line's weight to HashTariffaPeso,
                    ' which is read after the bottom notes.
                    PDF_Body_RigheDoc_Dati_TariffaDogonale(Table, RigaFattura, Intestatario, ProdottoFattura, ReferenzaProdotto)

                End If

                ' Line notes are drawn after the tariff row, so the tariff row sits directly under
                ' its line.
                PDF_Body_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)

            Next


            ' True until the first bottom note is drawn, then False for the rest.
            Dim primonota As Boolean = True

            For Each NotaTestata In ListaNote
                ' This uses the same filter as the header notes, but with POSIZIONE "FONDO".
                If (NotaTestata.CampiCodice.Item("POSIZIONE") & "").trim = "FONDO" AndAlso (NotaTestata.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                    ' Bottom-note rows use the same 50/5/10/10/10/10/5 split as the lines.
                    RowFooter = Table.AddRow
                    ' KeepSolid keeps each row from being split across a page break.
                    RowFooter.KeepSolid = True

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(50)
                    CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ' Only the first bottom note gets 50 of top padding, which sets the block
                    ' apart from the last line.
                    If primonota Then
                        CellaFooter.Paddings.Top = 50
                        CellaFooter.Paddings.Bottom = 3
                        primonota = False
                    Else
                        CellaFooter.Paddings.Vertical = 3
                    End If

                    CellaFooter.Paddings.Horizontal = 3
                    CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

                    TextFooter = CellaFooter.AddText
                    TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Left
                    TextFooter.Style = StyleTesto

                    ' Plain text, like the top notes.
                    TextFooter.AddContent(NotaTestata.Nota)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(10)


                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                    CellaFooter = RowFooter.AddCell
                    CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellaFooter.Paddings.Vertical = 3
                    CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

                End If
            Next


            ' True until the first tariff total row has been drawn.
            Dim primariga As Boolean=true
            ' Hashtable enumeration order is unspecified, so these rows do not follow the order in
            ' which the tariffs first appeared on the lines. The table is filled by
            ' PDF_Body_RigheDoc_Dati_TariffaDogonale inside the line loop above, so this block
            ' must come after that loop. HashTariffaPeso is cleared at the start of this method,
            ' so when the same instance prints again, the totals hold only this print's weights.
            For Each TariffaPeso As DictionaryEntry In HashTariffaPeso

                RowFooter = Table.AddRow
                ' Each tariff total row is kept whole on one page, like the bottom notes.
                RowFooter.KeepSolid = True

                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(50)
                CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Vertical = 3
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Left
                TextFooter.Style = StyleTesto
                Dim rigatariffa As String = ""

                ' Three blank lines go before the first tariff total only, separating the block
                ' from the notes above.
                If primariga Then
                    primariga = False
                    rigatariffa += Environment.NewLine + Environment.NewLine + Environment.NewLine
                End If
                If Language.ContainsKey("htpdoc_tariffa") Then
                    rigatariffa += Language.Item("htpdoc_tariffa")
                Else
                    rigatariffa += "Tariffa"
                End If
                ' The tariff code sits between two spaces, so an empty code leaves "Tariffa" and
                ' the total label separated by two spaces.
                rigatariffa += " " & TariffaPeso.Key & " "
                If Language.ContainsKey("htpdoc_totalepeso") Then
                    rigatariffa += Language.Item("htpdoc_totalepeso")
                Else
                    rigatariffa += "Totale peso"
                End If
                ' Two lines with tariff T and weights 12.5 and 7.25 print "Tariffa T Totale peso:
                ' 19.75 Kgs" with the default labels.
                rigatariffa += ": " & Decimal.Parse(TariffaPeso.Value).ToString("N2") & " Kgs"

                ' The whole text, with the leading blank lines on the first row, goes into the 50
                ' cell as one plain content.
                TextFooter.AddContent(rigatariffa)


                ' The six following cells are empty with right borders, as in the note rows.
                CellaFooter = RowFooter.AddCell
                CellaFooter.Paddings.Vertical = 3

                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Paddings.Vertical = 3

                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Paddings.Vertical = 3

                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)


                CellaFooter = RowFooter.AddCell
                CellaFooter.Paddings.Vertical = 3

                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Vertical = 3
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Vertical = 3
                CellaFooter.Width = New Siberix.Report.RelativeWidth(5)


            Next


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' The rethrow reaches PDF_Body through PDF_Body_RigheDoc, so the totals footer is not
            ' drawn for this print and GeneraStampa returns an empty string.
            Throw

        End Try

    End Sub


    ''' <summary>
    ''' Adds one italic row for each line note whose RIPORTASUFATTURA equals "true" exactly after
    ''' Trim. Case matters here, unlike the lower-cased FATTURA flag of document notes. The note
    ''' goes in through AddRichContent, so it may carry markup.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Dim StyleTesto As Siberix.Report.Text.Style
        Try

            ' Seven-point italic sets line notes apart from the 8-point text of the lines.
            StyleTesto = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, FontStyle.Italic), Brushes.Black)

            ' *** Cella 1 - Descrizione ***
            For Each nota As FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' A missing field becomes "" through & "" and is skipped like any other value that
                ' is not "true".
                If (nota.CampiCodice.Item("RIPORTASUFATTURA") & "").Trim <> "true" Then
                    Continue For
                End If

                Dim RowFooter As Siberix.Report.Table.IRow
                Dim CellaFooter As Siberix.Report.Table.ICell
                Dim TextFooter As Siberix.Report.Text.IText

                RowFooter = Table.AddRow
                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(50)
                CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' Right padding 3 as on other rows, with the wider left padding set below.
                CellaFooter.Paddings.Right = 3
                ' A left padding of 8 indents the note under its line.
                CellaFooter.Paddings.Left = 8

                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Left
                TextFooter.Style = StyleTesto

                TextFooter.AddRichContent(nota.Nota)

                ' Six empty cells follow with right borders, matching the 5/10/10/10/10/5 columns.
                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)


                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

            Next

        Catch ex As Exception

            ' Errors are logged and swallowed, so the loop in PDF_Body_RigheDoc_Dati moves on to
            ' the next line.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub


    Private Sub PDF_Body_RigheDoc_Dati_Imballi(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)

        Try

            Dim StyleTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try


    End Sub


    ''' <summary>
    ''' Adds a "customs tariff" row under a product line and adds the line's Peso to HashTariffaPeso
    ''' under its tariff code. The row is skipped only for nation 82. Nation 0, which gets the
    ''' Italian dictionary in GeneraStampa, still gets these rows and the tariff totals.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_TariffaDogonale(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, ByVal Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto)

        ' Created before the Try; the same 8-point style as the line text.
        Dim StyleTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

        Try

            ' salta RigaDescrizione nel caso che la nazione sia Italia
            If Intestatario.Nazione = 82 Then
                ' Leaving here also skips the weight sum, so for nation 82 HashTariffaPeso stays
                ' empty and no tariff total rows print.
                Exit Sub
            End If

            ' Only product lines get a tariff row or add weight; the caller already limits the
            ' call to them.
            If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then

                Dim RowFooter As Siberix.Report.Table.IRow
                Dim CellaFooter As Siberix.Report.Table.ICell
                Dim TextFooter As Siberix.Report.Text.IText

                RowFooter = Table.AddRow
                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(50)
                CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Right = 3
                ' Left padding 10 indents the tariff text a little more than line notes, which use
                ' 8.
                CellaFooter.Paddings.Left = 10

                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle

                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Left
                TextFooter.Style = StyleTesto

                ' This text is fixed English, not taken from Language; these rows only appear when
                ' the nation is not 82.
                TextFooter.AddContent("customs tariff: " + RigaFattura.TariffaDoganale)

                ' Keys are the raw TariffaDoganale strings, compared as exact strings, so codes
                ' that differ only in case or spacing are totalled separately. An empty tariff
                ' code forms a group of its own.
                If HashTariffaPeso.ContainsKey(RigaFattura.TariffaDoganale) Then
                    ' The stored Decimal is turned into text and back with Decimal.Parse, both in
                    ' the current culture, before the line's Peso is added.
                    Dim pesoparz As Decimal = Decimal.Parse(HashTariffaPeso.Item(RigaFattura.TariffaDoganale))
                    ' For example, a stored 12.5 and a line Peso of 7.25 leave 19.75 under that
                    ' tariff.
                    pesoparz += RigaFattura.Peso
                    HashTariffaPeso.Item(RigaFattura.TariffaDoganale) = pesoparz
                Else
                    ' The first line with a tariff starts its total at that line's Peso.
                    HashTariffaPeso.Add(RigaFattura.TariffaDoganale, RigaFattura.Peso)
                End If


                ' The six empty cells keep the right borders of the value columns under the tariff
                ' text.
                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)


                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)

                CellaFooter = RowFooter.AddCell
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Width = New Siberix.Report.RelativeWidth(5)

            End If

        Catch ex As Exception

            ' Errors are logged and swallowed, so the line loop continues; a failure before the
            ' weight is stored leaves that line's weight out of the totals.
            Utility.LogRecord(ex, Login.Utente)

        End Try


    End Sub


#End Region


#Region "Divider"


    ''' <summary>
    ''' Sets the lines table's divider: a cell with a top rule and a centred continuation notice,
    ''' shown where the table breaks across pages.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)
        Dim StyleDivider As Siberix.Report.Text.Style
        Dim Divider As Siberix.Report.Table.IDivider

        Try

            StyleDivider = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)

            ' ultima soglia spezzata
            Divider = TablePrincipale.Divider
            Divider.Inner = True
            ' The divider gets one cell holding a nested table, so the rule and the notice can
            ' span the divider's width.
            Dim Cella As Siberix.Report.Table.ICell = Divider.AddCell

            Dim TabellaRiga As Siberix.Report.Table.ITable
            TabellaRiga = Cella.AddTable
            ' Zero spacing and padding place the rule at the top edge of the divider cell.
            TabellaRiga.Spacings.All = 0
            TabellaRiga.Paddings.All = 0

            Dim Row As Siberix.Report.Table.IRow = TabellaRiga.AddRow

            Dim CellRowSuccessivo As Siberix.Report.Table.ICell = Row.AddCell
            ' The top border of this cell is the rule drawn where the table is split.
            CellRowSuccessivo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRowSuccessivo.Alignment.Vertical = ReportConstants.Alignment.Middle


            Dim TextRowSuccessivo As Siberix.Report.Text.IText = CellRowSuccessivo.AddText
            TextRowSuccessivo.Style = StyleDivider
            TextRowSuccessivo.Alignment = Siberix.Report.TextAlignment.Center

            ' This text is fixed Italian, so English invoices show it too.
            TextRowSuccessivo.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch ex As Exception

            ' A failure here is only logged; the lines and totals are still drawn.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region


#Region "Footers"

    ''' <summary>
    ''' Draws the totals row through PDF_Body_Footer_TotaleFattura, which logs its own exceptions.
    ''' </summary>
    Private Sub PDF_Body_Footer(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            Dim StyleTitolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim StyleTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Brushes.Black)

            '*** Totale Fattura ***
            PDF_Body_Footer_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception

            ' PDF_Body_Footer_TotaleFattura catches its own errors, so this Catch covers only the
            ' style creation above.
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub


    ''' <summary>
    ''' Draws one fixed-height row: VAT summary (33), due dates (42), label (10) and amount (15),
    ''' totalling 100. ImportoIva is computed in the summary and then used by the computed due dates
    ''' and by the total, so the summary must come first.
    ''' </summary>
    Private Sub PDF_Body_Footer_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        Try

            ' StyleTitolo (9 bold) is the total label, StyleTesto (8) the total amount and the
            ' exemption note, StyleTesto4 (4) the captions of the summary and due dates, and
            ' StyleTesto6 (6) their values.
            Dim StyleTitolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, FontStyle.Bold), Brushes.Black)
            Dim StyleTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Brushes.Black)
            Dim StyleTesto4 As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Brushes.Black)
            Dim StyleTesto6 As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Brushes.Black)


            ' Table is TablePadre, so this row comes after the lines table row and outside its
            ' frame; the spacer row above closes that frame.
            Dim RowFooter As Siberix.Report.Table.IRow = Table.AddRow
            ' The row height is fixed at 50, and the summary and due-date cells align their
            ' content to the bottom.
            RowFooter.Height = New Siberix.Report.FixedHeight(50)

            Dim CellaFooter As Siberix.Report.Table.ICell = RowFooter.AddCell
            Dim TextFooter As Siberix.Report.Text.IText
            ' The summary cell takes 33 of the row and carries left, top and bottom borders.
            CellaFooter.Width = New Siberix.Report.RelativeWidth(33)
            CellaFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            CellaFooter.Paddings.Vertical = 1
            CellaFooter.Paddings.Horizontal = 1

            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Bottom

            Dim TabellaSinistra As Siberix.Report.Table.ITable
            ' A nested table in the summary cell: one caption row, one row per listed VAT code,
            ' then the exemption note if there is one.
            TabellaSinistra = CellaFooter.AddTable

            Dim RigaRiep As Siberix.Report.Table.IRow = TabellaSinistra.AddRow

            Dim CellaRiep As Siberix.Report.Table.ICell = RigaRiep.AddCell
            Dim TestoRiep As Siberix.Report.Text.IText

            CellaRiep.Paddings.Vertical = 1
            CellaRiep.Paddings.Horizontal = 1
            ' The summary columns split 50/25/25: code and description, taxable amount, tax.
            CellaRiep.Width = New Siberix.Report.RelativeWidth(50)
            TestoRiep = CellaRiep.AddText
            TestoRiep.Style = StyleTesto4
            If Language.ContainsKey("htpdoc_iva") Then
                TestoRiep.AddContent(Language.Item("htpdoc_iva"))
            Else
                TestoRiep.AddContent("iva")
            End If


            CellaRiep = RigaRiep.AddCell
            CellaRiep.Paddings.Vertical = 1
            CellaRiep.Paddings.Horizontal = 1
            CellaRiep.Width = New Siberix.Report.RelativeWidth(25)
            TestoRiep = CellaRiep.AddText
            TestoRiep.Alignment.Horizontal = ReportConstants.Alignment.Left
            TestoRiep.Style = StyleTesto4
            If Language.ContainsKey("htpdoc_imponibile") Then
                TestoRiep.AddContent(Language.Item("htpdoc_imponibile"))
            Else
                TestoRiep.AddContent("imponibile")
            End If


            CellaRiep = RigaRiep.AddCell
            CellaRiep.Paddings.Vertical = 1
            CellaRiep.Paddings.Horizontal = 1
            CellaRiep.Width = New Siberix.Report.RelativeWidth(25)
            TestoRiep = CellaRiep.AddText
            TestoRiep.Alignment.Horizontal = ReportConstants.Alignment.Right
            TestoRiep.Style = StyleTesto4
            If Language.ContainsKey("htpdoc_imposta") Then
                TestoRiep.AddContent(Language.Item("htpdoc_imposta"))
            Else
                TestoRiep.AddContent("imposta")
            End If

            ' Sum of the VAT of every listed code; codes skipped below add nothing.
            Dim ImportoIva As Decimal = 0



            If ElencoImponibili IsNot Nothing Then

                ' Hashtable enumeration order is unspecified, so the VAT codes need not appear in
                ' the order they were met on the lines.
                For Each elemento As DictionaryEntry In ElencoImponibili

                    ' Lines with no VAT code were summed under a blank key. That amount is neither
                    ' listed nor taxed here, so it adds nothing to ImportoIva.
                    If (elemento.Key.ToString & "").Trim = "" Then
                        Continue For
                    End If
                    ' One summary row per VAT code that is not blank.
                    RigaRiep = TabellaSinistra.AddRow


                    CellaRiep = RigaRiep.AddCell
                    CellaRiep.Paddings.Vertical = 1
                    CellaRiep.Paddings.Horizontal = 1
                    CellaRiep.Width = New Siberix.Report.RelativeWidth(50)
                    TestoRiep = CellaRiep.AddText
                    TestoRiep.Alignment.Horizontal = ReportConstants.Alignment.Left
                    TestoRiep.Style = StyleTesto6
                    ' When DESCRIZIONEAGGIUNTIVA exists, the cell becomes rich text with a <br>
                    ' between it and DESCRIZIONE. Otherwise it is plain "code - description".
                    Dim Descrizione As String = CStr(Utility.GetCodeValue(DBData, "an_assogiva", elemento.Key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True)) & ""
                    If If(Descrizione, "").Trim <> "" Then
                        ' For example, code 22 with an additional description prints "22 - ", that
                        ' description and then, on a new line, the standard description.
                        TestoRiep.AddRichContent(elemento.Key.ToString + " - " + Descrizione + "<br>" + CStr(Utility.GetCodeValue(DBData, "an_assogiva", elemento.Key, "CODICE", "DESCRIZIONE", True)).ToString)
                    Else
                        TestoRiep.AddContent(elemento.Key.ToString + " - " + CStr(Utility.GetCodeValue(DBData, "an_assogiva", elemento.Key, "CODICE", "DESCRIZIONE", True)).ToString)
                    End If

                    ' The Hashtable value is an Object holding the Decimal sum; it converts back
                    ' here.
                    Dim Imponibile As Decimal = elemento.Value

                    ' calcola anche imposta aggiuntiva
                    Dim Aliquota As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", elemento.Key, "CODICE", "ALIQUOTA", True).ToString)
                    ' VAT per code rounds half away from zero, unlike the half-to-even rounding of
                    ' the line amounts. For example, 26.85 at rate 10 gives 2.685, which becomes
                    ' 2.69; half to even would give 2.68. The rounding happens once per code, on
                    ' the summed taxable amount, not per line.
                    Dim ImportoIvaparziale As Decimal = Math.Round(Imponibile / 100 * Aliquota, 2, MidpointRounding.AwayFromZero)
                    ImportoIva += ImportoIvaparziale


                    CellaRiep = RigaRiep.AddCell
                    CellaRiep.Paddings.Vertical = 1
                    CellaRiep.Paddings.Horizontal = 1
                    CellaRiep.Width = New Siberix.Report.RelativeWidth(25)
                    TestoRiep = CellaRiep.AddText
                    TestoRiep.Alignment.Horizontal = ReportConstants.Alignment.Right
                    TestoRiep.Style = StyleTesto6
                    ' The taxable amount and the tax print with the culture's default decimals,
                    ' right-aligned.
                    TestoRiep.AddContent((Imponibile).ToString("N"))

                    CellaRiep = RigaRiep.AddCell
                    CellaRiep.Paddings.Vertical = 1
                    CellaRiep.Paddings.Horizontal = 1
                    CellaRiep.Width = New Siberix.Report.RelativeWidth(25)
                    TestoRiep = CellaRiep.AddText
                    TestoRiep.Alignment.Horizontal = ReportConstants.Alignment.Right
                    TestoRiep.Style = StyleTesto6
                    TestoRiep.AddContent((ImportoIvaparziale).ToString("N"))

                Next


            End If

            ' inserimento nota collegata alla esenzione

            Dim RigaDichiarazione As PWKernel.FunzioniElementi.DichiarazioneEsenzione = Nothing


            ' A declaration is fetched only when EsenzioneIVA is positive, and its Nota is printed
            ' only when the fetched record has Codice > 0.
            If TestataFattura.EsenzioneIVA > 0 Then
                ' The declaration is read from DBData by the exemption key stored on the header.
                RigaDichiarazione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIVA)
            ElseIf TestataFattura.EsenzioneIVA = -1 Then

            End If
            If RigaDichiarazione.Codice > 0 Then
                RigaRiep = TabellaSinistra.AddRow
                CellaRiep = RigaRiep.AddCell
                CellaRiep.Paddings.Vertical = 1
                CellaRiep.Paddings.Horizontal = 1
                CellaRiep.Width = New Siberix.Report.RelativeWidth(100)
                TestoRiep = CellaRiep.AddText
                TestoRiep.Alignment.Horizontal = ReportConstants.Alignment.Left
                TestoRiep.Style = StyleTesto
                ' The note is plain text in a 100-wide row below the VAT rows of the same summary
                ' table.
                TestoRiep.AddContent(RigaDichiarazione.Nota)

            End If

            CellaFooter = RowFooter.AddCell
            ' The due-date cell, 42 wide, with left, top and bottom borders; the total cells that
            ' follow add the right border.
            CellaFooter.Width = New Siberix.Report.RelativeWidth(42)
            CellaFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)


            CellaFooter.Paddings.Vertical = 1
            CellaFooter.Paddings.Horizontal = 1

            CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Bottom

            Dim TabellaCentrale As Siberix.Report.Table.ITable
            ' A nested table like the summary: one caption row, then up to three rows of due
            ' dates.
            TabellaCentrale = CellaFooter.AddTable

            Dim RowScadenze As Siberix.Report.Table.IRow = TabellaCentrale.AddRow

            Dim CellaScadenze As Siberix.Report.Table.ICell = RowScadenze.AddCell
            Dim TestoScadenze As Siberix.Report.Text.IText

            CellaScadenze.Paddings.Vertical = 1
            CellaScadenze.Paddings.Horizontal = 1
            CellaScadenze.Width = New Siberix.Report.RelativeWidth(100)
            TestoScadenze = CellaScadenze.AddText
            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
            TestoScadenze.Style = StyleTesto4
            If Language.ContainsKey("htpdoc_scadenze") Then
                TestoScadenze.AddContent(Language.Item("htpdoc_scadenze"))
            Else
                TestoScadenze.AddContent("scadenze")
            End If


            ' Used only by the computed-schedule branch below.
            Dim FunzioniModalitaPagamento As New PWKernel.FunzioniModalitaPagamento(Login)


            ' This value is passed only to CalcoloScadenze.
            Dim NumElementi As Integer = 1

            ' Without a positive invoice key nothing is read or computed here, and the due-date
            ' cell shows only its caption.
            If TestataFattura.Chiave > 0 Then
                ' Advances recorded against the invoice. SUM returns NULL when there are none, and
                ' the check below turns that into 0. They are subtracted only in the
                ' computed-schedule branch.
                Dim sqlQuery As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
                ' The query runs on DBData, the same connection used for all other data of this
                ' print.
                Dim myCommand As Odbc.OdbcCommand = New Odbc.OdbcCommand(sqlQuery, DBData)
                ' ODBC binds "?" by position, so the parameter name has no effect.
                myCommand.Parameters.AddWithValue("CHIAVEFATTURA", CStr(TestataFattura.Chiave))
                Dim risultato As Object = myCommand.ExecuteScalar()
                Dim accontospese As Decimal = 0
                If risultato IsNot DBNull.Value Then
                    ' For example, advances of 100 and 50 give 150, which the computed branch
                    ' subtracts from Totale before passing it on.
                    accontospese = CDec(risultato)
                End If




                Dim myFunzioniScadenziari As New PWKernel.FunzioniScadenziari(Login)

                ' Due dates of the active schedule for this invoice, used only when the pro-forma
                ' has no schedule of its own.
                Dim ListaScadenze As ArrayList = myFunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Attivo)

                ' Both stored schedules are read before the choice below, even though at most one
                ' of them is printed.
                Dim ListaScadenzeFatturazione As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)

                ' Due dates come from the first source that has any: the pro-forma's own schedule,
                ' then the active schedule for the invoice, then dates computed from the payment
                ' method. At most nine are printed, in three rows of three filled by column. Row 1
                ' shows items 0, 3 and 6, row 2 shows items 1, 4 and 7, and row 3 shows items 2, 5
                ' and 8. A cell with no item gets a single space, so every printed row keeps three
                ' cells.
                If ListaScadenzeFatturazione IsNot Nothing AndAlso ListaScadenzeFatturazione.Count > 0 Then

                    If ListaScadenzeFatturazione.Count >= 1 Then
                        RowScadenze = TabellaCentrale.AddRow

                        CellaScadenze = RowScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        ' Cells of the first row are 34 wide and those of the later rows 33.
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                        TestoScadenze = CellaScadenze.AddText
                        TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                        TestoScadenze.Style = StyleTesto6
                        Dim scadenza As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = CType(ListaScadenzeFatturazione.Item(0), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                        ' A negative amount is printed as its absolute value, so the sign never
                        ' shows; the stored schedules below follow the same rule.
                        If scadenza.Importo < 0 Then
                            ' DataScadenza is parsed without an IsDate check. A missing or
                            ' unparsable value throws, and the Catch of this method ends the row
                            ' there, before the total is drawn.
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                        Else
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                        End If


                        ' Index 3 fills the second column of row 1 when there are at least 4
                        ' entries. With 5 entries, row 1 shows 0, 3 and a blank; row 2 shows 1, 4
                        ' and a blank; row 3 shows 2 and two blanks.
                        If ListaScadenzeFatturazione.Count >= 4 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenzeFatturazione.Item(3), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            ' The blank cell keeps three cells in the row even when the list is
                            ' short.
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                        If ListaScadenzeFatturazione.Count >= 7 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenzeFatturazione.Item(6), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If scadenza.Importo < 0 Then

                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                    End If

                    ' Row 2 appears only with at least 2 entries, so a single due date gives the
                    ' caption plus one row.
                    If ListaScadenzeFatturazione.Count >= 2 Then

                        RowScadenze = TabellaCentrale.AddRow

                        CellaScadenze = RowScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                        TestoScadenze = CellaScadenze.AddText
                        TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                        TestoScadenze.Style = StyleTesto6

                        Dim scadenza As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = CType(ListaScadenzeFatturazione.Item(1), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)

                        If scadenza.Importo < 0 Then
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                        Else
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                        End If

                        If ListaScadenzeFatturazione.Count >= 5 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenzeFatturazione.Item(4), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                        If ListaScadenzeFatturazione.Count >= 8 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenzeFatturazione.Item(7), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                    End If

                    ' Row 3 appears only with at least 3 entries.
                    If ListaScadenzeFatturazione.Count >= 3 Then

                        RowScadenze = TabellaCentrale.AddRow

                        CellaScadenze = RowScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                        TestoScadenze = CellaScadenze.AddText
                        TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                        TestoScadenze.Style = StyleTesto6
                        Dim scadenza As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = CType(ListaScadenzeFatturazione.Item(2), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                        If scadenza.Importo < 0 Then
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                        Else
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                        End If

                        If ListaScadenzeFatturazione.Count >= 6 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenzeFatturazione.Item(5), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                        ' Index 8 is the ninth and last entry printed; entries from index 9 on are
                        ' not shown.
                        If ListaScadenzeFatturazione.Count >= 9 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenzeFatturazione.Item(8), PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                    End If

                ElseIf ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count > 0 Then

                    ' Entries of the invoice's active schedule are
                    ' PWKernel.FunzioniScadenziari.Scadenza values, but they print in the same
                    ' date-and-amount layout and column order.
                    If ListaScadenze.Count >= 1 Then
                        RowScadenze = TabellaCentrale.AddRow

                        CellaScadenze = RowScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                        TestoScadenze = CellaScadenze.AddText
                        TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                        TestoScadenze.Style = StyleTesto6
                        Dim scadenza As PWKernel.FunzioniScadenziari.Scadenza = CType(ListaScadenze.Item(0), PWKernel.FunzioniScadenziari.Scadenza)
                        If scadenza.Importo < 0 Then
                            ' Negating the amount keeps the printed value positive, as for the
                            ' pro-forma's own schedule.
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                        Else
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                        End If


                        If ListaScadenze.Count >= 4 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenze.Item(3), PWKernel.FunzioniScadenziari.Scadenza)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                        If ListaScadenze.Count >= 7 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenze.Item(6), PWKernel.FunzioniScadenziari.Scadenza)
                            If scadenza.Importo < 0 Then

                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                    End If

                    If ListaScadenze.Count >= 2 Then

                        RowScadenze = TabellaCentrale.AddRow

                        CellaScadenze = RowScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                        TestoScadenze = CellaScadenze.AddText
                        TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                        TestoScadenze.Style = StyleTesto6

                        Dim scadenza As PWKernel.FunzioniScadenziari.Scadenza = CType(ListaScadenze.Item(1), PWKernel.FunzioniScadenziari.Scadenza)

                        If scadenza.Importo < 0 Then
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                        Else
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                        End If

                        If ListaScadenze.Count >= 5 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenze.Item(4), PWKernel.FunzioniScadenziari.Scadenza)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                        If ListaScadenze.Count >= 8 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenze.Item(7), PWKernel.FunzioniScadenziari.Scadenza)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                    End If

                    If ListaScadenze.Count >= 3 Then

                        RowScadenze = TabellaCentrale.AddRow

                        CellaScadenze = RowScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                        TestoScadenze = CellaScadenze.AddText
                        TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                        TestoScadenze.Style = StyleTesto6
                        Dim scadenza As PWKernel.FunzioniScadenziari.Scadenza = CType(ListaScadenze.Item(2), PWKernel.FunzioniScadenziari.Scadenza)
                        If scadenza.Importo < 0 Then
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                        Else
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                        End If

                        If ListaScadenze.Count >= 6 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenze.Item(5), PWKernel.FunzioniScadenziari.Scadenza)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                        If ListaScadenze.Count >= 9 Then
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            scadenza = CType(ListaScadenze.Item(8), PWKernel.FunzioniScadenziari.Scadenza)
                            If scadenza.Importo < 0 Then
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (-scadenza.Importo).ToString("N"))
                            Else
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.Importo).ToString("N"))
                            End If
                        Else
                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            TestoScadenze.AddContent(" ")
                        End If

                    End If

                Else


                    ' This is the last source, used when neither stored schedule has entries.
                    ' Instalments are computed from the invoice date and payment method, on Totale
                    ' minus the advances summed above. ImportoIva is passed too, which is why the
                    ' VAT summary has to be built before this point. Each date prints ValoreRata +
                    ' ValoreIva.
                    ListaScadenze = FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - accontospese, ImportoIva, Intestatario.attributifinanziari, NumElementi)

                    ' ListaScadenze is reused for the computed list; a Nothing or empty result
                    ' leaves only the caption.
                    If ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count > 0 Then

                        If ListaScadenze.Count >= 1 Then
                            RowScadenze = TabellaCentrale.AddRow

                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(ListaScadenze.Item(0), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            ' Computed entries print ValoreRata plus ValoreIva with no sign
                            ' handling: for example, a rate of 500 with VAT of 110 prints the date
                            ' and then "610.00" in a culture with a dot separator.
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))

                            If ListaScadenze.Count >= 4 Then
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                scadenza = CType(ListaScadenze.Item(3), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                TestoScadenze.AddContent(" ")
                            End If

                            If ListaScadenze.Count >= 7 Then
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                scadenza = CType(ListaScadenze.Item(6), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(34)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                TestoScadenze.AddContent(" ")
                            End If

                        End If

                        If ListaScadenze.Count >= 2 Then

                            RowScadenze = TabellaCentrale.AddRow

                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(ListaScadenze.Item(1), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))

                            If ListaScadenze.Count >= 5 Then
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                scadenza = CType(ListaScadenze.Item(4), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                TestoScadenze.AddContent(" ")
                            End If

                            If ListaScadenze.Count >= 8 Then
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                scadenza = CType(ListaScadenze.Item(7), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                TestoScadenze.AddContent(" ")
                            End If

                        End If

                        If ListaScadenze.Count >= 3 Then

                            RowScadenze = TabellaCentrale.AddRow

                            CellaScadenze = RowScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                            TestoScadenze = CellaScadenze.AddText
                            TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                            TestoScadenze.Style = StyleTesto6
                            Dim scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(ListaScadenze.Item(2), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))

                            If ListaScadenze.Count >= 6 Then
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                scadenza = CType(ListaScadenze.Item(5), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                TestoScadenze.AddContent(" ")
                            End If

                            If ListaScadenze.Count >= 9 Then
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                scadenza = CType(ListaScadenze.Item(8), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TestoScadenze.AddContent(Date.ParseExact(scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (scadenza.ValoreRata + scadenza.ValoreIva).ToString("N"))
                            Else
                                CellaScadenze = RowScadenze.AddCell
                                CellaScadenze.Paddings.Vertical = 1
                                CellaScadenze.Paddings.Horizontal = 1
                                CellaScadenze.Width = New Siberix.Report.RelativeWidth(33)
                                TestoScadenze = CellaScadenze.AddText
                                TestoScadenze.Alignment.Horizontal = ReportConstants.Alignment.Left
                                TestoScadenze.Style = StyleTesto6
                                TestoScadenze.AddContent(" ")
                            End If

                        End If

                    End If

                End If

            End If

            ' With no invoice key the row still gets two blank cells of 10 and 15, so the row
            ' always spans 100.
            If TestataFattura.Chiave > 0 Then
                ' The label cell is 10 wide with left, top and bottom borders; the amount cell
                ' adds the right border that closes the row.
                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
                CellaFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Vertical = 3
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
                TextFooter.Style = StyleTitolo

                ' This key is "totale", without the htpdoc_ prefix used by the other labels.
                If Language.ContainsKey("totale") Then
                    TextFooter.AddContent(Language.Item("totale"))
                Else
                    TextFooter.AddContent("totale")
                End If

                ' ": " is added as a second piece of content after the label.
                TextFooter.AddContent(": ")

                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(15)
                CellaFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Vertical = 3
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                ' The amount is centred in its 15-wide cell.
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Center
                TextFooter.Style = StyleTesto
                ' The amount printed is TestataFattura.Totale plus the VAT computed in the
                ' summary. It is not the sum of the line amounts drawn above, and advances are not
                ' subtracted. For example, Totale 1000 with ImportoIva 220 prints the currency
                ' code and then 1,220.00, with separators from the current culture.
                TextFooter.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + ImportoIva).ToString("N2"))

            Else
                ' The blank label cell keeps the borders of the filled one, so the frame looks the
                ' same.
                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(10)
                CellaFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Vertical = 3
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Right
                TextFooter.Style = StyleTitolo
                TextFooter.AddContent(" ")

                CellaFooter = RowFooter.AddCell
                CellaFooter.Width = New Siberix.Report.RelativeWidth(15)
                CellaFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellaFooter.Paddings.Vertical = 3
                CellaFooter.Paddings.Horizontal = 3
                CellaFooter.Alignment.Vertical = ReportConstants.Alignment.Middle
                TextFooter = CellaFooter.AddText
                TextFooter.Alignment.Horizontal = ReportConstants.Alignment.Center
                TextFooter.Style = StyleTesto
                TextFooter.AddContent(" ")

            End If


        Catch ex As Exception

            ' Errors are logged and swallowed, so whatever part of the row was built stays in the
            ' document and the file is still published.
            Utility.LogRecord(ex, Login.Utente)


        End Try

    End Sub

#End Region

#End Region

#End Region


#End Region

End Class
