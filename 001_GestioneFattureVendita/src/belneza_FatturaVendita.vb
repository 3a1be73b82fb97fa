' Builds a PDF for one sales invoice and returns the CryptData result for the written file path,
' or an empty string when the print fails. GeneraStampa opens an ODBC connection, reads the
' invoice header and its holder, and picks the label dictionary from the holder's nation. It then
' hands one report object to PDF, which adds a repeating page header and footer and a body
' container. The body is a main table: a repeating invoice heading, the line table, and a totals
' row. The line builder fills a Hashtable of taxable amounts per VAT code, which the totals
' builder turns into the VAT summary, the tax total, the grand total and the due dates. Language
' must be set before any builder runs, and RigheIncomplete is cleared before the build and read
' after it.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel

Public Class belneza_FatturaVendita
    ''' <summary>
    ''' Session login given by the caller. Its DBAziendaString opens the company database and its
    ''' Utente tags every logged error. It is also passed to each kernel helper created in the
    ''' constructor and inside the builders.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper bound to the same login. The builders use it for dictionaries, folder paths, code
    ''' lookups through GetCodeValue, date checks, error logging and the final CryptData of the file
    ''' path.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Label dictionary that GeneraStampa loads from the holder's nation. Every builder calls
    ''' ContainsKey before indexing and falls back to a hard-coded label, so a missing key changes
    ''' only the wording, never the layout. It is Nothing until GeneraStampa assigns it, so the
    ''' builders must only run after that assignment.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location handed unchanged to GetDictionary when the 'it' or 'en' label set is loaded.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' Invoice helper created once per instance and shared by the builders. It reads the invoice
    ''' header, the invoice lines, the invoice-level notes and the stored due dates, each time
    ''' through the connection a builder passes in.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    ''' <summary>
    ''' Registry helper shared by the builders. It reads holders, customers, addresses, contacts and
    ''' VAT exemption declarations.
    ''' </summary>
    Private FunzioniElementi As PWKernel.FunzioniElementi

    ''' <summary>
    ''' Set to True only by the catch in PDF_Body_DatiDoc_RigheDoc_Dati. GeneraStampa sets it to
    ''' False before each build and turns a True value into a failed print. The reset matters
    ''' because one instance can print several invoices, and a stale True would fail every later
    ''' print.
    ''' </summary>
    Private RigheIncomplete As Boolean

    ''' <summary>
    ''' Stores the login and the dictionary location and builds the two kernel helpers from the same
    ''' login. No connection is opened here; each print opens and closes its own connection in
    ''' GeneraStampa.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Me.Login = LoginValue
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
        Me.IndirizzoDictionary = IndirizzoDictionaryValue

        Me.FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Me.Login)
        Me.FunzioniElementi = New PWKernel.FunzioniElementi(Me.Login)
    End Sub

    ''' <summary>
    ''' Produces the PDF for the invoice whose key is ChiaveFattura. The steps run in a fixed order:
    ''' open the connection, read the header, read the holder, choose the dictionary, build, check
    ''' the line flag, publish, close, then encode the path. Any exception in these steps is logged
    ''' with the user and returns an empty string, the only failure signal the caller receives.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Declared before Try so that Finally can reach the connection even when setting the
        ' connection string or opening it throws.
        Dim DBAzienda As New OdbcConnection

        Try
            DBAzienda.ConnectionString = Me.Login.DBAziendaString
            DBAzienda.Open()

            ' The header is read through the open connection. A header whose Chiave is 0 or
            ' negative counts as not found, and the throw sends control to the Catch before any
            ' report object exists.
            Dim DatiFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = Me.FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBAzienda, ChiaveFattura)
            If DatiFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            ' The holder is read from the invoice's IntestatarioOriginale. Here its nation only
            ' selects the dictionary; the same structure is then passed to the body and totals
            ' builders, and the totals builder uses it to compute due dates.
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, DatiFattura.IntestatarioOriginale)

            ' Nation 0 or 82 loads the 'it' dictionary and any other value loads 'en'. For
            ' example, Nazione 5 gives 'en', while an unset nation of 0 stays on 'it'. The choice
            ' is made once, before any builder reads Language.
            If Intestatario.Nazione <> 0 AndAlso Not Intestatario.Nazione = 82 Then
                Me.Language = Me.Utility.GetDictionary("en", Me.IndirizzoDictionary, "application")
            Else
                Me.Language = Me.Utility.GetDictionary("it", Me.IndirizzoDictionary, "application")
            End If

            ' The name joins the raw NumeroFattura and DataFattura values without formatting.
            ' Invoice number 12, for example, gives FTV_12_, then the stored DataFattura, then
            ' .pdf. Printing the same invoice again produces the same name, so the same path.
            Dim Filename As String = "FTV_" & DatiFattura.NumeroFattura & "_" & DatiFattura.DataFattura & ".pdf"
            ' The folder returned by CreatePath is joined to the name with no separator added, so
            ' it must already end with one. Otherwise the file name would merge into the last
            ' folder name.
            Dim Path As String = Me.Utility.CreatePath(TypePath.Temp, "GENERIC") & Filename

            Dim Report As New Siberix.Report.Report
            ' Every section below catches and logs its own exceptions. A failing part is left
            ' incomplete, but Publish still writes the file, except when building the invoice
            ' lines fails. Only failures in this method (header lookup, lines, Publish,
            ' CryptData) produce the "" result.
            Me.RigheIncomplete = False
            ' PDF and every builder under it catch and log their own exceptions, so this call
            ' returns normally even when parts fail. Only RigheIncomplete tells GeneraStampa that
            ' the line build failed.
            PDF(DBAzienda, Report, DatiFattura, Intestatario)
            ' The throw skips Publish and the explicit Close, and control moves to the Catch.
            ' Finally then closes the connection that is still open.
            If Me.RigheIncomplete Then Throw New Exception("er_RecuperaRigheFatturaVendita")

            ' Publish writes the finished report to Path. It runs only after every builder has
            ' returned and the line check has passed.
            Report.Publish(Path)

            ' Nothing after this point queries the database, so the connection is closed before
            ' the path is encoded. The state check in Finally keeps it from being closed a second
            ' time.
            DBAzienda.Close()

            ' The caller receives the value CryptData returns for the full path, not the raw path.
            GeneraStampa = Me.Utility.CryptData(Path)
        Catch ex As Exception
            ' Errors are logged with the current user name; the caller only sees the empty string.
            Utility.LogRecord(ex, Login.Utente)
            GeneraStampa = ""
        Finally
            ' Runs on success and on failure, and closes the connection only if it is not already
            ' closed. This covers an exception raised between Open and the explicit Close.
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

