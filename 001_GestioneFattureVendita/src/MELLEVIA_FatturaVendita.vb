' Renders one sales invoice, credit note or pre-invoice as an A4 PDF with the Siberix report
' library and returns its path in encrypted form. GeneraStampa opens the company and system ODBC
' connections, loads the header and holder, and chooses the Language dictionary, which the
' builders read alongside the decimal counts set by the constructor. PDF then adds the page
' header, the page footer and a body table: PDF_Body_Dati fills the repeating heading and the item
' rows, then PDF_Body_TabellaFooter appends VAT, due dates, total and bank details. Each builder
' logs and swallows its own exceptions, so a failed part is missing while later parts and
' publishing still run.
Imports System
Imports System.Collections.Generic
Imports Siberix.Report
Imports Siberix.Graphics
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan

Public Class MELLEVIA_FatturaVendita
    ''' <summary>
    ''' Session data for the current user. It supplies both connection strings, the company code
    ''' used to filter bank accounts, the company parameter MODALITASTAMPA that picks the page
    ''' header, and the user name written with every logged error.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper built from Login in the constructor. The builders use it for descriptions of
    ''' coded values, date checks and error logging. GeneraStampa uses it for the output path and
    ''' for encrypting the result.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary for the invoice being printed, assigned in GeneraStampa before any builder
    ''' runs. Each label is read only after ContainsKey succeeds, with a hard-coded text as
    ''' fallback, so a dictionary that lacks a key still prints the default wording instead of
    ''' throwing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location passed unchanged to Utility.GetDictionary, together with the language code, when
    ''' Language is loaded.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' The kernel helper objects are created once per instance with the same Login, so every lookup
    ''' they make belongs to the same session as the printed invoice.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniLingue As PWKernel.FunzioniLingue
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Decimal places for prices and VAT amounts, for quantities, and for discounts. Each ends up
    ''' in a format string built as "N" &amp; value, so a value of 3 turns a price of 12.5 into
    ''' 12.500, with the current culture's separators. The line amount and the grand total ignore
    ''' these counts and always use two decimals.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Parameters of the GestioneFattureVendita module, fetched once in the constructor. Only the
    ''' three NUMERODECIMALI keys are read from them.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)

    ''' <summary>
    ''' Must run before GeneraStampa: it creates the helpers and fixes the three decimal counts that
    ''' the row and footer builders format with. It has no error handler, so a failure in
    ''' GetParameters or a decimal parameter that cannot be parsed throws to whoever creates the
    ''' object.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniLingue = New PWKernel.FunzioniLingue(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        ListaParametri = Utility.GetParameters("GestioneFattureVendita", , True)

        'Cerco il numero di decimali da utilizzare per stampare i valori
        NumeroDecimaliValori = 2
        ' Each decimal setting follows the same rule. A missing key or a blank value keeps the
        ' default of 2. Otherwise Integer.Parse reads the value and tolerates surrounding spaces,
        ' so " 3 " gives 3, while non-numeric text throws out of the constructor. Appending ""
        ' turns a Nothing entry into an empty string before Trim.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") Then
            If (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If
        End If

        'Cerco il numero di decimali da utilizzare per stampare le quantità
        NumeroDecimaliQuantita = 2
        ' Same rule for quantities. A value of 0 prints quantities as whole numbers, rounded by
        ' the format string; the stored quantity itself is not changed.
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") Then
            If (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim() <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If
        End If

        'Cerco il numero di decimali da utilizzare per stampare gli sconti
        NumeroDecimaliSconti = 2
        ' Same rule for discounts. The count applies to each of the three discount percentages
        ' that are joined in the discount column.
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") Then
            If (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entry point. Builds and publishes the PDF for the invoice with the given key and returns the
    ''' file path encrypted by Utility.CryptData. It returns an empty string when anything raised in
    ''' this method fails, such as a missing invoice, a connection that will not open or the publish
    ''' step. Errors raised inside the builders are caught and logged there and never reach this
    ''' method.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' DBData reads the company's data; DBsys is the system database the page header is drawn
        ' from. Both are created before Try so that Finally can close them whatever happens.
        Dim DBData As New OdbcConnection
        Dim DBsys As New OdbcConnection

        Try
            'Apro il database
            DBData.ConnectionString = Login.DBAziendaString
            ' Opening happens inside Try, so a bad connection string or an unreachable database is
            ' logged and yields "".
            DBData.Open()
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            'Recupero la testata e l'intestatario originale
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            ' A key of zero or less in the returned header means the invoice was not found. The
            ' exception text is a message key; the Catch below logs it and the caller gets an
            ' empty string.
            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Loaded without addresses because here only its nation code matters; later it also
            ' serves the page footer and supplies the financial attributes used when due dates are
            ' computed. The body loads the same holder again, this time with its legal addresses.
            Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.AnagraficaSenzaIndirizzi)
            ' Nation code 0, meaning none set, and code 82 both select the "it" dictionary; any
            ' other nation selects "en". Example: a holder with nation 0 gets Italian labels, one
            ' with nation 5 gets English labels. The holder's own language field is used later,
            ' only for descriptions of coded values.
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            'Cerco il nome per il report e il path dove salvare
            Dim NomeReport As String
            ' The name is "FTV_", then the invoice number, an underscore, the raw yyyyMMdd date
            ' and ".pdf". Printing the same invoice again therefore produces the same file name.
            NomeReport = "FTV_" & TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura & ".pdf"
            Dim PathReport As String
            ' The file name is appended directly to the string CreatePath returns for the generic
            ' path.
            PathReport = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGenerico, "GENERIC", "", "", 0, "") & NomeReport

            'Creo il report
            Dim ReportFatture As New Report
            ' PDF fills the empty report in place. It and every builder below it catch their own
            ' errors, so control always comes back here and the report is published even when some
            ' parts failed to build.
            PDF(DBData, DBsys, ReportFatture, TestataFattura, Intestatario)

            'Pubblico il pdf
            ReportFatture.Publish(PathReport)

            'Chiudo il database
            DBData.Close()
            ' On the success path both connections are closed before the encryption, so Finally
            ' finds them closed and does nothing.
            DBsys.Close()

            'Cripto la variabile
            GeneraStampa = Utility.CryptData(PathReport)

        Catch ex As Exception
            ' Any failure in this method is logged with the user name and reported to the caller
            ' only as an empty string, so callers must test for "" rather than catch an exception.
            Utility.LogRecord(ex, Login.Utente)
            GeneraStampa = ""
        Finally
            ' Runs on both paths and closes only what is still open. This covers an exception
            ' thrown after the connections were opened but before the explicit Close calls.
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
            If DBsys.State <> System.Data.ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lays out the single page section: A4 portrait, an optional page header chosen by the company
    ''' print mode, the repeating page footer, and a container that receives the whole invoice body.
    ''' The connections and the report are passed ByRef but are never reassigned here.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Report As Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Recupero la sezione del documento e imposto l'orientamento
            Dim PageSection As Section.ISection
            ' One section holds the whole document; multi-page output comes from the tables inside
            ' it flowing onto further pages.
            PageSection = Report.AddSection()
            PageSection.PageSize = PageSizes.A4
            PageSection.PageOrientation = Siberix.Report.PageOrientation.Portrait

            'Controllo la modalità di stampa
            Dim Report_Factory As New PWKernel.Report(Login)
            Dim Modo As Object
            ' The mode comes from the company parameters of the login, not from the module
            ' parameters read in the constructor.
            Modo = Login.ParametriAziendali("MODALITASTAMPA")
            ' Only "MELLEVIA" and "OLMOEC" draw a page header. Any other value, including a
            ' missing one, leaves the pages without a header while the rest of the document is
            ' still built.
            Select Case Modo
                Case "MELLEVIA"
                    Report_Factory.Mellevia_Header_V(PageSection, DBsys)
                Case "OLMOEC"
                    Report_Factory.MelleviaEC_Header_V(PageSection, DBsys)
            End Select

            'Creo il footer
            PDF_Footer(PageSection, TestataFattura, Intestatario)

            'Aggiungo il contenitore dei dati
            Dim ContainerDati As Siberix.Report.IContainer
            ' The body goes into a named container on the section, and PDF_Body builds one outer
            ' table inside it.
            ContainerDati = PageSection.AddContainer("ContainerDati")
            PDF_Body(DBData, ContainerDati, TestataFattura, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the page footer, 20 units high and set to repeat, holding a 575-wide table with an
    ''' optional notice line, and sets the section's page numbering.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Recupero lo stile
            Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            'Creo il piè di pagina
            Dim ReportFooter As Section.IFooter = Section.AddFooter()
            ReportFooter.Repeat = True
            ReportFooter.Height = 20

            'Eventuale dicitura se è una copia conforme
            Dim RowData As Table.IRow
            Dim CellData As Siberix.Report.Table.ICell
            Dim TableData As Table.ITable
            TableData = ReportFooter.AddTable(10, 0)
            TableData.Width = New Siberix.Report.FixedWidth(575)
            ' The table's grey top border draws the separating line even when no notice row is
            ' added below it.
            TableData.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            ' The notice is printed only for holders with nation code 82 and for invoice dates not
            ' earlier than the one in the condition. DataFattura is compared as a yyyyMMdd number,
            ' so numeric order matches calendar order. For other invoices the footer table holds
            ' nothing but its top rule.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                RowData = TableData.AddRow
                CellData = RowData.AddCell
                CellData.Width = New RelativeWidth(80)
                Dim TextFooter As Text.IText
                TextFooter = CellData.AddText
                TextFooter.Alignment.Horizontal = Siberix.Report.Alignment.Near
                TextFooter.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextFooter.Style = StileTesto
                TextFooter.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If

            'Numero di pagina
            Dim ReportNumeriPagina As Section.PageNumbering
            ReportNumeriPagina = New Section.PageNumbering()
            ' The two placeholders receive the current page and the page count, so the second of
            ' three pages reads "Pagina 2 di 3". The template is fixed Italian text and is not
            ' taken from Language.
            ReportNumeriPagina.Template = "Pagina {0} di {1}"
            ReportNumeriPagina.Style = StileTesto
            ReportNumeriPagina.OffsetY = 9
            ' Numbering belongs to this section only and is not skipped on the first page.
            ReportNumeriPagina.Continue = False
            ReportNumeriPagina.SkipFirst = False
            Section.PageNumbering = ReportNumeriPagina

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the outer body table, full width, with spacing 20 at the top and sides and 5 at the
    ''' bottom. It then adds the data rows and, after them, the totals rows. Both steps add rows to
    ''' the same table, so the totals always follow the last item row.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Creo la tabella container
            Dim TabellaPrincipale As Table.ITable
            TabellaPrincipale = Container.AddTable()
            TabellaPrincipale.Width = New RelativeWidth(100)
            TabellaPrincipale.Spacings.Top = 20
            TabellaPrincipale.Spacings.Right = 20
            TabellaPrincipale.Spacings.Left = 20
            TabellaPrincipale.Spacings.Bottom = 5

            'Popolo la tabella con i dati
            Dim ListaImponibili As New Hashtable
            ' PDF_Body_Dati adds one row holding the heading and the item table. It must run
            ' before the footer call below, or the totals would appear above the items.
            PDF_Body_Dati(DBData, TabellaPrincipale, TestataFattura, ListaImponibili)

            'Aggiungo il footer
            PDF_Body_TabellaFooter(DBData, TabellaPrincipale, TestataFattura, ListaImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row to the outer table whose only cell holds an inner table with no spacing; the
    ''' heading becomes that table's repeating header and the item rows its body. The holder with
    ''' legal addresses and the sales causal are loaded first, and the method throws if either is
    ''' missing. In that case neither heading nor rows are drawn, and only the totals that PDF_Body
    ''' adds afterwards appear.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable)
        Try
            'Dati
            Dim RowData As Table.IRow
            Dim CellData As Table.ICell
            ' The outer row and its single cell exist only to host the inner table that carries
            ' both the repeating heading and the item rows.
            RowData = TablePrincipale.AddRow
            CellData = RowData.AddCell()
            Dim TableData As Table.ITable
            TableData = CellData.AddTable()
            TableData.Spacings.All = 0

            'Divido la stampa in Testata/RigheDoc

            'Testata doc: Recupero la struttura anagrafica dell'intestatario originale e la causale
            Dim IntestatarioOriginale As PWKernel.FunzioniElementi.AnagraficaElementi
            ' This copy includes the legal addresses, which the heading uses as the last fallback
            ' for the shipping address. It is the object that the heading and row builders receive
            ' as Intestatario.
            IntestatarioOriginale = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.AnagraficaConIndirizziLegali, False, True)
            ' An empty Codice is how a missing holder is detected. The message carries the holder
            ' key, so the log shows which holder it was.
            If (IntestatarioOriginale.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)
            Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita
            ' The causal decides the document title, whether labels say note or invoice, and
            ' whether line amounts are printed as zero.
            ObjCausale = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            ' Same check for the causal, with its code in the message.
            If (ObjCausale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
            ' Heading first, rows second: both write into TableData, the heading into its header
            ' area and the rows below it.
            PDF_Body_Dati_Intestazione(DBData, TableData, TestataFattura, IntestatarioOriginale, ObjCausale)

            'Righe del documento
            PDF_Body_Dati_RigheDoc(DBData, TableData, TestataFattura, ListaImponibili, IntestatarioOriginale, ObjCausale)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the repeating heading of the item table. The first row holds the document title on
    ''' the left (40%) and the billing and shipping addresses on the right (60%). A second table
    ''' stacked under it has three pairs of label and value rows: number, date, customer code,
    ''' causal, VAT number and fiscal code; then payment, delivery and shipping methods, parcels,
    ''' net and gross weight. Every label comes from Language with a fixed fallback.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            'Recupero il testo dell'intestazione
            Dim StileTesto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportBigBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim ReportNormal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim ReportSmall As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            Dim HeaderTable As Table.IHeader
            ' The heading goes into the inner table's header, not into a row, which is what makes
            ' it repeat with the items.
            HeaderTable = TablePrincipale.Header
            ' With Repeat set, the whole block is printed again at the top of each page the item
            ' table runs onto.
            HeaderTable.Repeat = True
            Dim Cella As Siberix.Report.Table.ICell
            Cella = HeaderTable.AddCell
            Dim Tab As Siberix.Report.Table.ITable
            Tab = Cella.AddTable
            Dim Row As Siberix.Report.Table.IRow
            Row = Tab.AddRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim CodiceDescrizione As String
            ' Scratch value shared by the causal, payment, delivery and shipping lookups; each use
            ' assigns it before reading it.
            CodiceDescrizione = ""

            '-----> CELLA SINISTRA
            Cell = Row.AddCell
            ' This 40 and the 60 given to the right-hand cell split the first heading row.
            Cell.Width = New RelativeWidth(40)
            Dim TabellaInterna As Table.ITable
            TabellaInterna = Cell.AddTable
            Dim sRow As Table.IRow
            sRow = TabellaInterna.AddRow
            Dim sCell As Table.ICell
            sCell = sRow.AddCell
            sCell.Width = New RelativeWidth(100)
            ' Top padding of 25 pushes the title down so it sits at the bottom of the left cell,
            ' in line with the addresses.
            sCell.Paddings.Top = 25
            sCell.Paddings.Left = 3  '20120504 aggiunta altezza colonna sinistra
            Dim sTxt As Siberix.Report.Text.IText
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            sTxt.Style = StileTesto
            ' Title precedence: a causal of type Nota always prints the credit-note title, even
            ' when the PreFattura flag is also set. Otherwise the flag selects the pre-invoice
            ' title, and failing both the plain invoice title is used.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Nota Then
                If Language.ContainsKey("htpdoc_notaaccredito") Then
                    sTxt.AddContent(Language("htpdoc_notaaccredito"))
                Else
                    sTxt.AddContent("NOTA ACCREDITO")
                End If
            ElseIf TestataFattura.PreFattura = True Then
                If Language.ContainsKey("htpdoc_prefatturavendita") Then
                    sTxt.AddContent(Language("htpdoc_prefatturavendita"))
                Else
                    sTxt.AddContent("PREFATTURA VENDITA")
                End If
            Else
                If Language.ContainsKey("htpdoc_fatturavendita") Then
                    sTxt.AddContent(Language("htpdoc_fatturavendita"))
                Else
                    sTxt.AddContent("FATTURA VENDITA")
                End If
            End If

            'Recupero la struttura anagrafica di chi è destinato a ricevere la fattura e di chi dovrà ricevere la merce
            Dim ClienteFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi
            ' A billing customer that cannot be loaded throws here, after the title was already
            ' added. The heading then keeps only the title, and the address and data blocks are
            ' skipped.
            ClienteFatturazione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.AnagraficaConIndirizziLegali, False, True)
            If (ClienteFatturazione.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            Dim ClienteSpedizione As PWKernel.FunzioniElementi.AnagraficaElementi
            ClienteSpedizione = Nothing
            ' RifClieSped may hold one code or several codes separated by commas. With exactly one
            ' code the shipping customer is loaded. An empty string also splits into one element,
            ' so it takes the same path. With several codes ClienteSpedizione stays Nothing, and
            ' the shipping cell uses the holder's address instead.
            Dim Clienti() As String = TestataFattura.RifClieSped.Split(",")
            If Clienti.Count = 1 Then
                ClienteSpedizione = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.AnagraficaConIndirizziLegali, False, True)
                ' If the single shipping code does not resolve, the billing customer stands in.
                ' Its company name is then used whenever a shipping address record has no
                ' description of its own.
                If (ClienteSpedizione.Codice & "").Trim = "" Then ClienteSpedizione = ClienteFatturazione
            End If

            '-----> CELLA DESTRA SUPERIORE
            'Indirizzo fatturazione e spedizione
            Cell = Row.AddCell
            Cell.Width = New RelativeWidth(60)
            TabellaInterna = Cell.AddTable
            sRow = TabellaInterna.AddRow
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            ' The right block is split 50/50: billing on the left, shipping on the right. Light
            ' grey rules box the small labels and, in the next row, the address texts.
            sCell.Width = New RelativeWidth(50)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            ' Labels are translated through Language; the fallbacks are lower-case Italian.
            If Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                sTxt.AddContent(Language("htpdoc_indirizzofatturazione"))
            Else
                sTxt.AddContent("indirizzo fatturazione")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(50)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_indirizzospedizione") Then
                sTxt.AddContent(Language("htpdoc_indirizzospedizione"))
            Else
                sTxt.AddContent("indirizzo spedizione")
            End If
            ' The second row of the block holds the two address texts, in 8-point regular style.
            sRow = TabellaInterna.AddRow
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(50)
            sCell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            ' With a specific billing address key, the cell prints four lines. First the address's
            ' own description, or the customer's company name when that description is empty. Then
            ' street and street number, then postal code, locality and province, and finally the
            ' nation description looked up in an_nazioni. Without a key, only the billing
            ' customer's company name is printed.
            If TestataFattura.IndirizzoClieFatt > 0 Then
                Dim AnagraficaIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
                AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)
                Dim RagioneSociale As String
                RagioneSociale = ""
                If AnagraficaIndirizzo.Descrizione <> "" Then
                    RagioneSociale = AnagraficaIndirizzo.Descrizione
                Else
                    RagioneSociale = ClienteFatturazione.RagioneSociale
                End If
                ' Lines are joined with Environment.NewLine, and street and number with ", ". An
                ' empty street therefore still prints ", " followed by the number.
                RagioneSociale = RagioneSociale & System.Environment.NewLine & AnagraficaIndirizzo.Via & ", " & AnagraficaIndirizzo.Civico
                RagioneSociale = RagioneSociale & System.Environment.NewLine & AnagraficaIndirizzo.CAP & " " & AnagraficaIndirizzo.Localita & " " & AnagraficaIndirizzo.Provincia
                ' The lookup result is joined with "", so a nation code with no description adds
                ' an empty last line instead of failing.
                RagioneSociale = RagioneSociale & System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzo.Nazione) & "")
                sTxt.AddContent(RagioneSociale)
            Else
                Dim RagioneSociale As String
                RagioneSociale = ClienteFatturazione.RagioneSociale
                sTxt.AddContent(RagioneSociale)
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(50)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            ' Shipping cell precedence. A single shipping customer with a shipping address key
            ' prints that address, named by its description or else by the shipping customer.
            ' Otherwise the holder's first legal address is used, named the same way. Failing
            ' both, only the holder's company name is printed, followed by a line break.
            If Clienti.Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                Dim AnagraficaIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
                AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim RagioneSociale As String
                RagioneSociale = ""
                If AnagraficaIndirizzo.Descrizione <> "" Then
                    RagioneSociale = AnagraficaIndirizzo.Descrizione
                Else
                    RagioneSociale = ClienteSpedizione.RagioneSociale
                End If
                RagioneSociale = RagioneSociale & System.Environment.NewLine & AnagraficaIndirizzo.Via & ", " & AnagraficaIndirizzo.Civico
                RagioneSociale = RagioneSociale & System.Environment.NewLine & AnagraficaIndirizzo.CAP & " " & AnagraficaIndirizzo.Localita & " " & AnagraficaIndirizzo.Provincia
                RagioneSociale = RagioneSociale & System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzo.Nazione) & "")
                sTxt.AddContent(RagioneSociale)
            ElseIf Intestatario.Indirizzi.Count > 0 Then
                Dim AnagraficaIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo
                ' Indirizzi(0) is the first legal address PrelevaAnagraficaElementi returned; any
                ' further addresses are ignored.
                AnagraficaIndirizzo = CType(Intestatario.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                Dim RagioneSociale As String
                RagioneSociale = ""
                If AnagraficaIndirizzo.Descrizione <> "" Then
                    RagioneSociale = AnagraficaIndirizzo.Descrizione
                Else
                    RagioneSociale = Intestatario.RagioneSociale
                End If
                RagioneSociale = RagioneSociale & System.Environment.NewLine & AnagraficaIndirizzo.Via & ", " & AnagraficaIndirizzo.Civico
                RagioneSociale = RagioneSociale & System.Environment.NewLine & AnagraficaIndirizzo.CAP & " " & AnagraficaIndirizzo.Localita & " " & AnagraficaIndirizzo.Provincia
                RagioneSociale = RagioneSociale & System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", AnagraficaIndirizzo.Nazione) & "")
                sTxt.AddContent(RagioneSociale)
            Else
                Dim RagioneSociale As String
                RagioneSociale = Intestatario.RagioneSociale & System.Environment.NewLine
                sTxt.AddContent(RagioneSociale)
            End If

            ' A second table added to the same header cell stacks below the title and address row.
            ' Its label and value rows share the widths 15, 15, 15, 25, 15 and 15, which add up to
            ' 100.
            TabellaInterna = Cella.AddTable
            '-- Numero fattura - Fatturato a 
            sRow = TabellaInterna.AddRow
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            ' The number and date labels switch to the note wording on the same causal test as the
            ' title, so a credit note never shows invoice labels.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Nota Then
                If Language.ContainsKey("htpdoc_numeronota") Then '"NUMERO NOTA"
                    sTxt.AddContent(Language("htpdoc_numeronota"))
                Else
                    sTxt.AddContent("NUMERO NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_numerofattura") Then '"NUMERO FATTURA"
                    sTxt.AddContent(Language("htpdoc_numerofattura"))
                Else
                    sTxt.AddContent("NUMERO FATTURA")
                End If
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.Nota Then
                If Language.ContainsKey("htpdoc_datanota") Then '"DATA NOTA"
                    sTxt.AddContent(Language("htpdoc_datanota"))
                Else
                    sTxt.AddContent("DATA NOTA")
                End If
            Else
                If Language.ContainsKey("htpdoc_datafattura") Then '"DATA FATTURA"
                    sTxt.AddContent(Language("htpdoc_datafattura"))
                Else
                    sTxt.AddContent("DATA FATTURA")
                End If
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_cliente") Then '"CLIENTE"
                sTxt.AddContent(Language("htpdoc_cliente"))
            Else
                sTxt.AddContent("CLIENTE")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(25.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_causale") Then '"CAUSALE"
                sTxt.AddContent(Language("htpdoc_causale"))
            Else
                sTxt.AddContent("CAUSALE")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_partitaiva") Then '"P.IVA"
                sTxt.AddContent(Language("htpdoc_partitaiva"))
            Else
                sTxt.AddContent("P.IVA")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_codicefiscale") Then '"COD.FIS."
                sTxt.AddContent(Language("htpdoc_codicefiscale"))
            Else
                sTxt.AddContent("COD.FIS.")
            End If

            sRow = TabellaInterna.AddRow
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportBold
            ' The number is printed as stored, without formatting.
            sTxt.AddContent(TestataFattura.NumeroFattura)
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportBold
            ' The yyyyMMdd date is printed again as dd/MM/yyyy. IsDate guards ParseExact, which
            ' would throw on a bad value; when the date is not valid, a single space is written
            ' instead.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                sTxt.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy"))
            Else
                sTxt.AddContent(" ")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            ' This column shows the holder's code from the header, not its name.
            sTxt.AddContent(TestataFattura.IntestatarioOriginale)
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(25.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            ' Causal description lookup, the same three-step rule used for the payment, delivery
            ' and shipping methods. The description in the holder's language from FunzioniLingue
            ' is used if it is not empty. Otherwise the description GetCodeValue finds in the code
            ' table is used, and a single space is printed when the header has no code at all.
            If (TestataFattura.Causale & "").Trim <> "" Then
                CodiceDescrizione = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_causaliven", TestataFattura.Causale, Intestatario.Lingua, True) & "").Trim
                If CodiceDescrizione <> "" Then
                    sTxt.AddContent(CodiceDescrizione)
                Else
                    sTxt.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, , , True) & "").ToString)
                End If
            Else
                sTxt.AddContent(" ")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            ' The VAT number and the fiscal code are printed only when their text is neither empty
            ' nor "0"; otherwise the cell holds a single space.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                sTxt.AddContent(Intestatario.PartitaIVA)
            Else
                sTxt.AddContent(" ")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                sTxt.AddContent(Intestatario.CodiceFiscale)
            Else
                sTxt.AddContent(" ")
            End If

            sRow = TabellaInterna.AddRow
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            ' The second label row uses the widths 20, 20, 20, 10, 15 and 15, which again add up
            ' to 100.
            sCell.Width = New RelativeWidth(20.0F)
            sCell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_modalitapagamento") Then '"MODALITA PAGAMENTO"
                sTxt.AddContent(Language("htpdoc_modalitapagamento"))
            Else
                sTxt.AddContent("MODALITA' DI PAGAMENTO")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(20.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_modalitaconsegna") Then '"MODALITA CONSEGNA"
                sTxt.AddContent(Language("htpdoc_modalitaconsegna"))
            Else
                sTxt.AddContent("MODALITA CONSEGNA")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(20.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_modalitaspedizione") Then '"MODALITA SPEDIZIONE"
                sTxt.AddContent(Language("htpdoc_modalitaspedizione"))
            Else
                sTxt.AddContent("MODALITA SPEDIZIONE")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(10.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_colli") Then '"N. COLLI"
                sTxt.AddContent(Language("htpdoc_colli"))
            Else
                sTxt.AddContent("N. COLLI")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_pesonetto") Then '"PESO NETTO"
                sTxt.AddContent(Language("htpdoc_pesonetto"))
            Else
                sTxt.AddContent("PESO NETTO")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportSmall
            If Language.ContainsKey("htpdoc_pesolordo") Then '"PESO LORDO"
                sTxt.AddContent(Language("htpdoc_pesolordo"))
            Else
                sTxt.AddContent("PESO LORDO")
            End If

            sRow = TabellaInterna.AddRow
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(20.0F)
            ' The bottom rules on this last value row close the heading box.
            sCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            ' A blank payment code prints a single space. Otherwise the same
            ' language-then-code-table lookup as for the causal applies, and the same holds for
            ' delivery and shipping below.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                CodiceDescrizione = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modpag", TestataFattura.ModalitaPagamento, Intestatario.Lingua, True) & "").Trim
                If CodiceDescrizione <> "" Then
                    sTxt.AddContent(CodiceDescrizione)
                Else
                    sTxt.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, , , True) & "").ToString)
                End If
            Else
                sTxt.AddContent(" ")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(20.0F)
            sCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                CodiceDescrizione = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modcons", TestataFattura.ModalitaConsegna, Intestatario.Lingua, True) & "").Trim
                If CodiceDescrizione <> "" Then
                    sTxt.AddContent(CodiceDescrizione)
                Else
                    sTxt.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, , , True) & "").ToString)
                End If
            Else
                sTxt.AddContent(" ")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(20.0F)
            sCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            sTxt.Style = ReportNormal
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                CodiceDescrizione = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, Intestatario.Lingua, True) & "").Trim
                If CodiceDescrizione <> "" Then
                    sTxt.AddContent(CodiceDescrizione)
                Else
                    sTxt.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, , , True) & "").ToString)
                End If
            Else
                sTxt.AddContent(" ")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(10.0F)
            sCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            sTxt.Style = ReportNormal
            ' Parcels print with no decimals and with thousand separators; zero or negative counts
            ' leave the cell blank.
            If TestataFattura.Colli > 0 Then
                sTxt.AddContent(TestataFattura.Colli.ToString("N0"))
            Else
                sTxt.AddContent(" ")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            sTxt.Style = ReportNormal
            ' Net weight prints with two decimals followed by " KG"; zero or less leaves the cell
            ' blank.
            If TestataFattura.PesoNetto > 0 Then
                sTxt.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            Else
                sTxt.AddContent(" ")
            End If
            sCell = sRow.AddCell
            sCell.Paddings.Vertical = 2
            sCell.Paddings.Horizontal = 3
            sCell.Width = New RelativeWidth(15.0F)
            sCell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            sCell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            sTxt = sCell.AddText
            sTxt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            sTxt.Style = ReportNormal
            ' The gross figure printed is PesoLordo plus PesoPallet, shown only when PesoLordo is
            ' positive. Example: 100 and 20 give "120.00 KG", with separators from the current
            ' culture.
            If TestataFattura.PesoLordo > 0 Then
                sTxt.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2") & " KG")
            Else
                sTxt.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a second row to the outer table holding the item table, with vertical spacing 3 and a
    ''' grey top rule. The table gets the column header, all rows and notes, the divider and a
    ''' closing row. Every row builder in this class repeats the same seven column widths 50, 5, 10,
    ''' 10, 10, 10, 5, so a change to one column must be made in all of them to keep the rules
    ''' aligned.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            'Dati 
            Dim RowData As Table.IRow
            Dim CellData As Table.ICell
            RowData = TablePrincipale.AddRow
            CellData = RowData.AddCell()
            Dim TableData As Table.ITable
            TableData = CellData.AddTable()
            ' The vertical spacing of 3 separates the item table from the heading above it.
            TableData.Spacings.Vertical = 3
            TableData.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)  '20120504 bordo superiore riga articoli
            'AGGIUNTA TESTATA RIGHE
            PDF_Body_Dati_RigheDoc_Header(TableData)
            'aggiunta righe-------------------->LISTA RIGHE
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableData, TestataFattura, ListaImponibili, Intestatario, ObjCausale)

            'Aggiungi delle divisioni
            PDF_Body_Divider(TableData)

            'Riga di chiusura della tabella
            RowData = TableData.AddRow
            ' The closing row gives each column a bottom rule, so the column lines end in a box
            ' under the last item.
            CellData = RowData.AddCell
            CellData.Width = New RelativeWidth(50)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            Dim GroupData As Siberix.Report.IGroup
            GroupData = CellData.AddGroup
            Dim StretcherData As Siberix.Report.IStretcher
            StretcherData = GroupData.AddStretcher
            ' The first cell holds a group with a stretcher whose clearance is 70; the other cells
            ' carry only borders.
            StretcherData.Clearance = 70

            CellData = RowData.AddCell
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(5)

            CellData = RowData.AddCell
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)

            CellData = RowData.AddCell
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)

            CellData = RowData.AddCell
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)

            CellData = RowData.AddCell
            CellData.Width = New RelativeWidth(10)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)

            CellData = RowData.AddCell
            CellData.Width = New RelativeWidth(5)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the repeating column header of the item table: seven bold cells on a light grey
    ''' background (RGB 242, 242, 242), with the same widths as the data rows. The "um" heading is
    ''' fixed text; the other six headings come from Language with fallbacks.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Table.ITable)
        Try
            'Header della tabella
            Dim StileHeader As Siberix.Report.Text.Style
            StileHeader = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim BrushHeader As Siberix.Graphics.Brush
            ' A single brush object is shared by all seven header cells.
            BrushHeader = New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(242, 242, 242))

            Dim HeaderTable As Table.IHeader
            HeaderTable = TablePrincipale.Header
            ' Repeat makes the column titles reappear at the top of each page the item rows run
            ' onto.
            HeaderTable.Repeat = True
            Dim Cella As Siberix.Report.Table.ICell
            Cella = HeaderTable.AddCell
            Dim Tab As Siberix.Report.Table.ITable
            Tab = Cella.AddTable
            Tab.Spacings.All = 0
            Dim Row As Siberix.Report.Table.IRow
            Row = Tab.AddRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Txt As Siberix.Report.Text.IText

            Cell = Row.AddCell
            Cell.Background.Brush = BrushHeader  '20120504 sfondo grigio
            Cell.Width = New RelativeWidth(50)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = Cell.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Txt.Style = StileHeader
            If Language.ContainsKey("htpdoc_articolo") Then
                Txt.AddContent(Language("htpdoc_articolo"))
            Else
                Txt.AddContent("articolo")
            End If

            Cell = Row.AddCell
            Cell.Background.Brush = BrushHeader   '20120504 sfondo grigio
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = Cell.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Txt.Style = StileHeader
            ' The unit-of-measure heading is not translated.
            Txt.AddContent("um")

            Cell = Row.AddCell
            Cell.Background.Brush = BrushHeader   '20120504 sfondo grigio
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = Cell.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Txt.Style = StileHeader
            If Language.ContainsKey("htpdoc_quantita") Then
                Txt.AddContent(Language("htpdoc_quantita"))
            Else
                Txt.AddContent("quantità")
            End If

            Cell = Row.AddCell
            Cell.Background.Brush = BrushHeader   '20120504 sfondo grigio
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = Cell.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Txt.Style = StileHeader
            If Language.ContainsKey("htpdoc_prezzo") Then
                Txt.AddContent(Language("htpdoc_prezzo"))
            Else
                Txt.AddContent("prezzo")
            End If

            Cell = Row.AddCell
            Cell.Background.Brush = BrushHeader  '20120504 sfondo grigio
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = Cell.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Txt.Style = StileHeader
            If Language.ContainsKey("htpdoc_sconti") Then
                Txt.AddContent(Language("htpdoc_sconti"))
            Else
                Txt.AddContent("sconti")
            End If

            Cell = Row.AddCell
            Cell.Background.Brush = BrushHeader   '20120504 sfondo grigio
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(10)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = Cell.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Txt.Style = StileHeader
            If Language.ContainsKey("htpdoc_importonetto") Then
                Txt.AddContent(Language("htpdoc_importonetto"))
            Else
                Txt.AddContent("importo netto")
            End If

            Cell = Row.AddCell
            Cell.Background.Brush = BrushHeader   '20120504 sfondo grigio
            Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(5)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = Cell.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Txt.Style = StileHeader
            If Language.ContainsKey("htpdoc_iva") Then
                Txt.AddContent(Language("htpdoc_iva"))
            Else
                Txt.AddContent("iva")
            End If
            TablePrincipale.Header.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a separator row in bold italic naming the delivery note that the following item rows
    ''' come from. The DDT header is loaded first; if it is not found, the exception is thrown
    ''' before AddRow, so no row appears at all.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal ChiaveDDT As Integer)
        Try
            'Recupero il DDT
            Dim Funzioni As New PWKernel.FunzioniDDTVendita(Login)
            ' A separate DDT helper is created on each call, which means once for each change of
            ' DDT in the row loop.
            Dim DDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita
            DDT = Funzioni.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
            If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

            Dim StileTesto As Siberix.Report.Text.Style
            StileTesto = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' The italic style is made bold afterwards, giving bold italic text that stands apart
            ' from the plain italic item rows.
            StileTesto.Font.Bold = True
            Dim RowData As Table.IRow
            RowData = Table.AddRow

            'Codice
            Dim CellData As Table.ICell
            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(50)
            CellData.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Top = 8
            CellData.Paddings.Bottom = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Txt As Siberix.Report.Text.IText
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Txt.Style = StileTesto
            Dim TestoRiferimento As String
            TestoRiferimento = ""
            ' The label comes from "htpdoc_riferimentiddt" when present and is "Nostra DDT"
            ' otherwise; "htpdoc_del" likewise replaces "Del".
            If Language.ContainsKey("htpdoc_riferimentiddt") Then
                TestoRiferimento = Language("htpdoc_riferimentiddt")
            Else
                TestoRiferimento = "Nostra DDT"
            End If
            ' Text layout: the label, ": ", a space, the number, a space, the word for "of", a
            ' space and the date. Example with the fallback words and DDT number 42: "Nostra DDT:
            ' 42 Del " followed by the date as dd/MM/yyyy, with two spaces after the colon.
            TestoRiferimento = TestoRiferimento & ": "
            TestoRiferimento = TestoRiferimento & " " & DDT.NumeroDDT & " "

            If Language.ContainsKey("htpdoc_del") Then
                TestoRiferimento = TestoRiferimento & Language("htpdoc_del")
            Else
                TestoRiferimento = TestoRiferimento & "Del"
            End If
            ' DataDDT must be a valid yyyyMMdd value. There is no IsDate check here, so a bad
            ' value throws after the row and its first cell were added, and the other six cells of
            ' this row are never built.
            TestoRiferimento = TestoRiferimento & " " & Date.ParseExact(DDT.DataDDT, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")
            Txt.AddContent(TestoRiferimento)

            'Unità di misura
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(5)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Txt.Style = StileTesto
            ' The six remaining cells carry no content, only the column rules, so the separator
            ' row lines up with the item columns.
            Txt.AddContent(" ")

            'Quantità
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

            'Prezzo
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

            'Sconti
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

            'Netto
            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(10)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

            'Iva
            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(5)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an italic separator row for the external references of an item row. The text is the
    ''' label and ": ", then, if Riferimenti is not blank, the references and a space. When
    ''' DataRiferimenti is also a valid date, " del " and that date follow. Example: references "ORD
    ''' 7" with a valid date give "Riferimenti: ORD 7  del " followed by dd/MM/yyyy.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim StileTesto As Siberix.Report.Text.Style
            StileTesto = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim RowData As Table.IRow
            RowData = Table.AddRow

            'Codice
            Dim CellData As Table.ICell
            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(50)
            CellData.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Top = 8
            CellData.Paddings.Bottom = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Txt As Siberix.Report.Text.IText
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Txt.Style = StileTesto
            Dim TestoRiferimento As String
            TestoRiferimento = ""
            If Language.ContainsKey("htpdoc_riferimenti") Then
                TestoRiferimento = Language("htpdoc_riferimenti")
            Else
                TestoRiferimento = "Riferimenti"
            End If
            TestoRiferimento = TestoRiferimento & ": "
            ' Blank or Nothing references leave only the label and the colon, and the date is
            ' skipped even if it is valid.
            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                TestoRiferimento = TestoRiferimento & RigaFattura.Riferimenti
                TestoRiferimento = TestoRiferimento & " "
                ' Unlike in the DDT row, the date here is checked with IsDate first, so a missing
                ' or invalid date just drops the " del " part.
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    TestoRiferimento = TestoRiferimento & " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy")
                End If
            End If
            Txt.AddContent(TestoRiferimento)

            'Unità di misura
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(5)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Txt.Style = StileTesto
            Txt.AddContent(" ")

            'Quantità
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

            'Prezzo
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

            'Sconti
            CellData = RowData.AddCell()
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

            'Netto
            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(10)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

            'Iva
            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(5)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Txt.Style = StileTesto
            Txt.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one note row: the text goes in the 50% description cell in 7-point italic, and the
    ''' other six cells stay empty with their column rules.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Nota(ByRef Table As Table.ITable, ByVal TestoNota As String, ByRef PrimaNota As Boolean)
        Try
            Dim StileTesto As Siberix.Report.Text.Style
            StileTesto = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim RowData As Table.IRow = Nothing
            Dim CellData As Table.ICell = Nothing
            Dim Txt As Siberix.Report.Text.IText = Nothing

            'Aggiunge la riga
            RowData = Table.AddRow

            'Aggiungi cella del testo
            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(50)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Txt.Style = StileTesto
            ' The note is added with AddContent, so it appears as plain text, unlike row notes,
            ' which are added as rich content.
            Txt.AddContent(TestoNota)

            'UM ------------------------------------------------------------------------------------------
            CellData = RowData.AddCell()
            CellData.Paddings.Vertical = 3
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(5)

            ' Qta ----------------------------------------------------------------------------------------
            CellData = RowData.AddCell()
            CellData.Paddings.Vertical = 3
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)

            'Prezzo --------------------------------------------------------------------------------------
            CellData = RowData.AddCell()
            CellData.Paddings.Vertical = 3
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)

            'Sconti --------------------------------------------------------------------------------------
            CellData = RowData.AddCell()
            CellData.Paddings.Vertical = 3
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Width = New RelativeWidth(10)

            'Netto ---------------------------------------------------------------------------------------
            CellData = RowData.AddCell()
            CellData.Paddings.Vertical = 3
            CellData.Width = New RelativeWidth(10)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)

            'Annotazione IVA o non IVA -------------------------------------------------------------------
            CellData = RowData.AddCell()
            CellData.Paddings.Vertical = 3
            CellData.Width = New RelativeWidth(5)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the body of the item table in a fixed order: heading notes; then, for each invoice
    ''' row, any DDT separator, any references separator, the item row itself and its own notes;
    ''' then end-of-document notes; and finally one row per down payment. Notes and rows are read
    ''' once at the start. Separators depend on the previous row, so the order
    ''' RecuperaRigheFatturaVendita returns is the order printed.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            'Imposta i font per le note e per le descrizioni delle righe
            Dim StileNote As Siberix.Report.Text.Style
            ' Two styles: 7-point regular for the customer-reference line under stock articles,
            ' and 8-point italic for the item rows and the down payments.
            StileNote = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            Dim StileTesto As Siberix.Report.Text.Style
            StileTesto = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            'Aggiunge le note
            Dim RowData As Table.IRow = Nothing
            Dim CellData As Table.ICell = Nothing
            Dim Txt As Siberix.Report.Text.IText = Nothing
            Dim Primanota As Boolean = True
            Dim DocNote As ArrayList
            ' Both internal and public notes are fetched. The loops below keep only notes whose
            ' FATTURA field is "true", ignoring case and spaces.
            DocNote = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NoteInterneEPubbliche)

            'Scorro le note inserendo tutte quelle che devono comparire
            ' -> Prima inserisco tutte le righe
            For Each CurrentNote As PWKernel.FunzioniCommenti.Nota In DocNote
                'Se è una annotazione valida la inserisco nella stampa
                If (CurrentNote.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" AndAlso (CurrentNote.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" AndAlso (CurrentNote.CampiCodice.Item("TIPONOTA") <> PWKernel.FunzioniCommenti.TipoNota.Progressiva) Then
                    'Prima posizione
                    PDF_Body_RigheDoc_Dati_Nota(Table, CurrentNote.Nota, Primanota)
                End If
            Next
            ' Heading notes print in two passes over the same list: non-progressive notes first,
            ' then progressive ones, each pass keeping the order of the list. At the end of the
            ' document the two kinds come in the opposite order.
            For Each CurrentNote As PWKernel.FunzioniCommenti.Nota In DocNote
                'Se è una annotazione valida la inserisco nella stampa
                If (CurrentNote.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" AndAlso (CurrentNote.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" AndAlso CurrentNote.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.Progressiva Then
                    'Prima posizione
                    PDF_Body_RigheDoc_Dati_Nota(Table, CurrentNote.Nota, Primanota)
                End If
            Next
            ' State carried from row to row: the DDT key of the previous row, as text, and the
            ' previous row's references and reference date. Focus starts as "", which no key's
            ' text equals, so the first row always counts as a change.
            Dim Focus As String
            Dim FocusRiferimento As String
            Dim FocusDataRiferimento As Integer
            Focus = ""
            FocusRiferimento = ""
            FocusDataRiferimento = 0
            'Prendo le righe di tutta la fattura di vendita
            Dim RigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, , True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ImportaGliArticoli)
            'Variabili locali che serviranno per pompare i riferimenti esterni sulle singole righe
            Dim ReferenzaRiga As New PWKernel.FunzioniFattureVendita.ReferenzaRiga
            Dim CodiceReferenza As String
            CodiceReferenza = ""
            'Scorro le righe della fattura
            For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In RigheFattura

                'Aggiungo la riga di descrizione del ddt di provenienza se sto inserendo una riga con questo ddt di provenienza
                If Focus <> RigaFattura.ChiaveDDT.ToString Then
                    Focus = RigaFattura.ChiaveDDT.ToString
                    ' A separator is added only when the key changes to a positive value. Example:
                    ' rows with DDT keys 5, 5, 0, 7 get a separator before the first row and
                    ' before the fourth row only; the change to 0 updates Focus without printing
                    ' anything.
                    If Integer.Parse(Focus) > 0 Then PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, CInt(Focus))
                End If

                'Aggiungo il riferimento della fattura se sto inserendo una riga con un riferimento fattura
                If RigaFattura.Riferimenti <> FocusRiferimento OrElse RigaFattura.DataRiferimenti <> FocusDataRiferimento Then
                    PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                End If
                FocusRiferimento = RigaFattura.Riferimenti
                FocusDataRiferimento = RigaFattura.DataRiferimenti

                'Inserisce la riga dell'articolo
                RowData = Table.AddRow
                CellData = RowData.AddCell()
                CellData.Width = New RelativeWidth(50)
                CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Top = 5
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Txt = CellData.AddText
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
                Txt.Style = StileTesto
                'Inserisce la descrizione
                Select Case RigaFattura.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloGestioneMagazzino, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloOrdini
                        Txt.AddContent(RigaFattura.Prodotto & " - " & RigaFattura.DescrizioneProdotto)
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.LavoroEsterno
                        Txt.AddContent(RigaFattura.DescrizioneProdotto)
                End Select

                'Scrive l'eventuale referenza
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloGestioneMagazzino Then

                    'Cerco la referenza della riga
                    CodiceReferenza = ""

                    ' Only stock-article rows look up a customer reference, with one call per row.
                    ' The reference is printed under the description, in the smaller note style,
                    ' only when it is not blank and differs from the product code. It is written
                    ' as a line break, the "your code" label, ": " and the code; otherwise an
                    ' empty text is added.
                    ReferenzaRiga = FunzioniFattureVendita.RecuperaReferenzaRiga(DBData, RigaFattura.Chiave)

                    ' Se c'è la scrivo dentro la descrizione
                    Txt = CellData.AddText
                    Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
                    Txt.Style = StileNote
                    Txt.Paddings.Bottom = 2
                    ' Example: product "A100" with reference "A100" prints nothing extra. With
                    ' reference "X9" it prints a new line, "Vs. codice: X9" or the translated
                    ' label, and another new line; the fallback label starts with a space.
                    If (ReferenzaRiga.CodiceReferenza & "").Trim <> "" AndAlso ReferenzaRiga.CodiceReferenza.Trim <> RigaFattura.Prodotto.Trim Then
                        CodiceReferenza = CodiceReferenza & System.Environment.NewLine
                        If Language.ContainsKey("report_yourcode") Then
                            CodiceReferenza = CodiceReferenza & Language("report_yourcode")
                        Else
                            CodiceReferenza = CodiceReferenza & " Vs. codice"
                        End If
                        CodiceReferenza = CodiceReferenza & ": " & ReferenzaRiga.CodiceReferenza
                        CodiceReferenza = CodiceReferenza & System.Environment.NewLine
                    End If
                    Txt.AddContent(CodiceReferenza)
                End If

                'Unità di misura
                CellData = RowData.AddCell()
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Width = New RelativeWidth(5)
                CellData.Paddings.Top = 5
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' The unit of measure is shown only for stock articles and external work.
                If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloGestioneMagazzino OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.LavoroEsterno Then
                    Txt = CellData.AddText
                    Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Txt.Style = StileTesto
                    Txt.AddContent(RigaFattura.UnitaMisura)
                End If

                'Quantità
                CellData = RowData.AddCell()
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Width = New RelativeWidth(10)
                CellData.Paddings.Top = 5
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' Lot rows show only their description: quantity, price, discounts, amount and VAT
                ' code are all left empty.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lotto Then
                    Txt = CellData.AddText
                    Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    Txt.Style = StileTesto
                    ' Example: with NumeroDecimaliQuantita at 3, a quantity of 2.5 prints as
                    ' 2.500, with the current culture's separators.
                    Txt.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
                End If

                'Prezzo
                CellData = RowData.AddCell()
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Width = New RelativeWidth(10)
                CellData.Paddings.Top = 5
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Txt = CellData.AddText
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Txt.Style = StileTesto
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lotto Then
                    ' The price follows NumeroDecimaliValori, unlike the line amount, which always
                    ' uses two decimals.
                    Txt.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
                End If

                'Sconto
                CellData = RowData.AddCell()
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Width = New RelativeWidth(10)
                CellData.Paddings.Top = 5
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Txt = CellData.AddText
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Txt.Style = StileTesto
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lotto Then
                    Dim Sconti As String = ""
                    ' Only non-zero discounts are printed, joined by commas. Example: with Sconto1
                    ' 10, Sconto2 5, Sconto3 0 and two decimals, the cell reads "10.00%,5.00%".
                    ' When Sconto1 is 0 but Sconto2 is not, the text starts with Sconto2.
                    If RigaFattura.Sconto1 <> 0 Then Sconti = Sconti & RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                    If RigaFattura.Sconto2 <> 0 Then Sconti = Sconti & If(Sconti = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                    If RigaFattura.Sconto3 <> 0 Then Sconti = Sconti & If(Sconti = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                    Txt.AddContent(Sconti)
                End If

                'Netto
                CellData = RowData.AddCell()
                CellData.Width = New RelativeWidth(10)
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Top = 5
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Txt = CellData.AddText
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Txt.Style = StileTesto
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lotto Then
                    ' Amount precedence. A causal with InvertiImportoImposta prints 0.00 on every
                    ' row, gifts included. Otherwise a gift row prints the "omaggio" label, and
                    ' any other row prints VaTot rounded to two decimals. Math.Round rounds halves
                    ' to even by default, so 1.125 prints as 1.12.
                    If ObjCausale.InvertiImportoImposta Then
                        Txt.AddContent(Math.Round(0D, 2).ToString("N2"))
                    ElseIf RigaFattura.Omaggio Then
                        Txt.AddContent(If(Language.ContainsKey("omaggio"), Language("omaggio"), "omaggio"))
                    Else
                        ' The amount is read from VaTot; quantity, price and discounts are not
                        ' recomputed here.
                        Txt.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N2"))
                    End If
                End If

                'Annotazioni IVA
                CellData = RowData.AddCell()
                CellData.Width = New RelativeWidth(5)
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Top = 5
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Txt = CellData.AddText
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Txt.Style = StileTesto
                ' The VAT code is printed as stored on the row, centred in the narrow last column.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lotto Then Txt.AddContent(RigaFattura.CodiceIva)

                'Aggiunge le note della riga
                PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(DBData, Table, RigaFattura)
            Next

            'Aggiunge le note di fondo documento
            Primanota = True
            ' End-of-document notes are those with POSIZIONE "FONDO". Progressive ones come first
            ' in this pass and non-progressive ones in the next, the reverse of the heading order.
            For Each CurrentNote As PWKernel.FunzioniCommenti.Nota In DocNote
                'Se la nota è a fondo documento
                If (CurrentNote.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" AndAlso (CurrentNote.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" AndAlso CurrentNote.CampiCodice.Item("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.Progressiva Then
                    PDF_Body_RigheDoc_Dati_Nota(Table, CurrentNote.Nota, Primanota)
                End If
            Next
            Primanota = True
            For Each CurrentNote As PWKernel.FunzioniCommenti.Nota In DocNote
                'Se la nota è a fondo documento
                If (CurrentNote.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" AndAlso (CurrentNote.CampiCodice.Item("FATTURA") & "").ToString.Trim.ToLower = "true" AndAlso CurrentNote.CampiCodice.Item("TIPONOTA") <> PWKernel.FunzioniCommenti.TipoNota.Progressiva Then
                    PDF_Body_RigheDoc_Dati_Nota(Table, CurrentNote.Nota, Primanota)
                End If
            Next

            'Scrive gli acconti in dt_fatven_acco
            Dim SqlAcconti As String
            ' Down payments are read from dt_fatven_acco by invoice key, and each one becomes its
            ' own row after the notes.
            SqlAcconti = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave

            Dim cmdAcconti As New OdbcCommand(SqlAcconti, DBData)
            Dim daAcconti As New OdbcDataAdapter(cmdAcconti)
            Dim tbAcconti As New DataTable

            ' An invoice with no down payments fills an empty table and adds no rows.
            daAcconti.Fill(tbAcconti)

            For Each rowAcconti As Object In tbAcconti.Rows

                ' Down-payment rows mirror the note rows: text in the first cell, and the six
                ' other cells empty with their rules.
                RowData = Table.AddRow
                CellData = RowData.AddCell()
                CellData.Width = New RelativeWidth(50)
                CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Txt = CellData.AddText
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
                Txt.Style = StileTesto
                'Inserisce la descrizione
                Txt.AddContent("Già pagato con acconto in data " & Date.ParseExact(rowAcconti("DATA"), "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(rowAcconti("VALORE")).ToString("N"))

                'UM ------------------------------------------------------------------------------------------
                CellData = RowData.AddCell()
                CellData.Paddings.Vertical = 3
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Width = New RelativeWidth(5)

                ' Qta ----------------------------------------------------------------------------------------
                CellData = RowData.AddCell()
                CellData.Paddings.Vertical = 3
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Width = New RelativeWidth(10)

                'Prezzo --------------------------------------------------------------------------------------
                CellData = RowData.AddCell()
                CellData.Paddings.Vertical = 3
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Width = New RelativeWidth(10)

                'Sconti --------------------------------------------------------------------------------------
                CellData = RowData.AddCell()
                CellData.Paddings.Vertical = 3
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Width = New RelativeWidth(10)

                'Netto ---------------------------------------------------------------------------------------
                CellData = RowData.AddCell()
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Vertical = 3
                CellData.Width = New RelativeWidth(10)

                'Annotazione IVA o non IVA -------------------------------------------------------------------
                CellData = RowData.AddCell()
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Vertical = 3
                CellData.Width = New RelativeWidth(5)

            Next


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the notes attached to one invoice row, each as its own row, indented by a left
    ''' padding of 8 under the item and set in 7-point italic. A note is printed only when
    ''' RIPORTASUFATTURA is "true", ignoring case and spaces, and its type is not TipoNota.Interna.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            'Imposta il font per le note delle righe
            Dim StileTesto As Siberix.Report.Text.Style
            StileTesto = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim RowData As Table.IRow
            Dim CellData As Table.ICell
            Dim Txt As Siberix.Report.Text.IText

            'Aggiungo le note
            For Each CurrentNote As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' Prefixing "0" ensures the text compared with TipoNota.Interna is never empty: a
                ' Nothing or empty TIPONOTA becomes "0".
                If (CurrentNote.CampiCodice.Item("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & CurrentNote.CampiCodice.Item("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.Interna Then

                    'Aggiungo le note
                    RowData = Table.AddRow
                    CellData = RowData.AddCell
                    CellData.Width = New RelativeWidth(50)
                    CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
                    CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                    CellData.Paddings.Right = 3
                    CellData.Paddings.Left = 8
                    CellData.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Txt = CellData.AddText
                    Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
                    Txt.Style = StileTesto
                    ' AddRichContent interprets markup in the note, unlike the plain text used for
                    ' heading and end notes.
                    Txt.AddRichContent(CurrentNote.Nota)

                    'UM ------------------------------------------------------------------------------------------
                    CellData = RowData.AddCell()
                    CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                    CellData.Width = New RelativeWidth(5)

                    ' Qta ----------------------------------------------------------------------------------------
                    CellData = RowData.AddCell()
                    CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                    CellData.Width = New RelativeWidth(10)

                    'Prezzo --------------------------------------------------------------------------------------
                    CellData = RowData.AddCell()
                    CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                    CellData.Width = New RelativeWidth(10)

                    'Sconti --------------------------------------------------------------------------------------
                    CellData = RowData.AddCell()
                    CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                    CellData.Width = New RelativeWidth(10)

                    'Netto ---------------------------------------------------------------------------------------
                    CellData = RowData.AddCell()
                    CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                    CellData.Width = New RelativeWidth(10)

                    'Annotazione IVA o non IVA -------------------------------------------------------------------
                    CellData = RowData.AddCell()
                    CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                    CellData.Width = New RelativeWidth(5)

                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the item table's divider: one full-width cell with a light grey top rule and a
    ''' centred line of dashes around "CONTINUA ALLA PROSSIMA PAGINA", in 8-point Arial. Inner is
    ''' set to True, and the text is fixed Italian, not taken from Language.
    ''' </summary>
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Table.ITable)
        Try
            Dim StileDivider As Siberix.Report.Text.Style
            StileDivider = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Divider As Table.IDivider
            Divider = TablePrincipale.Divider
            Divider.Inner = True

            ' The divider holds one cell containing a table with no spacing or padding; that
            ' table's single text cell carries the top rule.
            Dim CellaDivider As Table.ICell = Divider.AddCell
            Dim TabellaCella As Table.ITable = CellaDivider.AddTable
            TabellaCella.Spacings.All = 0
            TabellaCella.Paddings.All = 0


            Dim RowDivider As Table.IRow = TabellaCella.AddRow
            Dim CellaTesto As Table.ICell = RowDivider.AddCell
            CellaTesto.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            CellaTesto.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Testo As Text.IText = CellaTesto.AddText
            Testo.Style = StileDivider
            Testo.Alignment = Report.TextAlignment.Center
            Testo.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the totals area to the outer body table by delegating to
    ''' PDF_Body_TabellaFooter_TotaleFattura.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Crea lo stile 
            Dim StileTitoloFooter As Siberix.Report.Text.Style
            StileTitoloFooter = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileDatiFooter As Siberix.Report.Text.Style
            StileDatiFooter = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)

            'Scrive i totali 
            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends two rows to the outer table. The first, 50 high, holds the VAT summary (45%), the
    ''' due dates (30%) and the total (25%); the second, full width, holds the bank details. An
    ''' exception anywhere, such as an unknown VAT code, ends the method at that point and leaves
    ''' out the later cells and the bank row.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Crea lo stile 
            Dim StileTitoloFooter As Siberix.Report.Text.Style
            StileTitoloFooter = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileDatiFooter As Siberix.Report.Text.Style
            StileDatiFooter = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileMiniDatiFooter As Siberix.Report.Text.Style
            StileMiniDatiFooter = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            '----------------------> RIGA IMPONIBILI IVA, SCADENZE E TOTALE
            'Aggiunge una riga
            Dim RowData As Siberix.Report.Table.IRow
            RowData = Table.AddRow
            RowData.Height = New Siberix.Report.FixedHeight(50)

            'Imponibili IVA
            Dim tblInnerIva As Siberix.Report.Table.ITable
            Dim RowIva1 As Siberix.Report.Table.IRow
            Dim CellIva1 As Siberix.Report.Table.ICell
            Dim TxtIva As Siberix.Report.Text.IText
            Dim CellData As Siberix.Report.Table.ICell
            Dim Txt As Siberix.Report.Text.IText

            CellData = RowData.AddCell()
            ' The widths 45, 30 and 25 add up to 100 when the total cell is present; the branch
            ' without a key uses 10 and 15 instead of 25.
            CellData.Width = New RelativeWidth(45)
            CellData.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Vertical = 1
            CellData.Paddings.Horizontal = 1
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' The VAT summary is an inner table with columns 50, 25 and 25: a small-print label
            ' row, then one row per VAT entry, and an optional exemption row.
            tblInnerIva = CellData.AddTable


            RowIva1 = tblInnerIva.AddRow
            CellIva1 = RowIva1.AddCell
            CellIva1.Paddings.Vertical = 1
            CellIva1.Paddings.Horizontal = 1
            CellIva1.Width = New Siberix.Report.RelativeWidth(50)

            TxtIva = CellIva1.AddText

            TxtIva.Style = StileMiniDatiFooter
            If Language.ContainsKey("htpdoc_iva") Then
                TxtIva.AddContent(Language("htpdoc_iva"))
            Else
                TxtIva.AddContent("iva")
            End If

            CellIva1 = RowIva1.AddCell
            CellIva1.Paddings.Vertical = 1
            CellIva1.Paddings.Horizontal = 1
            CellIva1.Width = New Siberix.Report.RelativeWidth(25)

            TxtIva = CellIva1.AddText
            TxtIva.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TxtIva.Style = StileMiniDatiFooter
            If Language.ContainsKey("htpdoc_imponibile") Then
                TxtIva.AddContent(Language("htpdoc_imponibile"))
            Else
                TxtIva.AddContent("imponibile")
            End If

            CellIva1 = RowIva1.AddCell
            CellIva1.Paddings.Vertical = 1
            CellIva1.Paddings.Horizontal = 1
            CellIva1.Width = New Siberix.Report.RelativeWidth(25)

            TxtIva = CellIva1.AddText
            TxtIva.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TxtIva.Style = StileMiniDatiFooter
            If Language.ContainsKey("htpdoc_imposta") Then
                TxtIva.AddContent(Language("htpdoc_imposta"))
            Else
                TxtIva.AddContent("imposta")
            End If

            Dim ElencoIva As ArrayList
            ' Each entry returned for the invoice is printed with its VAT code resolved. A code
            ' that cannot be resolved throws, which stops the summary and everything after it in
            ' this method.
            ElencoIva = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBData, TestataFattura.Chiave)
            ' A Nothing or empty list leaves the summary with just its label row.
            If Not ElencoIva Is Nothing AndAlso ElencoIva.Count > 0 Then
                Dim AssoFiscale As New PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale
                For Each RigaFattura As PWKernel.FunzioniFattureVendita.CoGeImposteFat In ElencoIva
                    'Cerco il codice iva della fattura
                    AssoFiscale = FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(DBData, RigaFattura.CodIva)
                    If (AssoFiscale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & RigaFattura.CodIva)

                    RowIva1 = tblInnerIva.AddRow
                    CellIva1 = RowIva1.AddCell
                    CellIva1.Paddings.Vertical = 1
                    CellIva1.Paddings.Horizontal = 1
                    CellIva1.Width = New Siberix.Report.RelativeWidth(50)
                    TxtIva = CellIva1.AddText
                    TxtIva.Alignment.Horizontal = Siberix.Report.Alignment.Near
                    TxtIva.Style = StileDatiFooter
                    ' With an additional description, the code line and the description are joined
                    ' by "<br>" and added as rich content, giving two lines. Otherwise one plain
                    ' "code - description" line is added.
                    If (AssoFiscale.DescrizioneAggiuntiva & "").Trim <> "" Then
                        TxtIva.AddRichContent((AssoFiscale.Codice & "").Trim & " - " & (AssoFiscale.DescrizioneAggiuntiva & "").Trim & "<br>" & (AssoFiscale.Descrizione & "").Trim)
                    Else
                        TxtIva.AddContent((AssoFiscale.Codice & "").Trim & " - " & (AssoFiscale.Descrizione & "").Trim)
                    End If

                    CellIva1 = RowIva1.AddCell
                    CellIva1.Paddings.Vertical = 1
                    CellIva1.Paddings.Horizontal = 1
                    CellIva1.Width = New Siberix.Report.RelativeWidth(25)
                    TxtIva = CellIva1.AddText
                    TxtIva.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    TxtIva.Style = StileDatiFooter
                    ' The taxable amount and the tax follow NumeroDecimaliValori. Example: with 3
                    ' decimals, 100 prints as 100.000.
                    TxtIva.AddContent(RigaFattura.Importo.ToString("N" & NumeroDecimaliValori))

                    CellIva1 = RowIva1.AddCell
                    CellIva1.Paddings.Vertical = 1
                    CellIva1.Paddings.Horizontal = 1
                    CellIva1.Width = New Siberix.Report.RelativeWidth(25)
                    TxtIva = CellIva1.AddText
                    TxtIva.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    TxtIva.Style = StileDatiFooter
                    TxtIva.AddContent(RigaFattura.Imposta.ToString("N" & NumeroDecimaliValori))
                Next
            End If

            'Aggiungo l'eventuale nota di esenzione se ho un codice esenzione IVA
            Dim Esenzione As New PWKernel.FunzioniElementi.DichiarazioneEsenzione
            ' A declaration is loaded only for a positive exemption key, and its note is printed
            ' when its code is positive.
            If TestataFattura.EsenzioneIva > 0 Then
                Esenzione = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then
            End If

            'Se c'è una esenzione valida stampa la descrizione
            If Esenzione.Codice > 0 Then
                ' The exemption row spans the full summary width, 100, instead of the 50/25/25
                ' split.
                RowIva1 = tblInnerIva.AddRow
                CellIva1 = RowIva1.AddCell
                CellIva1.Paddings.Vertical = 1
                CellIva1.Paddings.Horizontal = 1
                CellIva1.Width = New Siberix.Report.RelativeWidth(100)
                TxtIva = CellIva1.AddText
                TxtIva.Alignment.Horizontal = Siberix.Report.Alignment.Near
                TxtIva.Style = StileDatiFooter
                TxtIva.AddContent(Esenzione.Nota)
            End If

            '* scadenze *************************************************************************************************************************************************************************************
            'Aggiunge le scadenze
            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(30)
            CellData.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Vertical = 1
            CellData.Paddings.Horizontal = 1
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim TableScadenze As Siberix.Report.Table.ITable
            ' The due-date area is its own table: a small-print label row followed by up to three
            ' rows of two entries each.
            TableScadenze = CellData.AddTable

            Dim RowScadenze As Table.IRow
            RowScadenze = TableScadenze.AddRow
            Dim CellScadenze As Table.ICell
            CellScadenze = RowScadenze.AddCell
            CellScadenze.Paddings.Vertical = 1
            CellScadenze.Paddings.Horizontal = 1
            CellScadenze.Width = New Siberix.Report.RelativeWidth(100)
            Dim TextScadenze As Text.IText
            TextScadenze = CellScadenze.AddText
            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
            TextScadenze.Style = StileMiniDatiFooter
            If Language.ContainsKey("htpdoc_scadenze") Then
                TextScadenze.AddContent(Language("htpdoc_scadenze"))
            Else
                TextScadenze.AddContent("scadenze")
            End If

            ' Used only when no due dates are stored for the invoice.
            Dim FunzCondPag As New PWKernel.FunzioniModalitaPagamento(Login)
            Dim NumeroScadenza As Integer
            NumeroScadenza = 1
            ' GeneraStampa throws before the builders when the key is zero or less, so through
            ' that entry point this block always runs.
            If TestataFattura.Chiave > 0 Then
                'Gestione Acconti
                Dim sqlSommaAcconti As String
                ' Sums VALORE over the down payments. With none, the result is DBNull and the sum
                ' stays 0. The sum only reduces the amount passed to CalcoloScadenze; stored due
                ' dates are printed as they are.
                sqlSommaAcconti = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                Dim cmdSommaAcconti As New OdbcCommand(sqlSommaAcconti, DBData)
                Dim oSommaAcconti As Object = cmdSommaAcconti.ExecuteScalar
                Dim SommaAcconti As Decimal
                SommaAcconti = 0
                If oSommaAcconti IsNot DBNull.Value Then SommaAcconti = CDec(oSommaAcconti)

                Dim ListaScadenze As ArrayList
                ' Stored due dates take precedence over computed ones. At most six are printed, in
                ' three rows of two columns filled column by column: the first row holds items 0
                ' and 3, the second 1 and 4, the third 2 and 5. Example: four dates give the rows
                ' (0, 3), (1, blank) and (2, blank). Items from the seventh on are not printed.
                ListaScadenze = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)

                If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                    Dim CurrentScadenza As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita
                    'Prende quelle già registrate per la fattura
                    If ListaScadenze.Count >= 1 Then
                        RowScadenze = TableScadenze.AddRow
                        CellScadenze = RowScadenze.AddCell
                        CellScadenze.Paddings.Vertical = 1
                        CellScadenze.Paddings.Horizontal = 1
                        CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        TextScadenze = CellScadenze.AddText
                        TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        TextScadenze.Style = StileDatiFooter
                        CurrentScadenza = CType(ListaScadenze.Item(0), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                        ' Each entry prints the date as dd/MM/yyyy, then three spaces and the
                        ' amount with the culture's default two decimals.
                        TextScadenze.AddContent(Date.ParseExact(CurrentScadenza.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & CurrentScadenza.Importo.ToString("N"))

                        ' Example: with three stored dates the right-hand column is blank in all
                        ' three rows; with five, only the third row's right cell is blank.
                        If ListaScadenze.Count >= 4 Then
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            CurrentScadenza = CType(ListaScadenze.Item(3), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                            TextScadenze.AddContent(Date.ParseExact(CurrentScadenza.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & CurrentScadenza.Importo.ToString("N"))
                        Else
                            ' A blank right cell keeps the two-column layout intact.
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            TextScadenze.AddContent(" ")
                        End If
                    End If

                    If ListaScadenze.Count >= 2 Then
                        RowScadenze = TableScadenze.AddRow
                        CellScadenze = RowScadenze.AddCell
                        CellScadenze.Paddings.Vertical = 1
                        CellScadenze.Paddings.Horizontal = 1
                        CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        TextScadenze = CellScadenze.AddText
                        TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        TextScadenze.Style = StileDatiFooter
                        CurrentScadenza = CType(ListaScadenze.Item(1), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                        TextScadenze.AddContent(Date.ParseExact(CurrentScadenza.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & CurrentScadenza.Importo.ToString("N"))

                        If ListaScadenze.Count >= 5 Then
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            CurrentScadenza = CType(ListaScadenze.Item(4), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                            TextScadenze.AddContent(Date.ParseExact(CurrentScadenza.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & CurrentScadenza.Importo.ToString("N"))
                        Else
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            TextScadenze.AddContent(" ")
                        End If
                    End If


                    If ListaScadenze.Count >= 3 Then
                        RowScadenze = TableScadenze.AddRow
                        CellScadenze = RowScadenze.AddCell
                        CellScadenze.Paddings.Vertical = 1
                        CellScadenze.Paddings.Horizontal = 1
                        CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        TextScadenze = CellScadenze.AddText
                        TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                        TextScadenze.Style = StileDatiFooter
                        CurrentScadenza = CType(ListaScadenze.Item(2), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                        TextScadenze.AddContent(Date.ParseExact(CurrentScadenza.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & CurrentScadenza.Importo.ToString("N"))

                        If ListaScadenze.Count >= 6 Then
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            CurrentScadenza = CType(ListaScadenze.Item(5), PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita)
                            TextScadenze.AddContent(Date.ParseExact(CurrentScadenza.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & CurrentScadenza.Importo.ToString("N"))
                        Else
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            TextScadenze.AddContent(" ")
                        End If
                    End If
                Else
                    'Calcola le scadenze dalla modalità di pagamento
                    Dim ListaRate As ArrayList
                    ' With nothing stored, installments are computed from the invoice date, the
                    ' payment method, the taxable total less down payments, the total tax and the
                    ' holder's financial attributes. Example: a Totale of 1000 with 200 already
                    ' paid passes 800. Each printed amount is ValoreRata plus ValoreIva, laid out
                    ' in the same column-by-column grid of up to six as the stored dates.
                    ListaRate = FunzCondPag.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - SommaAcconti, TestataFattura.TotaleImposte, Intestatario.AttributiFinanziari)
                    ' When the computation returns nothing, only the label remains in the due-date
                    ' cell.
                    If Not ListaRate Is Nothing AndAlso ListaRate.Count > 0 Then
                        Dim CurrentRata As PWKernel.FunzioniModalitaPagamento.Scadenza
                        If ListaRate.Count >= 1 Then
                            RowScadenze = TableScadenze.AddRow
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            CurrentRata = CType(ListaRate.Item(0), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            TextScadenze.AddContent(Date.ParseExact(CurrentRata.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & (CurrentRata.ValoreRata + CurrentRata.ValoreIva).ToString("N"))

                            If ListaRate.Count >= 4 Then
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextScadenze = CellScadenze.AddText
                                TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                TextScadenze.Style = StileDatiFooter
                                CurrentRata = CType(ListaRate.Item(3), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TextScadenze.AddContent(Date.ParseExact(CurrentRata.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & (CurrentRata.ValoreRata + CurrentRata.ValoreIva).ToString("N"))
                            Else
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextScadenze = CellScadenze.AddText
                                TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                TextScadenze.Style = StileDatiFooter
                                TextScadenze.AddContent(" ")
                            End If
                        End If

                        If ListaRate.Count >= 2 Then
                            RowScadenze = TableScadenze.AddRow
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            CurrentRata = CType(ListaRate.Item(1), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            TextScadenze.AddContent(Date.ParseExact(CurrentRata.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & (CurrentRata.ValoreRata + CurrentRata.ValoreIva).ToString("N"))

                            If ListaRate.Count >= 5 Then
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextScadenze = CellScadenze.AddText
                                TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                TextScadenze.Style = StileDatiFooter
                                CurrentRata = CType(ListaRate.Item(4), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TextScadenze.AddContent(Date.ParseExact(CurrentRata.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & (CurrentRata.ValoreRata + CurrentRata.ValoreIva).ToString("N"))
                            Else
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextScadenze = CellScadenze.AddText
                                TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                TextScadenze.Style = StileDatiFooter
                                TextScadenze.AddContent(" ")
                            End If
                        End If


                        If ListaRate.Count >= 3 Then
                            RowScadenze = TableScadenze.AddRow
                            CellScadenze = RowScadenze.AddCell
                            CellScadenze.Paddings.Vertical = 1
                            CellScadenze.Paddings.Horizontal = 1
                            CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TextScadenze = CellScadenze.AddText
                            TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                            TextScadenze.Style = StileDatiFooter
                            CurrentRata = CType(ListaRate.Item(2), PWKernel.FunzioniModalitaPagamento.Scadenza)
                            TextScadenze.AddContent(Date.ParseExact(CurrentRata.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & (CurrentRata.ValoreRata + CurrentRata.ValoreIva).ToString("N"))

                            If ListaRate.Count >= 6 Then
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextScadenze = CellScadenze.AddText
                                TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                TextScadenze.Style = StileDatiFooter
                                CurrentRata = CType(ListaRate.Item(5), PWKernel.FunzioniModalitaPagamento.Scadenza)
                                TextScadenze.AddContent(Date.ParseExact(CurrentRata.DataScadenza, "yyyyMMdd", (New System.Globalization.DateTimeFormatInfo)).ToString("dd/MM/yyyy") & "   " & (CurrentRata.ValoreRata + CurrentRata.ValoreIva).ToString("N"))
                            Else
                                CellScadenze = RowScadenze.AddCell
                                CellScadenze.Paddings.Vertical = 1
                                CellScadenze.Paddings.Horizontal = 1
                                CellScadenze.Width = New Siberix.Report.RelativeWidth(50)
                                TextScadenze = CellScadenze.AddText
                                TextScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Near
                                TextScadenze.Style = StileDatiFooter
                                TextScadenze.AddContent(" ")
                            End If
                        End If
                    End If
                End If
            End If

            '* totale *************************************************************************************************************************************************************************************
            'Aggiunge il totale
            If TestataFattura.Chiave > 0 Then
                ' The total cell has a withholding line only when TotRitenuta is not zero,
                ' followed by the total: Totale plus TotaleImposte minus TotRitenuta, prefixed by
                ' the currency. Example: 1000 + 220 - 200 prints the currency followed by 1,020.00
                ' in a culture using those separators.
                CellData = RowData.AddCell()
                CellData.Width = New RelativeWidth(25)
                CellData.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Top
                Dim tblTotali As Siberix.Report.Table.ITable = CellData.AddTable
                Dim rTotali As Siberix.Report.Table.IRow
                Dim cTot As Siberix.Report.Table.ICell
                Dim tTot As Siberix.Report.Text.IText
                ' The withholding amount is printed with the currency and two decimals.
                If TestataFattura.TotRitenuta <> 0 Then
                    rTotali = tblTotali.AddRow
                    cTot = rTotali.AddCell
                    cTot.Paddings.Vertical = 1
                    cTot.Paddings.Horizontal = 1
                    cTot.Width = New Siberix.Report.RelativeWidth(40)
                    tTot = cTot.AddText
                    tTot.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    tTot.Style = StileTitoloFooter
                    If Language.ContainsKey("htpdoc_totaleritenute") Then
                        tTot.AddContent(Language("htpdoc_totaleritenute"))
                    Else
                        tTot.AddContent("htpdoc_totaleritenute")
                    End If
                    tTot.AddContent(": ")

                    cTot = rTotali.AddCell
                    cTot.Width = New Siberix.Report.RelativeWidth(60)
                    cTot.Paddings.Vertical = 1
                    cTot.Paddings.Horizontal = 1
                    cTot.Alignment.Vertical = Siberix.Report.Alignment.Top
                    tTot = cTot.AddText
                    tTot.Alignment.Horizontal = Siberix.Report.Alignment.Far
                    tTot.Style = StileDatiFooter
                    tTot.AddContent(TestataFattura.Valuta & " " & TestataFattura.TotRitenuta.ToString("N2"))
                End If

                rTotali = tblTotali.AddRow
                cTot = rTotali.AddCell
                cTot.Paddings.Vertical = 1
                cTot.Paddings.Horizontal = 1
                cTot.Width = New Siberix.Report.RelativeWidth(40)
                tTot = cTot.AddText
                tTot.Alignment.Horizontal = Siberix.Report.Alignment.Far
                tTot.Style = StileTitoloFooter
                If Language.ContainsKey("totale") Then
                    tTot.AddContent(Language("totale"))
                Else
                    tTot.AddContent("totale")
                End If
                tTot.AddContent(": ")

                cTot = rTotali.AddCell
                cTot.Width = New Siberix.Report.RelativeWidth(60)
                cTot.Paddings.Vertical = 1
                cTot.Paddings.Horizontal = 1
                cTot.Alignment.Vertical = Siberix.Report.Alignment.Top
                tTot = cTot.AddText
                tTot.Alignment.Horizontal = Siberix.Report.Alignment.Far
                tTot.Style = StileDatiFooter
                ' The total ignores NumeroDecimaliValori and always prints two decimals.
                tTot.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.TotRitenuta).ToString("N2"))
            Else
                ' Without a valid key, the total is replaced by two empty cells, 10 and 15 wide,
                ' so the row still spans 100%.
                CellData = RowData.AddCell()
                CellData.Width = New RelativeWidth(10)
                CellData.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Top
                Txt = CellData.AddText
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Txt.Style = StileTitoloFooter
                Txt.AddContent(" ")

                CellData = RowData.AddCell()
                CellData.Width = New RelativeWidth(15)
                CellData.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
                CellData.Paddings.Vertical = 3
                CellData.Paddings.Horizontal = 3
                CellData.Alignment.Vertical = Siberix.Report.Alignment.Top
                Txt = CellData.AddText
                Txt.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Txt.Style = StileDatiFooter
                Txt.AddContent(" ")
            End If

            'Aggiunge la riga delle coordinate bancarie
            RowData = Table.AddRow

            CellData = RowData.AddCell()
            CellData.Width = New RelativeWidth(100)
            CellData.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
            CellData.Paddings.Vertical = 3
            CellData.Paddings.Horizontal = 3
            CellData.Alignment.Vertical = Siberix.Report.Alignment.Top
            Txt = CellData.AddText
            Txt.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Txt.Style = StileDatiFooter
            'Inserisce le coordinate bancarie
            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then
                ' The criteria restrict each lookup to rows whose CODICEAZIENDA equals the login
                ' company.
                Dim CriteriBanca As New StringCollection
                CriteriBanca.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                Txt.AddContent(System.Environment.NewLine)
                'Cerco l'iban della ditta
                Txt.AddContent("IBAN : " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "IBAN", , CriteriBanca) & "").ToString)
                Txt.AddContent("               BANCA: " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", , CriteriBanca) & "").ToString)
                Txt.AddContent("               BIC-SWIFT: " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "BIC", , CriteriBanca) & "").ToString)
            Else
                Dim DBDitta As New OdbcConnection(Login.DBString)
                DBDitta.Open()
                ' Without a bank on the invoice, the query reads active accounts (STATO null or
                ' empty) that belong to this company or to none. ORDER BY PREDEFINITO DESC puts
                ' the default first. Exit While keeps only the first row, and when none match
                ' nothing is added. The company code is bound as a parameter to the ? placeholder.
                Dim sqlBanca As String = "SELECT * FROM an_aziende_bank WHERE (STATO IS NULL OR STATO='') AND (CODICEAZIENDA IS NULL OR CODICEAZIENDA='' OR CODICEAZIENDA=?) ORDER BY PREDEFINITO DESC "
                Dim cmdBanca As New OdbcCommand(sqlBanca, DBDitta)
                cmdBanca.Parameters.AddWithValue("@CODICEAZIENDA", Login.Azienda & "")
                Dim drBanca As OdbcDataReader = cmdBanca.ExecuteReader
                While drBanca.Read
                    ' The three values sit on one line after the leading line break, separated by
                    ' runs of blanks.
                    Txt.AddContent(System.Environment.NewLine & "IBAN : " & (drBanca("IBAN") & "").trim & "         BANCA : " & (drBanca("DESCRIZIONE") & "").trim & "                     BIC-SWIFT: " & (drBanca("BIC") & "").trim)
                    Exit While
                End While
                ' This connection is opened and closed here, separately from DBData and DBsys.
                DBDitta.Close()
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