#Region "PDF Documento"
    ''' <summary>
    ''' Adds one A4 portrait section to the report, with a repeating page header and footer and a
    ''' single container named ContainerDati that receives the whole invoice body. Header and footer
    ''' are attached to the section before the body is built. An exception here is logged, and the
    ''' report keeps whatever had been added up to that point.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection()

            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            PDF_Header(Section)
            PDF_Footer(Section)

            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            PDF_Body(DBData, Container, TestataFattura, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#Region "Header/Footer"
    ''' <summary>
    ''' Builds the page header shown on every page: an optional logo, the company name and office
    ''' addresses in a middle column, and web, mail and phone lines in a right column. Every text is
    ''' placed at absolute coordinates inside a header 60 high. Changing a text's length or line
    ''' count may therefore require new x and y values.
    ''' </summary>
    Private Sub PDF_Header(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim TextStyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TextStyleCorpo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            ' The logo is read from the global resources folder. If the file is missing, the
            ' header is built without it instead of failing.
            Dim Path As String = Utility.CreatePath(TypePath.GlobalResources, "GENERIC") & "logoazienda.png"
            If System.IO.File.Exists(Path) Then
                Dim LogoAzienda As New Siberix.Graphics.Image(Path)

                ' The logo is placed at 30,10 and given a fixed size of 150 by 38 whatever its
                ' source dimensions, so its proportions follow these two numbers.
                Dim Image As Siberix.Report.IImage = Header.AddImage(LogoAzienda, 30, 10)
                Image.Width = New Siberix.Report.FixedWidth(150)
                Image.Height = New Siberix.Report.FixedHeight(38)
            End If

            ' Company name in bold 8-point type at x 245, y 12. The address block below it starts
            ' at y 22 in 7-point type.
            Dim Text As Siberix.Report.Text.IText = Header.AddText(245, 12)
            Text.Style = TextStyleTitolo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("Ditta Esempio S.r.l.")

            Text = Header.AddText(245, 22)
            Text.Style = TextStyleCorpo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim TestoHeader As String = ""
            ' The registered and operating office labels come from the dictionary, with Italian
            ' fallbacks. The addresses, register number and tax number that follow are fixed
            ' strings.
            If Me.Language.ContainsKey("htpdoc_sedelegale") Then
                TestoHeader = TestoHeader & Me.Language("htpdoc_sedelegale")
            Else
                TestoHeader = TestoHeader & "Sede Legale"
            End If
            TestoHeader = TestoHeader & ": " & "Via Esempio, 1 00000 Città (XX)"

            ' Environment.NewLine breaks this block into separate lines inside a single text item,
            ' so all of it shares one style and one position.
            TestoHeader = TestoHeader & System.Environment.NewLine
            If Me.Language.ContainsKey("htpdoc_sedeoperativa") Then
                TestoHeader = TestoHeader & Me.Language("htpdoc_sedeoperativa")
            Else
                TestoHeader = TestoHeader & "Sede Operativa"
            End If
            TestoHeader = TestoHeader & ": " & "Via Campione, 2 00000 Paese (XX) "
            TestoHeader = TestoHeader & System.Environment.NewLine & "R.E.A. XX- 000000"
            TestoHeader = TestoHeader & System.Environment.NewLine & "C.F. / P.IVA 00000000000"
            Text.AddContent(TestoHeader)

            ' Third column at x 460, with its contact lines joined by Environment.NewLine in the
            ' same 7-point style.
            Text = Header.AddText(460, 22)
            Text.Style = TextStyleCorpo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Dim Web As String = ""
            Web = Web & "WebSite: www.azienda.example"
            Web = Web & System.Environment.NewLine & "E-Mail: amministrazione@azienda.example"
            Web = Web & System.Environment.NewLine & "Telefono: +39 000 0000000"
            Web = Web & System.Environment.NewLine & "Skype: azienda.esempio"
            Text.AddContent(Web)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeating footer 20 high with a full-width separator line, and assigns page numbering
    ''' to the section. Errors are logged and leave the section without whatever part failed.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim TextStyleInfoAzienda As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            'Definisco il footer
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 20

            'Numerazione pagine
            Dim TableFooter As Siberix.Report.Table.ITable = Footer.AddTable(10, 0)
            ' A table 575 wide at 10,0 that only has a light gray top border. It draws the rule
            ' above the page numbers.
            TableFooter.Width = New Siberix.Report.FixedWidth(575)
            TableFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' The report library fills the {0} and {1} placeholders of the template when it
            ' numbers the pages. Numbering uses the 8-point style, is offset by 9 vertically, and
            ' has Continue and SkipFirst both off.
            Dim Numerazione As New Siberix.Report.Section.PageNumbering
            Numerazione.Template = "Pagina {0} di {1}"
            Numerazione.Style = TextStyleInfoAzienda
            Numerazione.OffsetY = 9
            Numerazione.Continue = False
            Numerazione.SkipFirst = False

            Section.PageNumbering = Numerazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Body"
    ''' <summary>
    ''' Creates the full-width main table inside the container and fills it in two steps that share
    ''' one Hashtable. PDF_Body_Dati adds the heading and the lines and collects taxable amounts per
    ''' VAT code, then PDF_Body_TabellaFooter reads those sums. The footer must run second because
    ''' it needs the finished sums. If the data step fails, the footer still runs with whatever had
    ''' been collected.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable()
            ' Relative width 100 makes the table span the container. Spacing is 20 at the top,
            ' left and right and 5 at the bottom.
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' Keys are VAT codes and values are Decimal sums of line amounts rounded to two
            ' places. The table starts empty and only the line builder fills it.
            Dim ListaImponibili As New Hashtable
            PDF_Body_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili)

            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row to the main table holding a nested document table, checks the holder, then
    ''' fills the nested table with the heading and the lines. If the holder check fails, the throw
    ''' skips both the heading and the lines. RigheIncomplete stays False in that case, so
    ''' GeneraStampa still publishes the file.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable)
        Try
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow()
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
            Dim TableDocumento As Siberix.Report.Table.ITable = Cell.AddTable()
            ' Zero spacing keeps the nested heading and line tables flush inside this cell.
            TableDocumento.Spacings.All = 0

            'Recupero intestatario
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoLegaleFatturazione)
            ' The holder is read again with the legal billing address mode, this time through the
            ' overload that takes no connection. Joining with "" turns a Nothing Codice into "",
            ' so a Nothing or blank code both count as not found.
            If (Intestatario.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' The heading is built first and goes into the document table's repeating header. The
            ' line table then goes into a normal row of that same table. The two calls are
            ' independent: a failing heading does not stop the lines.
            PDF_Body_Dati_Intestazione(DBData, TableDocumento, TestataFattura, Intestatario)
            PDF_Body_Dati_RigheDoc(DBData, TableDocumento, TestataFattura, ListaImponibili, Intestatario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the repeating header of the document table with the invoice heading. It has three
    ''' parts: a left block with title, number, date, customer code, reason and currency; a right
    ''' block with billing and shipping names, addresses and contacts; and a lower block with tax
    ''' numbers, payment, delivery and shipping modes, goods appearance, packages, weights and bank.
    ''' Any exception, such as an unknown customer or contact, stops the heading where it is. The
    ''' caller still builds the lines.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TextStyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TextStyleCliente As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TextstyleIntestazioniGrige As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TextstyleContenuto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim TextstyleIntestazioniGrigie2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True

            Dim CellIntestazione As Siberix.Report.Table.ICell = Header.AddCell()

            ' The customer printed in the heading is ClienteFatturazione, not the holder. A blank
            ' or missing Codice stops the heading through the throw.
            Dim Cliente As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoLegaleFatturazione)
            If (Cliente.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            Dim ClienteSpedizione As PWKernel.FunzioniElementi.AnagraficaElementi
            ClienteSpedizione = Nothing
            ' The shipping customer is looked up only when RifClieSped contains no comma. For
            ' example, "C1" splits into one part and "C1,C2" into two. An empty string also gives
            ' one part, so it is looked up as well. When a lookup returns no Codice, the billing
            ' customer is used instead. With several references, ClienteSpedizione stays Nothing,
            ' and later code only uses it inside the same one-part test.
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then
                ClienteSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoLegaleFatturazione)
                If (ClienteSpedizione.Codice & "").Trim = "" Then ClienteSpedizione = Cliente
            End If

            'Cerco se è nota di credito oppure no
            Dim NotaCredito As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE") & ""

            ' The heading table has one row, RowIntestazione, with a left cell 40 wide and a right
            ' cell 60 wide. A third table, added to CellIntestazione further down, sits below that
            ' row.
            Dim Table As Siberix.Report.Table.ITable = CellIntestazione.AddTable()
            Table.Spacings.Top = 10
            Dim RowIntestazione As Siberix.Report.Table.IRow = Table.AddRow()
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            'Header
            Cell = RowIntestazione.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextStyleTitolo
            Testo.Paddings.Vertical = 3
            ' NotaCredito holds the TIPOCAUSALE of the invoice's reason code, joined with "" so a
            ' missing value reads as empty. 'N' prints the credit-note title. Any other value lets
            ' PreFattura choose between the pre-invoice and invoice titles.
            If NotaCredito = "N" Then
                If Me.Language.ContainsKey("report_notaaccredito") Then
                    Testo.AddContent(Me.Language("report_notaaccredito"))
                Else
                    Testo.AddContent("CREDIT NOTE")
                End If
            Else
                If TestataFattura.PreFattura Then
                    If Me.Language.ContainsKey("report_prefatturavendita") Then
                        Testo.AddContent(Me.Language("report_prefatturavendita"))
                    Else
                        Testo.AddContent("PREINVOICE")
                    End If
                Else
                    If Me.Language.ContainsKey("report_fatturavendita") Then
                        Testo.AddContent(Me.Language("report_fatturavendita"))
                    Else
                        Testo.AddContent("INVOICE")
                    End If
                End If
            End If

            ' Nested table under the title with label and value row pairs. The widths 40+35+25 and
            ' 75+25 each add up to 100, so the bordered columns line up.
            Table = Cell.AddTable()

            Table.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            'Intestatario documento
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            ' The number and date labels use the same 'N' test as the title, so a credit note
            ' never shows invoice wording in these cells.
            If NotaCredito = "N" Then
                If Me.Language.ContainsKey("report_numeronota") Then
                    Testo.AddContent(Me.Language("report_numeronota"))
                Else
                    Testo.AddContent("NUMERO NOTA")
                End If
            Else
                If Me.Language.ContainsKey("report_numerofattura") Then
                    Testo.AddContent(Me.Language("report_numerofattura"))
                Else
                    Testo.AddContent("NUMERO FATTURA")
                End If
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If NotaCredito = "N" Then
                If Me.Language.ContainsKey("report_datanota") Then
                    Testo.AddContent(Me.Language("report_datanota"))
                Else
                    Testo.AddContent("DATA NOTA")
                End If
            Else
                If Me.Language.ContainsKey("report_datafattura") Then
                    Testo.AddContent(Me.Language("report_datafattura"))
                Else
                    Testo.AddContent("DATA FATTURA")
                End If
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(25)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_cliente") Then
                Testo.AddContent(Me.Language("report_cliente"))
            Else
                Testo.AddContent("CLIENTE")
            End If

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextStyleCliente
            Testo.AddContent(TestataFattura.NumeroFattura)

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(35)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextStyleCliente
            ' IsDate guards ParseExact, which would throw on a value not in yyyyMMdd form and end
            ' the heading at this point. A value that fails the check prints a blank instead, and
            ' a valid one prints as dd/MM/yyyy.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                Testo.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                Testo.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(25)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextStyleCliente
            ' The customer cell shows the holder code, IntestatarioOriginale, not the code of the
            ' billing customer read above.
            Testo.AddContent(TestataFattura.IntestatarioOriginale)

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(75)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_causale") Then
                Testo.AddContent(Me.Language("report_causale"))
            Else
                Testo.AddContent("CAUSALE")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(25)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_valuta") Then
                Testo.AddContent(Me.Language("report_valuta"))
            Else
                Testo.AddContent("VALUTA")
            End If

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(75)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            ' The reason description is looked up in an_causaliven only for a non-blank code.
            ' Otherwise the cell's text gets no content at all, where other value cells get a
            ' single space.
            If Not (TestataFattura.Causale & "").Trim = "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE") & "")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(25)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            Testo.AddContent(TestataFattura.Valuta)

            ' Right half of the heading: a row of address labels, then a row whose two cells, 50
            ' wide each, stack a name, address lines and contact lines.
            Cell = RowIntestazione.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(60)

            Table = Cell.AddTable()
            Table.Paddings.Left = 20

            ' indirizzo fatturazione/spedizione

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                Testo.AddContent(Me.Language("htpdoc_indirizzofatturazione"))
            Else
                Testo.AddContent("indirizzo fatturazione")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("htpdoc_indirizzospedizione") Then
                Testo.AddContent(Me.Language("htpdoc_indirizzospedizione"))
            Else
                Testo.AddContent("indirizzo spedizione")
            End If


            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            ' A positive IndirizzoClieFatt selects the stored billing address. The text item
            ' created just above stays empty, because each branch adds its own name and address
            ' texts. With no address, the customer name is followed by three blank lines in place
            ' of the address.
            If TestataFattura.IndirizzoClieFatt > 0 Then
                Dim IndirizzoF As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleIntestazioniGrige
                Testo.AddContent(Cliente.RagioneSociale)

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleContenuto
                Testo.AddContent(IndirizzoF.Via & ", " & IndirizzoF.Civico)
                ' The second address line joins locality, province and postal code with single
                ' spaces. A missing part leaves its spaces in place rather than being skipped.
                Testo.AddContent(System.Environment.NewLine & IndirizzoF.Localita & " " & IndirizzoF.Provincia & " " & IndirizzoF.CAP)
                ' A nation of 0 or less prints a blank line instead of the country description, so
                ' the address always has the same number of lines.
                If IndirizzoF.Nazione > 0 Then
                    Testo.AddContent(System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndirizzoF.Nazione, "CODICE", "DESCRIZIONE", False) & "")
                Else
                    Testo.AddContent(System.Environment.NewLine & " ")
                End If
            Else
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleIntestazioniGrige
                Testo.AddContent(Cliente.RagioneSociale)

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleContenuto
                Testo.AddContent(" ")
                Testo.AddContent(System.Environment.NewLine & " ")
                Testo.AddContent(System.Environment.NewLine & " ")
            End If

            ' A contact key above 0 that resolves to a Codice of 0 or less raises an error, which
            ' stops the rest of the heading. A key of 0 prints blank attention and phone lines
            ' instead.
            If TestataFattura.ContattoRifFatturazione > 0 Then
                Dim ContattoF As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, TestataFattura.ContattoRifFatturazione)
                If ContattoF.Codice <= 0 Then
                    Throw New Exception("er_TestataFattura.ContattoRifFatturazione")
                End If
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleIntestazioniGrige
                Testo.AddContent("Attn: " & ContattoF.Descrizione)

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleContenuto
                Testo.AddContent("Tel: " & ContattoF.Telefono)
                Testo.AddContent(System.Environment.NewLine & "Fax: " & ContattoF.Fax)
            Else
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleIntestazioniGrige
                Testo.AddContent(" ")

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleContenuto
                Testo.AddContent(" ")
                Testo.AddContent(System.Environment.NewLine & " ")
            End If


            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            ' Shipping data prints only when RifClieSped has no comma and a shipping address key
            ' is set. ClienteSpedizione is assigned exactly in the no-comma case, so this test
            ' also covers its use below.
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                Dim IndSped As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieSped)

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleIntestazioniGrige
                Testo.AddContent(ClienteSpedizione.RagioneSociale)

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleContenuto
                Testo.AddContent(IndSped.Via & ", " & IndSped.Civico)
                Testo.AddContent(System.Environment.NewLine & IndSped.Localita & " " & IndSped.Provincia & " " & IndSped.CAP)
                If IndSped.Nazione > 0 Then
                    Testo.AddContent(System.Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", IndSped.Nazione, "CODICE", "DESCRIZIONE", False) & "")
                Else
                    Testo.AddContent(System.Environment.NewLine & " ")
                End If
            Else
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleIntestazioniGrige
                ' Otherwise the billing customer's name is printed with three blank lines. This
                ' happens both when there are several shipping references and when no shipping
                ' address is stored.
                Testo.AddContent(Cliente.RagioneSociale)

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleContenuto
                Testo.AddContent(" ")
                Testo.AddContent(System.Environment.NewLine & " ")
                Testo.AddContent(System.Environment.NewLine & " ")
            End If

            'Contatto spedizione
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.ContattoRiFSpedizione > 0 Then
                ' Same rule as the billing contact: the shipping contact prints only for a single
                ' shipping reference with a positive key, and a key that resolves to no contact
                ' stops the heading.
                Dim ContattoS As PWKernel.FunzioniElementi.AnagraficaContatti = FunzioniElementi.PrelevaContatto(DBData, TestataFattura.ContattoRiFSpedizione)
                If ContattoS.Codice <= 0 Then
                    Throw New Exception("er_TestataFattura.ContattoRiFSpedizione")
                End If
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleIntestazioniGrige
                Testo.AddContent("Attn: " & ContattoS.Descrizione)

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleContenuto
                Testo.AddContent("Tel: " & ContattoS.Telefono)
                Testo.AddContent(System.Environment.NewLine & "Fax: " & ContattoS.Fax)
            Else
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleIntestazioniGrige
                Testo.AddContent(" ")

                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleContenuto
                Testo.AddContent(" ")
                Testo.AddContent(System.Environment.NewLine & " ")
            End If

            ' Lower heading block, added to CellIntestazione below RowIntestazione. Its first two
            ' rows use five columns 20 wide each.
            Table = CellIntestazione.AddTable()
            Row = Table.AddRow()

            ' partita iva / Codice Fiscale / Modalità Pagamento / Modalità Consegna / Modalità Spedizione
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_partitaiva") Then
                Testo.AddContent(Me.Language("report_partitaiva"))
            Else
                Testo.AddContent("PARTITA IVA")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_codicefiscale") Then
                Testo.AddContent(Me.Language("report_codicefiscale"))
            Else
                Testo.AddContent("CODICE FISCALE")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_modpag") Then
                Testo.AddContent(Me.Language("report_modpag"))
            Else
                Testo.AddContent("MODALITA PAGAMENTO")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_modcons") Then
                Testo.AddContent(Me.Language("report_modcons"))
            Else
                Testo.AddContent("MODALITA' DI CONSEGNA")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_modsped") Then
                Testo.AddContent(Me.Language("report_modsped"))
            Else
                Testo.AddContent("MODALITA' DI SPEDIZIONE")
            End If

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            ' Tax number and fiscal code come from the billing customer. An empty value prints a
            ' single space instead.
            If Not Cliente.PartitaIVA = "" Then
                Testo.AddContent(Cliente.PartitaIVA)
            Else
                Testo.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            If Not Cliente.CodiceFiscale = "" Then
                Testo.AddContent(Cliente.CodiceFiscale)
            Else
                Testo.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            ' Payment, delivery and shipping modes store codes. Each description is read from its
            ' own table (an_modpag, an_modcons, an_modsped), and only when the code is not blank.
            If Not (TestataFattura.ModalitaPagamento & "").Trim = "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE") & "")
            Else
                Testo.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            If Not (TestataFattura.ModalitaConsegna & "").Trim = "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE") & "")
            Else
                Testo.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(20)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            If Not (TestataFattura.ModalitaSpedizione & "").Trim = "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE") & "")
            Else
                Testo.AddContent(" ")
            End If

            'Aspetto beni/Colli/PesoNetto/PesoLordo
            Row = Table.AddRow()
            ' Goods appearance takes 70 of the width, and packages, net weight and gross weight
            ' take 10 each, again adding up to 100.
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(70)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_aspettobeni") Then
                Testo.AddContent(Me.Language("report_aspettobeni"))
            Else
                Testo.AddContent("ASPETTO ESTERIORE DEI BENI")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_colli") Then
                Testo.AddContent(Me.Language("report_colli"))
            Else
                Testo.AddContent("COLLI")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_pesonetto") Then
                Testo.AddContent(Me.Language("report_pesonetto"))
            Else
                Testo.AddContent("PESO NETTO")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_pesolordo") Then
                Testo.AddContent(Me.Language("report_pesolordo"))
            Else
                Testo.AddContent("PESO LORDO")
            End If

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(70)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            ' The two appearance codes go on two lines of one text item. The line break is added
            ' even when the first code is blank, so the second description always sits on the
            ' second line.
            If Not (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim = "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE") & "")
            End If
            Testo.AddContent(System.Environment.NewLine)
            If Not (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim = "" Then
                Testo.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE") & "")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleContenuto
            ' Packages and both weights print with two decimals ('N2') only when positive, and the
            ' weights add ' KG'. For example, PesoNetto 12.5 prints 12.50 KG where '.' is the
            ' decimal mark, while 0 prints a blank.
            If TestataFattura.Colli > 0 Then
                Testo.AddContent(TestataFattura.Colli.ToString("N2"))
            Else
                Testo.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleContenuto
            If TestataFattura.PesoNetto > 0 Then
                Testo.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            Else
                Testo.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleContenuto
            If TestataFattura.PesoLordo > 0 Then
                Testo.AddContent(TestataFattura.PesoLordo.ToString("N2") & " KG")
            Else
                Testo.AddContent(" ")
            End If

            'Banca d'appoggio
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' The bank label row is a single cell 100 wide. The value row below it has a single
            ' cell 40 wide.
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioniGrigie2
            If Me.Language.ContainsKey("report_bancaapp") Then
                Testo.AddContent(Me.Language("report_bancaapp"))
            Else
                Testo.AddContent("BANCA DI APPOGGIO")
            End If

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 2
            Cell.Paddings.Horizontal = 3
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleContenuto
            ' A non-blank BancaAppoggio is resolved through a new FunzioniPegasoWeb helper,
            ' without passing the open connection. The printed value joins description, IBAN and
            ' BIC with '  --  ' separators.
            If Not (TestataFattura.BancaAppoggio & "").Trim = "" Then
                Dim FunzioniPW As New PWKernel.FunzioniPegasoWeb(Login)
                Dim Azienda As New FunzioniPegasoWeb.StrutturaBancaAzienda
                Azienda = FunzioniPW.RecuperaBancaAzienda(TestataFattura.BancaAppoggio)
                Testo.AddContent(Azienda.Descrizione & "  --  IBAN: " & Azienda.Iban & "  --  BIC-SWIFT: " & Azienda.Bic)
            Else
                Testo.AddContent(" ")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row to the document table holding the line table, then fills it in order: column
    ''' header, body rows, divider, closing row. Every row in TableRighe uses seven cells with
    ''' widths 50/5/10/10/10/10/5, and any new row must keep that pattern so the vertical borders
    ''' line up.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow()
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
            Dim TableRighe As Siberix.Report.Table.ITable = Cell.AddTable()
            TableRighe.Spacings.Vertical = 3
            TableRighe.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            PDF_Body_Dati_RigheDoc_Header(TableRighe)
            ' The Hashtable passed here is the same object PDF_Body later hands to the footer, so
            ' the sums collected by the line builder are the ones used for VAT.
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableRighe, TestataFattura, ListaImponibili, Intestatario)
            PDF_Body_Divider(TableRighe, TestataFattura)

            'Riga di chiusura tabella
            Row = TableRighe.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' The closing row repeats the seven widths with bottom borders, which closes the grid.
            ' Its first cell holds a group with a stretcher of clearance 55, and the other six
            ' cells have only borders.
            Dim Gruppo As Siberix.Report.IGroup = Cell.AddGroup()
            Dim StretcherSpazio As Siberix.Report.IStretcher = Gruppo.AddStretcher()
            StretcherSpazio.Clearance = 55

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the line table's repeating header: one header cell holding a seven-column table with
    ''' labels for article, unit, quantity, price, discounts, net amount and VAT. Its widths,
    ''' 50/5/10/10/10/10/5, must match every row the body builders add. The unit label is fixed
    ''' text; the others come from the dictionary with lower-case fallbacks.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim TextstyleIntestazioni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' Background brush for all seven header cells, built from three explicit color
            ' components.
            Dim Grigio As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(&H80, &HBF, &HE7))

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True

            'Colonna 1
            Dim Cell As Siberix.Report.Table.ICell = Header.AddCell()
            ' A single header cell holds a nested table, so the labels can use the same seven
            ' relative widths as the body rows.
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable()
            Table.Spacings.All = 0

            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Testo As Siberix.Report.Text.IText

            Cell = Row.AddCell()
            Cell.Background.Brush = Grigio
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            ' Middle vertical alignment centres each label in its cell when one label wraps onto
            ' more lines than the others.
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleIntestazioni
            If Me.Language.ContainsKey("htpdoc_articolo") Then
                Testo.AddContent(Me.Language("htpdoc_articolo"))
            Else
                Testo.AddContent("articolo")
            End If

            Cell = Row.AddCell()
            Cell.Background.Brush = Grigio
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleIntestazioni
            Testo.AddContent("um")

            Cell = Row.AddCell()
            Cell.Background.Brush = Grigio
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleIntestazioni
            If Me.Language.ContainsKey("htpdoc_quantita") Then
                Testo.AddContent(Me.Language("htpdoc_quantita"))
            Else
                Testo.AddContent("quantità")
            End If

            Cell = Row.AddCell()
            Cell.Background.Brush = Grigio
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleIntestazioni
            If Me.Language.ContainsKey("htpdoc_prezzo") Then
                Testo.AddContent(Me.Language("htpdoc_prezzo"))
            Else
                Testo.AddContent("prezzo")
            End If

            Cell = Row.AddCell()
            Cell.Background.Brush = Grigio
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleIntestazioni
            If Me.Language.ContainsKey("htpdoc_sconti") Then
                Testo.AddContent(Me.Language("htpdoc_sconti"))
            Else
                Testo.AddContent("sconti")
            End If

            Cell = Row.AddCell()
            Cell.Background.Brush = Grigio
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleIntestazioni
            If Me.Language.ContainsKey("htpdoc_importonetto") Then
                Testo.AddContent(Me.Language("htpdoc_importonetto"))
            Else
                Testo.AddContent("importo netto")
            End If

            Cell = Row.AddCell()
            Cell.Background.Brush = Grigio
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleIntestazioni
            If Me.Language.ContainsKey("htpdoc_iva") Then
                Testo.AddContent(Me.Language("htpdoc_iva"))
            Else
                Testo.AddContent("iva")
            End If

            TablePrincipale.Header.Repeat = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row naming the delivery note that the next lines come from. For note number 15 the
    ''' text reads 'Nostra DDT:  15 Del' followed by the note date as dd/MM/yyyy. A key that finds
    ''' no note header raises an error, which is caught here: no complete row is added and the line
    ''' build goes on.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ChiaveDDT As Integer)
        Try
            Dim FunzioniDDT As New PWKernel.FunzioniDDTVendita(Login)
            Dim DatiDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita
            DatiDDT = Nothing

            DatiDDT = FunzioniDDT.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
            If DatiDDT.Chiave <= 0 Then
                Throw (New Exception("er_RecuperaTestataDDTVendita"))
            End If

            Dim TextstyleDescrizioneProdotto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Bold is switched on after the style is created, so the reference prints in bold
            ' italic 8-point type.
            TextstyleDescrizioneProdotto.Font.Bold = True

            'Riferimenti DDT
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' Top padding 8, against 5 on product rows, sets the reference apart from the rows
            ' above it.
            Cell.Paddings.Top = 8
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleDescrizioneProdotto
            Dim Riferimenti As String = ""
            If Me.Language.ContainsKey("htpdoc_riferimentiddt") Then
                Riferimenti = Me.Language("htpdoc_riferimentiddt")
            Else
                Riferimenti = "Nostra DDT"
            End If
            Riferimenti = Riferimenti & ": "
            Riferimenti = Riferimenti & " " & DatiDDT.NumeroDDT & " "
            If Me.Language.ContainsKey("htpdoc_del") Then
                Riferimenti = Riferimenti & Me.Language("htpdoc_del")
            Else
                Riferimenti = Riferimenti & "Del"
            End If
            ' DataDDT is parsed with no IsDate check. A value not in yyyyMMdd form throws, and the
            ' catch below ends this method before the other six cells of the row are added.
            Riferimenti = Riferimenti & " " & DateTime.ParseExact(DatiDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Testo.AddContent(Riferimenti)

            ' The remaining six cells carry only blank or empty text, so the row keeps the grid's
            ' seven bordered columns.
            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")


            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row with the line's reference, using the same seven-cell pattern. The label is always
    ''' written. The reference text follows only when Riferimenti is not blank, and the date only
    ''' when IsDate also accepts DataRiferimenti; reference ABC with a valid date reads
    ''' 'Riferimenti: ABC  del' followed by the date as dd/MM/yyyy.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try

            Dim TextstyleDescrizioneProdotto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            Dim Cell As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            'Riferimenti della riga
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Top = 8
            Cell.Paddings.Bottom = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleDescrizioneProdotto
            Dim RiferimentiFattura As String = ""
            If Me.Language.ContainsKey("htpdoc_riferimenti") Then
                RiferimentiFattura = Me.Language("htpdoc_riferimenti")
            Else
                RiferimentiFattura = "Riferimenti"
            End If
            RiferimentiFattura = RiferimentiFattura & ": "
            If Not (RigaFattura.Riferimenti & "").Trim = "" Then
                RiferimentiFattura = RiferimentiFattura & RigaFattura.Riferimenti
                RiferimentiFattura = RiferimentiFattura & " "
                ' IsDate guards the yyyyMMdd parse. The word ' del' is fixed text, unlike the
                ' dictionary-driven 'Del' in the delivery-note row.
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    RiferimentiFattura = RiferimentiFattura & " del " & DateTime.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If

            Testo.AddContent(RiferimentiFattura)

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")


            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(10)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(5)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Testo.Style = TextstyleDescrizioneProdotto
            Testo.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the body of the line table in four passes: invoice-level notes positioned at TESTATA,
    ''' the invoice lines, notes positioned at FONDO, and one row per advance payment stored in
    ''' dt_fatven_acco. For each line it also adds the rounded net amount to ElencoImponibili under
    ''' the line's VAT code, the only place those sums are made. An exception thrown directly in
    ''' this method sets RigheIncomplete; exceptions inside the row helpers it calls are caught by
    ''' those helpers and do not set it.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim TextstyleDescrizioneProdotto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim TextstyleDescrizioneProdotto2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)

            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            'Prima iterazione: note fatturabili di testata
            Dim Note As ArrayList = Me.FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NotaGenerica, PWKernel.FunzioniCommenti.NoteDaRecuperare.SoloDaFatturare)
            ' The notes are read once with the filter for invoiced notes, and the FONDO pass below
            ' reuses the same list. A note prints here only if its POSIZIONE trims to 'TESTATA'
            ' and its FATTURA reads 'true' in any letter case.
            For Each NotaCorrente As PWKernel.FunzioniCommenti.Nota In Note
                If (NotaCorrente.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" Then
                    If (NotaCorrente.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        ' The note text fills the first cell, 50 wide. The six other cells stay
                        ' empty but bordered, so the grid's vertical lines continue through the
                        ' note.
                        Row = Table.AddRow()
                        Cell = Row.AddCell()
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleDescrizioneProdotto
                        Testo.AddContent(NotaCorrente.Nota)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New Siberix.Report.RelativeWidth(10)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New Siberix.Report.RelativeWidth(5)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    End If
                End If
            Next

            'Seconda iterazione: Righe documento
            Dim ChiaveDDT As String = ""
            ' Trackers for the previous line's values. ChiaveDDT starts as "", so the first line
            ' always counts as a change. RifValoreRif and RifDataRif start at "" and 0, so a first
            ' line with no reference and no date prints no reference row.
            Dim RifDDT As String = ""
            Dim RifValoreRif As String = ""
            Dim RifDataRif As Integer = 0

            ' Lines are drawn in the order RecuperaRigheFatturaVendita returns them. The group
            ' rows below depend on that order, because they fire only when a value differs from
            ' the line before.
            Dim ElencoRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave)

            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ElencoRighe

                ' A delivery-note row is added whenever the note key differs from the previous
                ' line and the new key is positive. For example, keys 7, 7, 0, 7 add a row before
                ' the first and before the fourth line. The 0 line updates the tracker without
                ' adding a row.
                If ChiaveDDT <> Riga.ChiaveDDT.ToString Then
                    ChiaveDDT = Riga.ChiaveDDT.ToString
                    If Integer.Parse(ChiaveDDT) > 0 Then
                        PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, ChiaveDDT)
                    End If
                End If

                ' A reference row is added when the reference text or its date differs from the
                ' previous line. For example, lines ('A',0), ('A',0), ('B',0) get a reference row
                ' before the first and before the third.
                If (Not Riga.Riferimenti = RifValoreRif) OrElse (Not Riga.DataRiferimenti = RifDataRif) Then
                    PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(Table, Riga)
                End If
                ' Both trackers are updated on every line, whether or not a reference row was
                ' printed.
                RifValoreRif = Riga.Riferimenti
                RifDataRif = Riga.DataRiferimenti

                'Riga di testata prodotto
                Row = Table.AddRow()
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleDescrizioneProdotto2
                ' Goods and provision lines show 'code - description'. Note, discount and
                ' historical-advance lines show only the description. Any other line type leaves
                ' the article cell without content.
                Select Case Riga.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Merce, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Accantonamento
                        Testo.AddContent(Riga.Prodotto & " - " & Riga.DescrizioneProdotto)
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.AccontoStorico
                        Testo.AddContent(Riga.DescrizioneProdotto)
                End Select

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' The unit of measure is printed only for goods and historical-advance lines.
                ' Other types leave the cell without text.
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Merce OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.AccontoStorico Then
                    Testo = Cell.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Testo.Style = TextstyleDescrizioneProdotto2
                    Testo.AddContent(Riga.UnitaMisura)
                End If

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' Discount lines leave the quantity, price, discounts, amount and VAT code cells
                ' blank. Their amount still counts toward the VAT sums below.
                If Not (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto) Then
                    Testo = Cell.AddText()
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Testo.Style = TextstyleDescrizioneProdotto2
                    Testo.AddContent(Riga.Quantita.ToString("N2"))
                End If

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = TextstyleDescrizioneProdotto2
                If Not (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto) Then
                    Testo.AddContent(Riga.Prezzo.ToString("N2"))
                End If

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = TextstyleDescrizioneProdotto2
                If Not (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto) Then
                    ' Non-zero discounts are joined with commas, each formatted 'N' with a percent
                    ' sign. For example, Sconto1 10, Sconto2 0 and Sconto3 5 give '10.00%,5.00%'
                    ' where '.' is the decimal mark. If all three are zero the cell stays empty.
                    Dim DescrSconto As String = ""
                    If Not Riga.Sconto1 = 0 Then
                        DescrSconto = DescrSconto & Riga.Sconto1.ToString("N") & "%"
                    End If
                    If Not Riga.Sconto2 = 0 Then
                        DescrSconto = DescrSconto & If(DescrSconto = "", "", ",") & Riga.Sconto2.ToString("N") & "%"
                    End If
                    If Not Riga.Sconto3 = 0 Then
                        DescrSconto = DescrSconto & If(DescrSconto = "", "", ",") & Riga.Sconto3.ToString("N") & "%"
                    End If

                    Testo.AddContent(DescrSconto)
                End If

                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = TextstyleDescrizioneProdotto2
                If Not (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto) Then
                    ' The net amount is rounded to two places before formatting, so it matches the
                    ' value added to the VAT sums.
                    Testo.AddContent(Math.Round(Riga.VaTot, 2).ToString("N"))
                End If

                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Top = 5
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = TextstyleDescrizioneProdotto2
                If Not (Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sconto) Then
                    Testo.AddContent(Riga.CodiceIva)
                End If

                'Controllo se è già presente il codice Iva nella lista...
                If ElencoImponibili.ContainsKey(Riga.CodiceIva) Then
                    ' Every line, discount lines included, adds Math.Round(VaTot, 2) to the sum
                    ' for its VAT code. Math.Round without a mode rounds halves to even. For
                    ' example, two lines with code X and VaTot 10.126 and 5.5 leave 15.63 under
                    ' key X. Lines with a blank code are summed as well, but the footer skips that
                    ' key.
                    Dim Imponibile As Decimal = CDec(ElencoImponibili.Item(Riga.CodiceIva))
                    Imponibile = Imponibile + System.Math.Round(Riga.VaTot, 2)
                    ElencoImponibili.Item(Riga.CodiceIva) = Imponibile
                Else
                    ' The first line for a code creates the entry with its rounded amount. Later
                    ' lines with the same code add to it.
                    Dim Imponibile As Decimal = 0
                    Imponibile = System.Math.Round(Riga.VaTot, 2)
                    ElencoImponibili.Add(Riga.CodiceIva, Imponibile)
                End If

                ' A line's notes are added right after the line itself, before the next line's
                ' group rows.
                PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, Riga)

            Next

            'Terza iterazione: note di piè di pagina
            Dim FlagPrimaNota As Boolean = True
            ' Second pass over the same note list: notes positioned at FONDO and marked for the
            ' invoice print after all lines. FlagPrimaNota gives only the first of these notes a
            ' top padding of 50; the others get 3.
            For Each NotaCorrente As PWKernel.FunzioniCommenti.Nota In Note
                If (NotaCorrente.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" Then
                    If (NotaCorrente.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                        Row = Table.AddRow()
                        Row.KeepSolid = True
                        Cell = Row.AddCell()
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        If FlagPrimaNota Then
                            Cell.Paddings.Top = 50
                            Cell.Paddings.Bottom = 3
                            FlagPrimaNota = False
                        Else
                            Cell.Paddings.Vertical = 3
                        End If
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleDescrizioneProdotto
                        Testo.AddContent(NotaCorrente.Nota)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 3
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Paddings.Vertical = 3
                        Cell.Width = New Siberix.Report.RelativeWidth(5)

                    End If
                End If
            Next

            'Acconti storici
            Dim SqlStringAS As String
            ' Advance payments are read with a positional ? placeholder. ODBC binds parameters by
            ' position, so the name given to AddWithValue is only a label.
            SqlStringAS = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            Dim OdbcCommandAS As OdbcCommand
            OdbcCommandAS = New OdbcCommand(SqlStringAS, DBData)
            OdbcCommandAS.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave)
            Dim OdbcDataAdapterAS As OdbcDataAdapter
            OdbcDataAdapterAS = New OdbcDataAdapter(OdbcCommandAS)
            Dim DataTableAS As New DataTable
            OdbcDataAdapterAS.Fill(DataTableAS)
            ' Each advance row prints fixed text, the DATA column parsed as yyyyMMdd and shown as
            ' dd/MM/yyyy, and the VALORE column parsed as Decimal and formatted 'N'. A bad date or
            ' value throws here, which sets the line flag and fails the whole print.
            For Each RigaAcconto As Object In DataTableAS.Rows
                Row = Table.AddRow()

                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleDescrizioneProdotto
                Testo.AddContent("Già pagato con acconto in data " & Date.ParseExact(RigaAcconto("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(RigaAcconto("VALORE")).ToString("N"))

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)

            Next

        Catch ex As Exception
            ' Set before logging so GeneraStampa finds the failure after PDF returns. No other
            ' builder reports a failure upward.
            Me.RigheIncomplete = True
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one indented row for each note of a line whose RIPORTASUFATTURA reads 'true' in any
    ''' case and whose TIPONOTA is not Remark. Notes go in through AddRichContent, so their text is
    ''' read as rich content rather than plain text.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim TextstyleDescrizioneProdotto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" Then
                    ' '0' is put in front so that a missing TIPONOTA reads as '0' instead of
                    ' empty. The string is then compared with the enum value as a number; for
                    ' example, '3' becomes '03', which still equals 3.
                    If ("0" & Nota.CampiCodice.Item("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.Remark Then
                        Row = Table.AddRow()
                        Cell = Row.AddCell()
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Paddings.Right = 3
                        ' Left padding 8, against 3 on product rows, indents the note under its
                        ' line.
                        Cell.Paddings.Left = 8
                        Cell.Paddings.Top = 5
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleDescrizioneProdotto
                        Testo.AddRichContent(Nota.Nota)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)
                    End If
                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' For goods lines of a holder whose nation is not 82, adds a customs tariff row. The
    ''' reference's tariff wins when the reference has a positive Chiave and a non-blank tariff;
    ''' otherwise the product's tariff is used, and nothing is added when both are blank. The row
    ''' keeps the seven-cell pattern.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_TariffaDogonale(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, ByVal Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto)
        Try
            If Not Intestatario.Nazione = 82 Then
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Merce Then

                    Dim TextstyleDescrizioneProdotto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

                    Dim Row As Siberix.Report.Table.IRow
                    Dim Cell As Siberix.Report.Table.ICell
                    Dim Testo As Siberix.Report.Text.IText

                    If Referenza.Chiave > 0 AndAlso Not (Referenza.TariffaDoganale & "").Trim = "" Then
                        Row = Table.AddRow()
                        Cell = Row.AddCell()
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Paddings.Right = 3
                        Cell.Paddings.Left = 10
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleDescrizioneProdotto
                        Testo.AddContent("customs tariff: " & Referenza.TariffaDoganale)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)
                    ElseIf Not (Prodotto.TariffaDoganale & "").Trim = "" Then
                        Row = Table.AddRow()
                        Cell = Row.AddCell()
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Paddings.Right = 3
                        Cell.Paddings.Left = 10
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleDescrizioneProdotto
                        Testo.AddContent("customs tariff " & Prodotto.TariffaDoganale)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(10)

                        Cell = Row.AddCell()
                        Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        Cell.Width = New Siberix.Report.RelativeWidth(5)
                    End If
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the line table's divider: an inner cell holding a one-cell table that has a light
    ''' top border and the centred continuation message in 8-point type.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim TextstyleInfoAzienda As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            'Handle Divider

            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Divider.Inner = True

            ' The divider cell holds a nested table with zero spacing and padding, so the message
            ' cell can carry its own top border.
            Dim Cell As Siberix.Report.Table.ICell = Divider.AddCell()
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable()
            Table.Spacings.All = 0
            Table.Paddings.All = 0
            Dim Row As Siberix.Report.Table.IRow
            Dim Text As Siberix.Report.Text.IText

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText()
            Text.Style = TextstyleInfoAzienda
            Text.Alignment = Siberix.Report.TextAlignment.Center
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            Dim TestataFatturaCorrente As New PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            TestataFatturaCorrente.Chiave = -1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Footer"

    ''' <summary>
    ''' Entry point for the closing part of the main table. It forwards all arguments to the totals
    ''' builder and logs anything that builder lets through.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TextStyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TextStyleText As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)

            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row of fixed height 50 to the main table with four cells 45, 30, 10 and 15 wide:
    ''' VAT summary, due-date grid, total label and total amount. TotaleIva is summed while the VAT
    ''' cell is built and used twice later, for computed due dates and for the grand total, so the
    ''' VAT cell must be built first.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TextstyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TextstyleText As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim TextstyleTitolo8 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TextstyleTitoloIva As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            Dim TextstyleTitoloIvaSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
            Dim TextstyleTestoIva As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim TextstyleTotale As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim TextstyleTestoNote As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)


            'TOTALE
            Dim RowTotale As Siberix.Report.Table.IRow
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText

            ' The fixed height of 50 applies to the whole row, so the VAT list and the due-date
            ' grid share that space.
            RowTotale = Table.AddRow
            RowTotale.Height = New Siberix.Report.FixedHeight(50)

            'Dettaglio Iva
            Cell = RowTotale.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(45)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            ' Nested VAT table: a label row in 4-point type over columns 50/25/25 for code and
            ' description, taxable amount, and tax.
            Dim TableIva As Siberix.Report.Table.ITable = Cell.AddTable()
            'Header
            Dim RowIva As Siberix.Report.Table.IRow = TableIva.AddRow

            Cell = RowIva.AddCell()
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Testo = Cell.AddText()
            Testo.Style = TextstyleTitoloIva
            If Me.Language.ContainsKey("htpdoc_iva") Then
                Testo.AddContent(Me.Language("htpdoc_iva"))
            Else
                Testo.AddContent("iva")
            End If

            Cell = RowIva.AddCell()
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New Siberix.Report.RelativeWidth(25)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleTitoloIva
            If Me.Language.ContainsKey("htpdoc_imponibile") Then
                Testo.AddContent(Me.Language("htpdoc_imponibile"))
            Else
                Testo.AddContent("imponibile")
            End If

            Cell = RowIva.AddCell()
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New Siberix.Report.RelativeWidth(25)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Testo.Style = TextstyleTitoloIva
            If Me.Language.ContainsKey("htpdoc_imposta") Then
                Testo.AddContent(Me.Language("htpdoc_imposta"))
            Else
                Testo.AddContent("imposta")
            End If

            ' TotaleIva starts at 0 and collects the rounded tax of each listed code. With no
            ' codes it stays 0, and the grand total equals TestataFattura.Totale.
            Dim TotaleIva As Decimal
            TotaleIva = 0
            If ElencoImponibili IsNot Nothing Then
                ' Hashtable enumeration has no defined order, so the VAT rows need not follow code
                ' order or the order in which the lines added them.
                For Each ElementoIva As DictionaryEntry In ElencoImponibili
                    ' Entries with a blank VAT code are skipped, so their amounts are neither
                    ' listed nor taxed.
                    If Not (ElementoIva.Key.ToString & "").Trim = "" Then
                        RowIva = TableIva.AddRow()
                        Cell = RowIva.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleTestoNote
                        Dim Descrizione As String = ""
                        ' When the code has an additional description, the row shows 'code -
                        ' additional description' and then the main description on a new line
                        ' through rich content '<br>'. Otherwise it shows one plain line 'code -
                        ' description'.
                        Descrizione = Utility.GetCodeValue(DBData, "an_assogiva", ElementoIva.Key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA") & ""
                        If Not (Descrizione & "").Trim = "" Then
                            Testo.AddRichContent(ElementoIva.Key.ToString & " - " & Descrizione & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", ElementoIva.Key, "CODICE", "DESCRIZIONE").ToString)
                        Else
                            Testo.AddContent(ElementoIva.Key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", ElementoIva.Key, "CODICE", "DESCRIZIONE").ToString)
                        End If

                        Dim Imponibile As Decimal
                        Imponibile = CDec(ElementoIva.Value)
                        Dim Aliquota As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", ElementoIva.Key, "CODICE", "ALIQUOTA"))
                        ' The tax for each code is base / 100 * rate, rounded to two places with
                        ' halves away from zero. For example, base 123.45 at rate 22 gives 1.2345
                        ' * 22 = 27.159, shown as 27.16. Base 10.25 at rate 10 gives 1.025, which
                        ' becomes 1.03 here, where rounding to even would give 1.02.
                        Dim ImpostaAssegnata As Decimal = Decimal.Divide(Imponibile, 100) * Aliquota

                        ImpostaAssegnata = Math.Round(ImpostaAssegnata, 2, MidpointRounding.AwayFromZero)

                        TotaleIva = TotaleIva + ImpostaAssegnata

                        Cell = RowIva.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New Siberix.Report.RelativeWidth(25)
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Testo.Style = TextstyleTestoNote
                        Testo.AddContent(Imponibile.ToString("N"))

                        Cell = RowIva.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New Siberix.Report.RelativeWidth(25)
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        Testo.Style = TextstyleTestoNote
                        Testo.AddContent(ImpostaAssegnata.ToString("N"))
                    End If
                Next
            End If

            Dim DichEsenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione
            DichEsenzione = Nothing
            ' Only a positive EsenzioneIva triggers the exemption lookup. -1 and every other value
            ' leave DichEsenzione as assigned above.
            If TestataFattura.EsenzioneIva > 0 Then
                DichEsenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then
                'Nessun riferimento alla dichiarazione di esenzione
            End If

            ' The exemption note is added as a full-width row under the VAT list only when the
            ' declaration found has a positive Codice.
            If DichEsenzione.Codice > 0 Then
                RowIva = TableIva.AddRow()
                Cell = RowIva.AddCell()
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 1
                Cell.Width = New Siberix.Report.RelativeWidth(100)
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = TextstyleText
                Testo.AddContent(DichEsenzione.Nota)
            End If

            ' Second cell: the due-date grid, made of a label row and up to three rows of two
            ' entries each.
            Cell = RowTotale.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(30)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            ' Nested due-date table. Its first row is the label at full width; the later rows each
            ' hold two cells 50 wide.
            Dim Tabella As Siberix.Report.Table.ITable = Cell.AddTable()
            Row = Tabella.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Testo = Cell.AddText()
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = TextstyleTitoloIva
            If Me.Language.ContainsKey("htpdoc_scadenze") Then
                Testo.AddContent(Me.Language("htpdoc_scadenze"))
            Else
                Testo.AddContent("scadenze")
            End If

            Dim FunzioniModPag As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim NumeroColonne As Integer
            NumeroColonne = 1

            ' Due dates and the total amount are built only for a positive invoice key.
            ' GeneraStampa has already rejected other keys before calling any builder.
            If TestataFattura.Chiave > 0 Then
                Dim sqlString1 As String
                ' Sum of all advance payments for the invoice. SUM over no rows returns NULL,
                ' which arrives as DBNull and leaves TotaleAccontato at 0.
                sqlString1 = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA=?"
                Dim OdbcCommand1 As New OdbcCommand(sqlString1, DBData)
                ' The key is bound as text here, while the advance-rows query binds it as a
                ' number. Both fill the same single positional placeholder.
                OdbcCommand1.Parameters.AddWithValue("CHIAVEFATTURA", TestataFattura.Chiave.ToString)
                Dim Accontato As Object = OdbcCommand1.ExecuteScalar()
                Dim TotaleAccontato As Decimal
                TotaleAccontato = 0
                If Not Accontato Is DBNull.Value Then
                    TotaleAccontato = CDec(Accontato)
                End If

                ' Stored due dates take priority. They are calculated from the payment mode only
                ' when none are stored.
                Dim ElencoScadenze As ArrayList = Me.FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)

                If ElencoScadenze IsNot Nothing AndAlso ElencoScadenze.Count > 0 Then
                    Dim Scadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita

                    ' The grid fills column by column: row 1 shows entries 0 and 3, row 2 shows 1
                    ' and 4, row 3 shows 2 and 5. With four due dates, for example, row 1 shows 0
                    ' and 3, and rows 2 and 3 show 1 and 2 next to a blank cell. Entries after the
                    ' sixth are not shown.
                    If Not ElencoScadenze.Count < 1 Then
                        Row = Tabella.AddRow()
                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleTitoloIvaSmall
                        Scadenza = CType(ElencoScadenze(0), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                        ' Stored due dates print their Importo as stored, with the date converted
                        ' from yyyyMMdd to dd/MM/yyyy. An unparsable date throws and ends the
                        ' totals row at this point.
                        Testo.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))

                        ' Entry 3 is added to row 1 only when at least four due dates exist.
                        ' Otherwise a blank cell keeps the row at two cells.
                        If Not ElencoScadenze.Count < 4 Then
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Scadenza = CType(ElencoScadenze(3), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                            Testo.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza.Importo.ToString("N"))
                        Else
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Testo.AddContent(" ")
                        End If
                    End If

                    ' Second row: entry 1, paired with entry 4 when at least five due dates exist,
                    ' otherwise with a blank cell.
                    If Not ElencoScadenze.Count < 2 Then
                        Row = Tabella.AddRow()
                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleTitoloIvaSmall
                        Dim Scadenza1 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = CType(ElencoScadenze(1), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                        Testo.AddContent(Date.ParseExact(Scadenza1.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza1.Importo.ToString("N"))

                        If Not ElencoScadenze.Count < 5 Then
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Dim Scadenza2 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = CType(ElencoScadenze(4), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                            Testo.AddContent(Date.ParseExact(Scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza2.Importo.ToString("N"))
                        Else
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Testo.AddContent(" ")
                        End If
                    End If

                    ' Third row: entry 2, paired with entry 5 when at least six due dates exist,
                    ' otherwise with a blank cell.
                    If Not ElencoScadenze.Count < 3 Then
                        Row = Tabella.AddRow()
                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New Siberix.Report.RelativeWidth(50)
                        Testo = Cell.AddText()
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = TextstyleTitoloIvaSmall
                        Dim Scadenza3 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = CType(ElencoScadenze(2), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                        Testo.AddContent(Date.ParseExact(Scadenza3.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza3.Importo.ToString("N"))

                        If Not ElencoScadenze.Count < 6 Then
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Dim Scadenza5 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = CType(ElencoScadenze(5), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                            Testo.AddContent(Date.ParseExact(Scadenza5.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & Scadenza5.Importo.ToString("N"))
                        Else
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Testo.AddContent(" ")
                        End If
                    End If
                Else

                    ' Computed due dates split the invoice total minus advances, with TotaleIva
                    ' passed separately. For example, Totale 1000 with 200 already paid passes
                    ' 800. The holder's AttributiFinanziari and the two trailing zeros are passed
                    ' exactly as given.
                    Dim ElencoScadenzeCalcolate As ArrayList = FunzioniModPag.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, CDec(TestataFattura.Totale - TotaleAccontato), TotaleIva, Intestatario.AttributiFinanziari, 0, 0)

                    If ElencoScadenzeCalcolate IsNot Nothing AndAlso ElencoScadenzeCalcolate.Count > 0 Then
                        Dim Scadenza As PWKernel.FunzioniModalitaPagamento.Scadenza

                        ' Same column-by-column layout as the stored list, but each amount shown
                        ' is ValoreRata + ValoreIva. For example, an instalment of 400 with 88 of
                        ' VAT prints 488.00.
                        If Not ElencoScadenzeCalcolate.Count < 1 Then
                            Row = Tabella.AddRow()
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Scadenza = CType(ElencoScadenzeCalcolate(0), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            Testo.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            If Not ElencoScadenzeCalcolate.Count < 4 Then
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New Siberix.Report.RelativeWidth(50)
                                Testo = Cell.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = TextstyleTitoloIvaSmall
                                Scadenza = CType(ElencoScadenzeCalcolate(3), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                Testo.AddContent(Date.ParseExact(Scadenza.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza.ValoreRata + Scadenza.ValoreIva).ToString("N"))
                            Else
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New Siberix.Report.RelativeWidth(50)
                                Testo = Cell.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = TextstyleTitoloIvaSmall
                                Testo.AddContent(" ")
                            End If
                        End If

                        ' Second row of computed dates: entry 1, paired with entry 4 when at least
                        ' five exist.
                        If Not ElencoScadenzeCalcolate.Count < 2 Then
                            Row = Tabella.AddRow()
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Dim Scadenza1 As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(ElencoScadenzeCalcolate(1), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            Testo.AddContent(Date.ParseExact(Scadenza1.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza1.ValoreRata + Scadenza1.ValoreIva).ToString("N"))
                            If Not ElencoScadenzeCalcolate.Count < 5 Then
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New Siberix.Report.RelativeWidth(50)
                                Testo = Cell.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = TextstyleTitoloIvaSmall
                                Dim Scadenza2 As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(ElencoScadenzeCalcolate(4), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                Testo.AddContent(Date.ParseExact(Scadenza2.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza2.ValoreRata + Scadenza2.ValoreIva).ToString("N"))
                            Else
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New Siberix.Report.RelativeWidth(50)
                                Testo = Cell.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = TextstyleTitoloIvaSmall
                                Testo.AddContent(" ")
                            End If
                        End If

                        ' Third row of computed dates: entry 2, paired with entry 5 when at least
                        ' six exist.
                        If Not ElencoScadenzeCalcolate.Count < 3 Then
                            Row = Tabella.AddRow()
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New Siberix.Report.RelativeWidth(50)
                            Testo = Cell.AddText()
                            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Testo.Style = TextstyleTitoloIvaSmall
                            Dim Scadenza3 As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(ElencoScadenzeCalcolate(2), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            Testo.AddContent(Date.ParseExact(Scadenza3.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza3.ValoreRata + Scadenza3.ValoreIva).ToString("N"))
                            If Not ElencoScadenzeCalcolate.Count < 6 Then
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New Siberix.Report.RelativeWidth(50)
                                Testo = Cell.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = TextstyleTitoloIvaSmall
                                Dim Scadenza5 As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(ElencoScadenzeCalcolate(5), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                Testo.AddContent(Date.ParseExact(Scadenza5.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (Scadenza5.ValoreRata + Scadenza5.ValoreIva).ToString("N"))
                            Else
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New Siberix.Report.RelativeWidth(50)
                                Testo = Cell.AddText()
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Testo.Style = TextstyleTitoloIvaSmall
                                Testo.AddContent(" ")
                            End If
                        End If
                    End If
                End If

            End If

            'Totale fattura
            If TestataFattura.Chiave > 0 Then
                ' The grand total is TestataFattura.Totale plus the TotaleIva summed above, shown
                ' after the currency with two decimals. For example, Totale 1000 and TotaleIva 220
                ' print the currency and then 1,220.00 where ',' groups thousands. Advances are
                ' not subtracted from this total.
                Cell = RowTotale.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = TextstyleTotale
                If Me.Language.ContainsKey("totale") Then
                    Testo.AddContent(Me.Language("totale"))
                Else
                    Testo.AddContent("totale")
                End If
                Testo.AddContent(": ")

                Cell = RowTotale.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = TextstyleTotale
                Testo.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleIva).ToString("N2"))
            Else
                ' Without a positive key, the label and amount cells are still added with blank
                ' text, so the row keeps four cells whose widths add up to 100.
                Cell = RowTotale.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = TextstyleTitolo
                Testo.AddContent(" ")

                Cell = RowTotale.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(15)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Testo = Cell.AddText()
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = TextstyleText
                Testo.AddContent(" ")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
#End Region
End Class
