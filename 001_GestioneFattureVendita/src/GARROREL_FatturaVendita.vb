' Renders one sales invoice as an A4 PDF and returns the encrypted path of the written file.
' GeneraStampa opens the company and system connections, loads the invoice header and its holder,
' and passes a new report to PDF, which picks the label dictionary and then adds the letterhead,
' the page footer and a body container. The body is one outer table. Its first row holds an inner
' table with the repeating header band and the lines table, and its second row holds deadlines,
' VAT summary and totals side by side. Lines are listed either in stored order or merged by
' matching product data, and every priced line adds its amount, keyed by VAT code, to one
' Hashtable that the bottom row sums for the computed deadline schedule. Language and the three
' decimal counts are instance fields read by every drawing method, so an instance keeps the labels
' of its last PDF call.
Imports TelnoVan

''' <summary>
''' Every drawing method catches and logs its own exceptions and returns normally. A failure in one
''' part leaves that part incomplete, and the rest of the document is still produced.
''' </summary>
Public Class GARROREL_FatturaVendita
    ''' <summary>
    ''' One VAT code's description, taxable amount and tax, built while summing the tax in the
    ''' totals row.
    ''' </summary>
    Private Structure DescIvaImponibileImposto
        ''' <summary>
        ''' Desc receives the VAT code, a dash and its description text. When a supplementary
        ''' description exists, the two texts are joined by a "&lt;br&gt;" marker, as assembled in
        ''' the loop that sums the tax in the bottom row. Imponibile takes the taxable amount read
        ''' from the Hashtable for that code, and Imposta takes the tax rounded away from zero to
        ''' cents.
        ''' </summary>
        Dim Desc As String
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
    End Structure

    ''' <summary>
    ''' Supplies DBAziendaString and DBString for the two connections, and Utente for every log
    ''' record except those of the VAT and totals cells. It also supplies Lingua, which picks
    ''' component descriptions in a bill of materials. Every kernel helper below is built from this
    ''' same value, so they all work under one login.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' One helper built from the login handles dictionary loading, code-to-description lookups, the
    ''' date check, temp-path creation, file-name cleaning, path encryption and error logging. Most
    ''' master-data lookups in this class go through its GetCodeValue, which takes the connection, a
    ''' table name, a code, the key column and the column whose value is returned.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Holds the labels keyed by text. PDF assigns it on each call and every drawing method reads
    ''' it. It stays Nothing until PDF runs, and the private drawing methods are reached only
    ''' through PDF, so they always see a loaded dictionary. Some reads check ContainsKey and fall
    ''' back to the key text; others index directly and throw KeyNotFoundException when the key is
    ''' absent, which ends the calling method at that point.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Kept from the constructor and passed to GetDictionary together with the two-letter language
    ''' code and the section name "application". Nothing else in the class reads it, so it only
    ''' matters when PDF loads the labels.
    ''' </summary>
    Dim IndirizzoDictionary As String
    ''' <summary>
    ''' Each kernel helper is created once per instance with the same login and serves one area:
    ''' invoices, elements and their addresses, products, delivery notes, payment modes, ledgers and
    ''' master data. Nearly every call on them here receives the open company connection as an
    ''' argument. The shipping-address lookup in the header band is the one call made with only a
    ''' key.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Private FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniScadenziari As PWKernel.FunzioniScadenziari
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Font family used by every text style in the document.
    ''' </summary>
    Dim Carattere As String = "arial"
    ''' <summary>
    ''' Digit counts appended to "N" to build standard numeric formats, so 2 gives "N2" and prints
    ''' 1234.5 as 1,234.50 under a culture with comma grouping. The value count covers prices, line
    ''' amounts, totals, deadlines, advances and component quantities. The quantity count covers
    ''' only line quantities, and the discount count only the three printed line discounts.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Creates one kernel helper per area, all bound to the same login. Value, quantity and
    ''' discount decimals default to 2 and drive every "N" format in the document.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametri As Dictionary(Of String, String))
        Login = LoginValue
        ' Created from the stored login right away, so dictionary loading, lookups and logging in
        ' every later method run under the same login as the kernel helpers created below.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
        FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        FunzioniScadenziari = New PWKernel.FunzioniScadenziari(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        ' The three defaults are assigned before the parameter checks, which only overwrite them.
        ' Placing them after the checks would reset every configured value back to 2.
        NumeroDecimaliQuantita = 2
        NumeroDecimaliSconti = 2
        NumeroDecimaliValori = 2
        ' A key present with a blank value keeps the default. A non-numeric value makes
        ' Integer.Parse throw out of the constructor, because nothing here catches it. A setting
        ' of 3 prints 1234.5 as "1,234.500" under a culture with comma grouping.
        If (ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri.Item("NUMERODECIMALIVALORI") & "").Trim() <> "") Then
            ' Integer.Parse accepts surrounding white space and a leading sign under the current
            ' culture. A setting of " 3 " passes the trimmed test above and parses as 3. A value
            ' such as "2.5" is not an integer and throws out of the constructor, so no instance is
            ' created.
            NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        End If
        If (ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").Trim() <> "") Then
            ' Quantity decimals apply only to the quantity column of product lines, in both the
            ' grouped and the ungrouped listing. Component quantities in a bill of materials use
            ' the value decimals instead, so changing this setting leaves them as they are.
            NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        End If
        If (ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri.Item("NUMERODECIMALISCONTI") & "").Trim() <> "") Then
            ' Discount decimals apply only to the three discount percentages printed on each line.
            ' The payment discount rate in the totals cell is always formatted with N0 and ignores
            ' this setting.
            NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
        End If
    End Sub
    ''' <summary>
    ''' Builds the PDF for one invoice and returns the encrypted path from CryptData. It returns ""
    ''' only when the header or holder cannot be loaded, or when publishing or encryption fails; the
    ''' error is logged under the login user. Failures inside the drawing methods are caught there,
    ''' so they still return a path, pointing to a PDF with that part missing.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Both connections are created before the Try so that Finally can read their State on
        ' every path, including when Open fails on either one. Declared inside the Try, they would
        ' be out of scope in the Finally block.
        Dim Connessione As New Odbc.OdbcConnection
        Dim ConnessioneSys As New Odbc.OdbcConnection
        Try
            ' Two connections: company data for the document, and the system database only for the
            ' letterhead. Both are opened before anything is read.
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            ConnessioneSys.ConnectionString = Login.DBString
            ' The system connection is opened before the invoice is read, although only the
            ' letterhead uses it. A failure opening it goes to the catch, so the method returns an
            ' empty string before any invoice data is loaded.
            ConnessioneSys.Open()
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            ' The header is read by key through the company connection. Its Chiave is the only
            ' thing this code uses to tell a found invoice from an empty result, and the next line
            ' tests it.
            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Connessione, ChiaveFattura)
            ' A key of zero or below means the invoice was not found.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")


            Dim AssociaRigheUguali As Boolean = False
            ' Only the SI value of RaggruppaRighe selects the merged listing. Every other value
            ' keeps lines in stored order with inline delivery-note references, and then the
            ' separate delivery-note block is never drawn.
            If TestataFattura.RaggruppaRighe = PWKernel.FunzioniFattureVendita.RaggrupaRighe.SI Then AssociaRigheUguali = True

            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Connessione, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SedeLegale, False, True, False, False, False)
            ' The holder is taken from IntestatarioOriginale with legal-seat addresses. An empty
            ' code means it was not found.
            If (Intestatario.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale)

            ' The name depends only on invoice number and date, cleaned by ValidateString. Two
            ' generations of the same invoice target the same path in the temp folder.
            Dim NomeFile As String = "FTV_" & Utility.ValidateString(TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura) & ".pdf"
            ' The file name is appended to CreatePath's result with no separator added here, so
            ' that result must already end with one. The full path built here is what Publish
            ' writes and what CryptData encrypts.
            Dim FileGenerato As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Temp) & NomeFile

            ' A new report per call. The instance never holds a report between calls, so two
            ' generations share only the file path built above.
            Dim report As New Siberix.Report.Report


            ' The report is passed ByRef, but PDF only adds one section to it and never replaces
            ' it, so Publish below writes the object created on the line above.
            PDF(Connessione, ConnessioneSys, report, TestataFattura, Intestatario, AssociaRigheUguali)

            ' Publish runs only after PDF returns, and the drawing methods read both open
            ' connections while the report is built. The connections are therefore closed only
            ' once the file has been written.
            report.Publish(FileGenerato, Siberix.Report.FileFormat.PDF)


            ' On success the connections are closed here, before the return. Finally closes them
            ' again only if still open, which covers the failure path.
            Connessione.Close()
            ConnessioneSys.Close()

            ' CryptData receives the full temp path, so the caller gets the encrypted form of the
            ' file's location, not its content. An exception here also falls into the catch, and
            ' the method then returns an empty string even though the PDF was written.
            Return Utility.CryptData(FileGenerato)

        Catch ex As Exception
            ' The logged exception carries the error code thrown above, such as
            ' er_RecuperaTestataFatturaVendita, or er_PrelevaAnagraficaElementi_ followed by the
            ' holder code, so the log shows which lookup failed.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If ConnessioneSys.State <> ConnectionState.Closed Then ConnessioneSys.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lays the whole document into Report: language, A4 portrait section, letterhead, footer, then
    ''' body. Any failure is logged and swallowed, and Report keeps whatever was already added.
    ''' </summary>
    Public Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBsys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal AssociaRigheUguali As Boolean)
        Try


            ' Country 0 and 82 both load the "it" dictionary, and every other code loads "en".
            ' Only the holder's country counts, not the shipping address. Footer and body read
            ' Language, so it must be set before either is built.
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            Dim Section As Siberix.Report.Section.ISection

            ' A single section for the whole invoice. The footer and the page numbering are set on
            ' it, so they cover every page that the body's tables flow onto.
            Section = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' A kernel report helper built from the login. Only its Garrorel_Header_V routine is
            ' used here, and it draws into the section just created.
            Dim PwReport As New PWKernel.Report(Login)
            ' The letterhead is drawn from the system database and needs DBsys open.
            PwReport.Garrorel_Header_V(Section, DBsys, "")

            ' The footer goes onto the section before the body container is added. It needs only
            ' Language and the holder's country, both available at this point.
            PDF_Footer(Section, TestataFattura, Intestatario)

            Dim ContainerDati As Siberix.Report.IContainer
            ' The body sits in a container named ContainerDati inside the section, not directly in
            ' the section; PDF_Body adds its outer table to that container.
            ContainerDati = Section.AddContainer("ContainerDati")

            ' Receives the holder and grouping flag that GeneraStampa computed. The body reads the
            ' holder again for the address block, the fiscal fields and the financial attributes
            ' used by the computed deadlines.
            PDF_Body(DBData, DBsys, ContainerDati, TestataFattura, Intestatario, AssociaRigheUguali)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a footer repeated on every page with "page X of Y" numbering. For holders with country
    ''' 82 and invoices from the threshold date onward, it also carries a notice that this copy has
    ''' no fiscal validity.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' 8-point regular text shared by the notice and the page numbers, so both lines of the
            ' footer look the same.
            Dim StileGenerico As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter

            Footer = Section.AddFooter
            ' Repeat puts the footer on each page of the section. The page numbering set at the
            ' end of this method belongs to the section itself, not to this footer.
            Footer.Repeat = True
            Footer.Height = 20

            Dim Table As Siberix.Report.Table.ITable
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText
            ' The table always exists, but when the notice condition below fails it gets no rows,
            ' and the footer then shows only the page numbering.
            Table = Footer.AddTable(10, 0)

            ' The width is fixed at 575 units here, while the body tables use relative widths.
            Table.Width = New Siberix.Report.FixedWidth(575)

            ' DataFattura is an integer in yyyyMMdd form, so the numeric comparison orders by
            ' date. The notice is printed only for country code 82 and only for dates from the
            ' threshold onward.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then

                Row = Table.AddRow

                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(80)

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                Text.Style = StileGenerico
                ' Fixed Italian text, not taken from the dictionary. It is the only content of the
                ' 80-wide cell in the footer table.
                Text.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If

            ' Built completely and assigned to the section only at the end. A failure while
            ' filling the template therefore leaves the section with no numbering at all, rather
            ' than with a half-set object.
            Dim PageNumbering As New Siberix.Report.Section.PageNumbering

            ' Direct lookups. A dictionary missing "garrorel_pagina" or "garrorel_di" throws
            ' KeyNotFoundException, and the catch below leaves the section without page numbers.
            PageNumbering.Template = Language("garrorel_pagina") & " {0} " & Language("garrorel_di") & " {1}"
            ' Page numbers reuse the footer's 8-point style. {0} and {1} take the current page and
            ' the page count, so page 2 of 5 prints as the first label, 2, the second label, 5.
            PageNumbering.Style = StileGenerico
            PageNumbering.OffsetY = -3
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' One Hashtable is shared by the listing and the totals. Lines may add taxable amounts keyed
    ''' by VAT code, and the totals read it to build the VAT sum for the computed deadlines.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal AssociaRigheUguali As Boolean)
        Try
            Dim TabellaPrincipale As Siberix.Report.Table.ITable
            ' The outer body table gets two rows. PDF_Body_Dati adds the first one, holding the
            ' header band and the lines. The bottom-row method adds the second, holding deadlines,
            ' VAT summary and totals.
            TabellaPrincipale = Container.AddTable()
            TabellaPrincipale.Width = New Siberix.Report.RelativeWidth(100)
            ' Spacings of 20 on top, left and right and 5 at the bottom inset the whole body
            ' inside its container.
            TabellaPrincipale.Spacings.Top = 20
            TabellaPrincipale.Spacings.Right = 20
            TabellaPrincipale.Spacings.Left = 20
            TabellaPrincipale.Spacings.Bottom = 5

            ' A new Hashtable per call, so amounts from one invoice never carry into the next.
            ' Keys are VAT codes as strings and values are Decimal sums, and only
            ' AggiungiImponibile writes them.
            Dim ElencoImponibili As Hashtable = New Hashtable

            ' PDF_Body_Dati and the totals have separate Try blocks. A failure in the lines still
            ' lets deadlines, VAT summary and totals be drawn.
            PDF_Body_Dati(DBData, DBSys, TabellaPrincipale, TestataFattura, ElencoImponibili, AssociaRigheUguali, Intestatario)

            ' Runs after the listing has filled ElencoImponibili. If the listing stopped part-way,
            ' the Hashtable holds only the lines drawn before the failure, and the VAT sum handed
            ' to the computed deadlines reflects just those lines.
            PDF_Body_TabellaFooter(DBData, TabellaPrincipale, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the first row of the outer table and nests an inner table in its only cell. The header
    ''' band becomes that inner table's repeating header and the lines table its body row, so the
    ''' band reprints above the lines while they continue onto further pages. An unknown reason
    ''' stops both parts, and the error is logged.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim TableRowDati As Siberix.Report.Table.IRow
            Dim TableCellDati As Siberix.Report.Table.ICell

            TableRowDati = TablePrincipale.AddRow

            TableCellDati = TableRowDati.AddCell()


            Dim TableHeader As Siberix.Report.Table.ITable
            'TableHeader è una table dove andrò a stampare tutti i vari riquadri (causale, cliente/comune/parti iva, luogo data ora, modello di pagamento)

            TableHeader = TableCellDati.AddTable()
            ' Zero spacing keeps the inner table flush with the outer cell, so the header band and
            ' the lines table line up with the body's edges instead of being inset a second time.
            TableHeader.Spacings.All = 0

            ' The sale reason is resolved once and passed down. Its TipoCausale picks the document
            ' title, and InvertiImportoImposta changes the line amounts. An unknown reason throws
            ' before the header and lines are drawn.
            Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            If (ObjCausale.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)

            ' The header band must be built first. It sets the inner table's Header, and the lines
            ' table is then added as the next row of that same inner table.
            PDF_Body_Dati_Intestazione(DBData, DBSys, TableHeader, TestataFattura, Intestatario, ObjCausale)
            ' ElencoImponibili is passed ByRef down the chain, but no method here assigns a new
            ' table to it. Only its entries change, so the bottom row later reads the same object
            ' PDF_Body created.
            PDF_Body_Dati_RigheDoc(DBData, TableHeader, TestataFattura, ElencoImponibili, AssociaRigheUguali, ObjCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the header band: title, number, date and reason, holder and optional shipping
    ''' address, VAT number, tax code, IBAN, currency, then payment, delivery and shipping modes.
    ''' Each row's relative widths add up to 100.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            ' Four styles for this band: 13-point bold for the title, 8-point regular for values,
            ' 5-point for the small field labels above each value, and an 8-point bold one.
            Dim StileTitolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 13, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileGrassetto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileGenerico As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StilePiccolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 5), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Table.IHeader
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' TablePrincipale here is the inner table created in PDF_Body_Dati, not the outer body
            ' table. The band therefore repeats only while that inner table, which also holds the
            ' lines, runs across pages.
            Header = TablePrincipale.Header
            ' Repeat prints this band at the top of every page the data table spans.
            Header.Repeat = True

            Dim CellHeader As Siberix.Report.Table.ICell
            Dim TableHeader As Siberix.Report.Table.ITable

            CellHeader = Header.AddCell()
            ' The header holds one cell containing TableHeader. Its first row splits into a
            ' 50-wide document block on the left and a 50-wide customer block on the right, and
            ' the rows added later carry fiscal data and payment modes across the full width.
            TableHeader = CellHeader.AddTable()
            Dim RowHeader As Siberix.Report.Table.IRow = TableHeader.AddRow
            Dim CellaIntestazione As Siberix.Report.Table.ICell
            CellaIntestazione = RowHeader.AddCell
            CellaIntestazione.Width = New Siberix.Report.RelativeWidth(50)
            CellaIntestazione.Paddings.Top = 10

            Dim TableDati As Siberix.Report.Table.ITable
            ' TableDati stacks three rows in the left block: the document title, the labels for
            ' number, date and reason, then their values.
            TableDati = CellaIntestazione.AddTable()

            Dim RowCliente As Siberix.Report.Table.IRow = TableDati.AddRow()
            Dim CellaCliente As Siberix.Report.Table.ICell = RowCliente.AddCell
            ' The title row has a single full-width cell, aligned to the bottom so the title sits
            ' close to the field labels below it.
            CellaCliente.Width = New Siberix.Report.RelativeWidth(100)
            CellaCliente.Paddings.Top = 8
            CellaCliente.Paddings.Left = 3
            CellaCliente.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Dim TestoCliente As Siberix.Report.Text.IText = CellaCliente.AddText
            TestoCliente.Spacings.Bottom = 3
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileTitolo
            ' A credit-note reason wins over PreFattura: the credit-note title prints even when
            ' the pre-invoice flag is set. Missing keys fall back to the key text, so the title
            ' itself never throws.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaDiCredito Then
                TestoCliente.AddContent(If(Language.ContainsKey("garrorel_notacredito"), Language("garrorel_notacredito"), "garrorel_notacredito"))
            ElseIf TestataFattura.PreFattura = True Then
                TestoCliente.AddContent(If(Language.ContainsKey("garrorel_prefattura"), Language("garrorel_prefattura"), "garrorel_prefattura"))
            Else
                TestoCliente.AddContent(If(Language.ContainsKey("garrorel_fattura"), Language("garrorel_fattura"), "garrorel_fattura"))
            End If
            ' RowCliente and CellaCliente are reused for every new row and cell. Each assignment
            ' starts a fresh element, and the variable always points at the one being filled.
            RowCliente = TableDati.AddRow()


            CellaCliente = RowCliente.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            ' Label widths 25, 25 and 50 match the value row below, so each label sits over its
            ' value. The labels carry the top borders and the value row does not, so each pair
            ' reads as one boxed field.
            CellaCliente.Width = New Siberix.Report.RelativeWidth(25)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            ' Direct lookup. Without "garrorel_numerofattura" in the dictionary this throws, and the
            ' rest of the header band is not drawn.
            TestoCliente.AddContent(Language("garrorel_numerofattura"))

            CellaCliente = RowCliente.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(25)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_datafattura"), Language("garrorel_datafattura"), "garrorel_datafattura"))

            CellaCliente = RowCliente.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(50)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_causale"), Language("garrorel_causale"), "garrorel_causale"))


            RowCliente = TableDati.AddRow()

            CellaCliente = RowCliente.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(25)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico
            ' The invoice number is printed as it stands, with no formatting or padding.
            TestoCliente.AddContent(TestataFattura.NumeroFattura)

            CellaCliente = RowCliente.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(25)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico
            Dim DataFattura As String = ""
            ' A value that Utility.IsDate rejects leaves the date cell empty instead of throwing.
            ' The ParseExact calls elsewhere in this class have no such guard.
            If Utility.IsDate(CStr(TestataFattura.DataFattura)) Then
                ' DataFattura is an integer in yyyyMMdd form, and the digits are reordered as day,
                ' month, year. A "/" in a custom date format is replaced by the current culture's
                ' date separator. Under a culture whose separator is "." the date prints with
                ' dots.
                DataFattura += Date.ParseExact(CStr(TestataFattura.DataFattura), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            ' An empty string is still added when the date check fails, so the cell always has a
            ' text element.
            TestoCliente.AddContent(DataFattura)

            CellaCliente = RowCliente.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(50)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico
            ' The reason description comes from an_causaliven. A blank Causale prints a single
            ' space so the cell keeps its line.
            If ((TestataFattura.Causale & "").Trim() <> "") Then
                ' GetCodeValue returns the DESCRIZIONE of the an_causaliven row whose CODICE
                ' matches. Appending "" gives a string even when the lookup returns Nothing, so
                ' AddContent always receives text.
                TestoCliente.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE") & "")
            Else
                TestoCliente.AddContent(" ")
            End If

            Dim CellaCliente_Cliente As Siberix.Report.Table.ICell
            Dim TableCliente As Siberix.Report.Table.ITable
            Dim RowCliente_cliente As Siberix.Report.Table.IRow

            ' Right half of the first header row: a 50-wide cell holding TableCliente. It carries
            ' the holder label and address, and beside them the shipping label and address when a
            ' separate shipping address exists.
            CellaCliente_Cliente = RowHeader.AddCell()
            CellaCliente_Cliente.Width = New Siberix.Report.RelativeWidth(50)
            TableCliente = CellaCliente_Cliente.AddTable()

            RowCliente_cliente = TableCliente.AddRow

            CellaCliente = RowCliente_cliente.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            ' The shipping column appears only when a positive shipping address differs from the
            ' billing one. The same test is repeated for the label cell, the border choice and the
            ' address cell. All copies must agree, or the label row and the address row get
            ' different cell counts.
            If TestataFattura.IndirizzoClieSped <> TestataFattura.IndirizzoClieFatt AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Width = New Siberix.Report.RelativeWidth(50)
            Else
                ' Without a separate shipping address this cell spans the full width, so it draws
                ' the right border that the shipping cell would otherwise supply.
                CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Width = New Siberix.Report.RelativeWidth(100)
            End If

            TestoCliente = CellaCliente.AddText()
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_intestatario"), Language("garrorel_intestatario"), "garrorel_intestatario"))

            If TestataFattura.IndirizzoClieSped <> TestataFattura.IndirizzoClieFatt AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                CellaCliente = RowCliente_cliente.AddCell()
                CellaCliente.Paddings.Vertical = 2
                CellaCliente.Paddings.Horizontal = 3
                CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Width = New Siberix.Report.RelativeWidth(50)

                TestoCliente = CellaCliente.AddText()
                TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TestoCliente.Style = StilePiccolo
                TestoCliente.AddContent(If(Language.ContainsKey("garrorel_spedizione"), Language("garrorel_spedizione"), "garrorel_spedizione"))
            End If

            RowCliente_cliente = TableCliente.AddRow

            CellaCliente = RowCliente_cliente.AddCell()
            CellaCliente.Paddings.Vertical = 2
            ' Five units of horizontal padding here, against three in the label row, indent the
            ' address block slightly under its label.
            CellaCliente.Paddings.Horizontal = 5

            If TestataFattura.IndirizzoClieSped <> TestataFattura.IndirizzoClieFatt AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                CellaCliente.Width = New Siberix.Report.RelativeWidth(50)
                CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Else
                CellaCliente.Width = New Siberix.Report.RelativeWidth(100)
                CellaCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If

            TestoCliente = CellaCliente.AddText()
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico

            Dim DatiIntestazione As String = ""

            Dim ObjIndirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo

            ' The holder was loaded in legal-seat mode, and the first entry of Indirizzi is
            ' printed. Both Nothing and DBNull count as no addresses.
            If Not Intestatario.Indirizzi Is Nothing AndAlso Not Intestatario.Indirizzi Is System.DBNull.Value AndAlso Intestatario.Indirizzi.Count > 0 Then
                ' CType throws an InvalidCastException if the first entry is not an address. The
                ' catch then ends the header band at this cell, and the fiscal and payment rows
                ' are left out.
                ObjIndirizzo = CType(Intestatario.Indirizzi.Item(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                ' Block layout: code, company name, street and number, then postcode, locality and
                ' province, then the country description from an_nazioni.
                DatiIntestazione = Intestatario.Codice & Environment.NewLine &
                                    Intestatario.RagioneSociale & Environment.NewLine &
                                    ObjIndirizzo.Via & ", " & ObjIndirizzo.Civico
                ' Parts are joined with single spaces whether or not each one is empty. A missing
                ' province leaves a trailing space, and a missing postcode a leading one.
                DatiIntestazione += Environment.NewLine & ObjIndirizzo.CAP & " " & ObjIndirizzo.Localita & " " & ObjIndirizzo.Provincia
                DatiIntestazione += Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", ObjIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False) & ""
            Else
                ' With no address, the cell holds two empty lines instead of the five-line block.
                DatiIntestazione = ""
                DatiIntestazione += Environment.NewLine
                DatiIntestazione += Environment.NewLine
            End If

            TestoCliente.AddContent(DatiIntestazione)

            If TestataFattura.IndirizzoClieSped <> TestataFattura.IndirizzoClieFatt AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                ' This cell pairs with the shipping label cell added earlier. Both exist only
                ' under the same condition, which keeps the same number of cells in each row of
                ' TableCliente.
                CellaCliente = RowCliente_cliente.AddCell()
                CellaCliente.Paddings.Vertical = 2
                CellaCliente.Paddings.Horizontal = 5
                CellaCliente.Width = New Siberix.Report.RelativeWidth(50)
                CellaCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TestoCliente = CellaCliente.AddText()
                TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TestoCliente.Style = StileGenerico

                Dim IndirizzoSpedizione As String = ""
                Dim ObjIndirizzoSped As New PWKernel.FunzioniElementi.AnagraficaIndirizzo

                ' The shipping address is read by its key alone, without the connection that the
                ' other lookups in this method receive.
                ObjIndirizzoSped = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)

                ' Codice <> 0 AndAlso Codice > 0 reduces to Codice > 0. Any other value pads the
                ' cell with two empty lines, like the billing block does.
                If ObjIndirizzoSped.Codice <> 0 AndAlso ObjIndirizzoSped.Codice > 0 Then
                    ' The shipping block starts with an empty line where the billing block has the
                    ' holder code. This keeps company name, street and locality on the same lines
                    ' in both columns.
                    IndirizzoSpedizione = Environment.NewLine & Intestatario.RagioneSociale & Environment.NewLine &
                                        ObjIndirizzoSped.Via & ", " & ObjIndirizzoSped.Civico
                    IndirizzoSpedizione += Environment.NewLine & ObjIndirizzoSped.CAP & " " & ObjIndirizzoSped.Localita & " " & ObjIndirizzoSped.Provincia
                    IndirizzoSpedizione += Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", ObjIndirizzoSped.Nazione, "CODICE", "DESCRIZIONE", False) & ""
                Else
                    IndirizzoSpedizione = ""
                    IndirizzoSpedizione += Environment.NewLine
                    IndirizzoSpedizione += Environment.NewLine
                End If
                TestoCliente.AddContent(IndirizzoSpedizione)
            End If

            ' Second header row: labels for VAT number, tax code, IBAN and currency at 30, 30, 30
            ' and 10, summing to 100. The next row repeats these widths with the values, so each
            ' value sits under its label.
            RowHeader = TableHeader.AddRow

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(30)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_piva"), Language("garrorel_piva"), "garrorel_piva"))

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(30)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_codfiscale"), Language("garrorel_codfiscale"), "garrorel_codfiscale"))

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(30)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_iban"), Language("garrorel_iban"), "garrorel_iban"))

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            ' The currency column is the narrow 10-wide one and the only one in this row with a
            ' right border, which closes the box on that side.
            CellaCliente.Width = New Siberix.Report.RelativeWidth(10)
            CellaCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_valuta"), Language("garrorel_valuta"), "garrorel_valuta"))
            RowHeader = TableHeader.AddRow

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(30)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico

            ' A VAT number of "0" is treated as absent. A single space is printed so the cell
            ' still carries a text line.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                TestoCliente.AddContent(Intestatario.PartitaIVA)
            Else
                TestoCliente.AddContent(" ")
            End If

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(30)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico

            ' Only the IBAN test below trims its value. Here a tax code made of spaces passes the
            ' test and prints as those spaces.
            If Intestatario.CodiceFiscale.ToString <> "" Then
                TestoCliente.AddContent(Intestatario.CodiceFiscale)
            Else
                TestoCliente.AddContent(" ")
            End If

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(30)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico

            ' Trimmed before the test, so an IBAN of only spaces counts as absent and prints a
            ' single space. A present IBAN prints untrimmed, as stored.
            If (Intestatario.AttributiFinanziari.IBAN & "").Trim().ToString() <> "" Then
                TestoCliente.AddContent(Intestatario.AttributiFinanziari.IBAN)
            Else
                TestoCliente.AddContent(" ")
            End If

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(10)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico
            ' The header shows the holder's currency, while the totals cell shows the invoice's
            ' own Valuta.
            If Intestatario.Valuta.ToString <> "" Then
                TestoCliente.AddContent(Intestatario.Valuta)
            Else
                TestoCliente.AddContent(" ")
            End If
            ' Third header row: labels for payment, delivery and shipping modes at 34, 33 and 33,
            ' summing to 100. The value row below uses the same widths.
            RowHeader = TableHeader.AddRow

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(34)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_tipopagamento"), Language("garrorel_tipopagamento"), "garrorel_tipopagamento"))

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(33)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_modconsegna"), Language("garrorel_modconsegna"), "garrorel_modconsegna"))

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(33)
            CellaCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StilePiccolo
            TestoCliente.AddContent(If(Language.ContainsKey("garrorel_modspedizione"), Language("garrorel_modspedizione"), "garrorel_modspedizione"))

            ' Fourth and last header row: the three mode values, each with a bottom border that
            ' closes the header box.
            RowHeader = TableHeader.AddRow

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(34)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico

            ' Payment, delivery and shipping codes are resolved to descriptions through an_modpag,
            ' an_modcons and an_modsped. A blank code prints a space.
            If (TestataFattura.ModalitaPagamento & "").Trim() <> "" Then
                ' The payment code is tested after appending "" and trimming. Nothing or a code of
                ' spaces therefore prints a single space and never reaches the an_modpag lookup.
                TestoCliente.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE") & "")
            Else
                TestoCliente.AddContent(" ")
            End If

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(33)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico

            ' This test does not trim, so a code of spaces still goes to the an_modcons lookup. VB
            ' compares Nothing as equal to "" here, so a Nothing code prints a space.
            If TestataFattura.ModalitaConsegna <> "" Then
                TestoCliente.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE") & "")
            Else
                TestoCliente.AddContent(" ")
            End If

            CellaCliente = RowHeader.AddCell()
            CellaCliente.Paddings.Vertical = 2
            CellaCliente.Paddings.Horizontal = 3
            CellaCliente.Width = New Siberix.Report.RelativeWidth(33)
            CellaCliente.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaCliente.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TestoCliente = CellaCliente.AddText
            TestoCliente.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCliente.Style = StileGenerico

            If TestataFattura.ModalitaSpedizione <> "" Then
                TestoCliente.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE") & "")
            Else
                TestoCliente.AddContent(" ")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the lines table: column header, grouped or ungrouped rows, the delivery-note block for
    ''' grouped rows, the page-break divider, and a closing row.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal AssociaRigheUguali As Boolean, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            Dim TableRowDati As Siberix.Report.Table.IRow
            Dim TableCellDati As Siberix.Report.Table.ICell


            ' A second row of the inner table, below the header band, whose only cell holds the
            ' lines table.
            TableRowDati = TablePrincipale.AddRow

            TableCellDati = TableRowDati.AddCell()

            Dim TableRigheProdotto As Siberix.Report.Table.ITable

            TableRigheProdotto = TableCellDati.AddTable()
            TableRigheProdotto.Spacings.Vertical = 3
            ' The top border of the lines table draws the rule between the header band and the
            ' column header.
            TableRigheProdotto.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' Sets the repeating column header of this table. Every row added afterwards falls
            ' under it and must follow its eight widths.
            PDF_Body_Dati_RigheDoc_Header(TableRigheProdotto)

            ' AssociaRigheUguali comes from the invoice header's RaggruppaRighe flag, set in
            ' GeneraStampa.
            If AssociaRigheUguali Then
                ' Both variants add rows to the same TableRigheProdotto and amounts to the same
                ' ElencoImponibili, so everything after this branch works the same for either
                ' layout.
                PDF_Body_DatiDoc_RigheDoc_Dati_AssociaRigheUguali(DBData, TableRigheProdotto, TestataFattura, ElencoImponibili, ObjCausale)
            Else
                PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableRigheProdotto, TestataFattura, ElencoImponibili, ObjCausale)
            End If

            Dim StampaGruppi As Boolean = True

            ' Ungrouped lines already carry inline delivery-note references. The separate block is
            ' drawn only for grouped lines, and only when at least one note is associated.
            If AssociaRigheUguali Then
                ' Each key holds an "I-" prefix followed by an address key, or a different
                ' two-character prefix followed by an element code. Each value is a SortedList of
                ' delivery notes keyed by date. PDF_Body_Dati_DDTAssociate walks the list in that
                ' shape.
                Dim ListaDDT_Associati As SortedList = FunzioniFattureVendita.RecuperaDDTAssociateAFattura(DBData, TestataFattura.Chiave)
                ' An empty list skips the block and leaves StampaGruppi True, so the closing row
                ' keeps every inner border.
                If ListaDDT_Associati.Count > 0 Then
                    PDF_Body_Dati_DDTAssociate(DBData, TableRigheProdotto, TestataFattura, ListaDDT_Associati)
                    ' With the delivery-note block printed, the closing row drops the inner right
                    ' borders. Only the left border and the last cell's right border remain.
                    StampaGruppi = False

                End If
            End If

            ' Called once, after all data rows, to set the divider of this lines table. It adds no
            ' row and changes no existing one.
            PDF_Body_DatiDoc_Divider(DBData, TableRigheProdotto)

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell

            ' The closing row uses the same eight widths as the column header. Every filler row in
            ' this table must keep widths 7, 43, 5, 10, 10, 10, 10, 5 in that order.
            TableRow = TableRigheProdotto.AddRow
            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            If StampaGruppi = True Then
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If

            Dim Group As Siberix.Report.IGroup
            ' The group is set to full relative height and holds a stretcher. This lets the
            ' closing row grow to take the remaining height, carrying the column borders down with
            ' it.
            Group = TableCell.AddGroup()
            Group.Height = New Siberix.Report.RelativeHeight(100)

            Dim Stretcher As Siberix.Report.IStretcher
            Stretcher = Group.AddStretcher()

            ' The remaining seven cells carry only borders and widths, with no content. The
            ' stretched height therefore shows as empty columns down to the bottom rule.
            TableCell = TableRow.AddCell()

            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            If StampaGruppi = True Then
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If
            TableCell.Width = New Siberix.Report.RelativeWidth(43)

            TableCell = TableRow.AddCell()

            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            If StampaGruppi = True Then
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If
            TableCell.Width = New Siberix.Report.RelativeWidth(5)


            TableCell = TableRow.AddCell()
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            If StampaGruppi = True Then
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()

            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            If StampaGruppi = True Then
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If

            TableCell = TableRow.AddCell()

            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            If StampaGruppi = True Then
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            If StampaGruppi = True Then
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            End If
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TableCell = TableRow.AddCell()
            ' The last cell gets its right border without condition, keeping the table's outer
            ' right edge in both cases.
            TableCell.Width = New Siberix.Report.RelativeWidth(5)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Column header of the lines table: code, description, unit, quantity, price, discounts,
    ''' amount and VAT, with widths summing to 100. Repeat prints it on each page the table spans.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim StileGrassetto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' A light gray fill for every header cell, built from the System.Drawing color of the
            ' same name.
            Dim BrushIntestazione As Siberix.Graphics.SolidColorBrush = New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(System.Drawing.Color.LightGray))

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim TableCelltext As Siberix.Report.Text.IText


            Dim Header As Siberix.Report.Table.IHeader
            Header = TablePrincipale.Header
            Header.Repeat = True

            Dim CellHeader As Siberix.Report.Table.ICell
            Dim TableHeader As Siberix.Report.Table.ITable


            ' One header cell holds its own table, so the header row lays out its own eight
            ' columns. The body rows must repeat the same widths to line up under it.
            CellHeader = Header.AddCell()
            TableHeader = CellHeader.AddTable()
            TableHeader.Spacings.All = 0

            TableRow = TableHeader.AddRow
            TableCell = TableRow.AddCell()
            TableCell.Background.Brush = BrushIntestazione
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' First of the eight widths 7, 43, 5, 10, 10, 10, 10 and 5, which sum to 100. These
            ' header widths are the ones that the body rows follow.
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            TableCelltext = TableCell.AddText()
            TableCelltext.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TableCelltext.Style = StileGrassetto
            ' "Cod" and "UM" are fixed text whatever the language. The other six labels come from
            ' the dictionary, with the key itself as fallback.
            TableCelltext.AddContent("Cod")

            TableCell = TableRow.AddCell()
            TableCell.Background.Brush = BrushIntestazione

            TableCell.Width = New Siberix.Report.RelativeWidth(43)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            TableCelltext = TableCell.AddText()
            TableCelltext.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableCelltext.Style = StileGrassetto
            TableCelltext.AddContent(If(Language.ContainsKey("germ_articolo"), Language("germ_articolo"), "germ_articolo"))

            TableCell = TableRow.AddCell()
            TableCell.Background.Brush = BrushIntestazione
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(5)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            TableCelltext = TableCell.AddText()
            TableCelltext.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TableCelltext.Style = StileGrassetto
            TableCelltext.AddContent("UM")

            TableCell = TableRow.AddCell()
            TableCell.Background.Brush = BrushIntestazione
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            TableCelltext = TableCell.AddText()
            TableCelltext.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TableCelltext.Style = StileGrassetto
            TableCelltext.AddContent(If(Language.ContainsKey("germ_quantita"), Language("germ_quantita"), "germ_quantita"))

            TableCell = TableRow.AddCell()
            TableCell.Background.Brush = BrushIntestazione
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            TableCelltext = TableCell.AddText()
            TableCelltext.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TableCelltext.Style = StileGrassetto
            TableCelltext.AddContent(If(Language.ContainsKey("germ_prezzo"), Language("germ_prezzo"), "germ_prezzo"))

            TableCell = TableRow.AddCell()
            TableCell.Background.Brush = BrushIntestazione
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            TableCelltext = TableCell.AddText()
            TableCelltext.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TableCelltext.Style = StileGrassetto
            TableCelltext.AddContent(If(Language.ContainsKey("germ_sconti"), Language("germ_sconti"), "germ_sconti"))


            TableCell = TableRow.AddCell()
            TableCell.Background.Brush = BrushIntestazione
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            TableCelltext = TableCell.AddText()
            TableCelltext.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TableCelltext.Style = StileGrassetto
            TableCelltext.AddContent(If(Language.ContainsKey("germ_importo"), Language("germ_importo"), "germ_importo"))

            TableCell = TableRow.AddCell()
            TableCell.Background.Brush = BrushIntestazione
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(5)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            TableCelltext = TableCell.AddText()
            TableCelltext.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TableCelltext.Style = StileGrassetto
            TableCelltext.AddContent(If(Language.ContainsKey("germ_iva"), Language("germ_iva"), "germ_iva"))

            Header.Repeat = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Ungrouped listing: head notes, lines in stored order with a reference row at each change of
    ''' delivery note, each line's components and notes, foot notes, advance payments, then a blank
    ''' closing row.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            Dim StileGenerico As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText


            ' Notes are fetched once and scanned twice, for head position and for foot position.
            Dim ListaNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.L, PWKernel.FunzioniCommenti.NoteDaRecuperare.Note)
            For Each objTmp As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' Only notes whose POSIZIONE is exactly "TESTATA" after trimming, and whose
                ' FATTURA reads "true" ignoring case, are printed. Concatenating "" turns a
                ' Nothing field into an empty string instead of throwing.
                If (objTmp.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" _
                    AndAlso (objTmp.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                    ' Each note fills only the description cell. The other seven cells carry
                    ' widths and right borders, so the column rules run through the note row
                    ' without a break.
                    TableRow = Table.AddRow
                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(7)
                    TableCell = TableRow.AddCell()
                    TableCell.Width = New Siberix.Report.RelativeWidth(43)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Paddings.Horizontal = 3
                    TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileGenerico
                    Text.AddContent(objTmp.Nota)


                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                End If
            Next

            Dim Imponibile As Decimal = 0
            ' VaTot holds the current line's amount between printing it and passing it to
            ' AggiungiImponibile. It is set to zero for reversed and free lines, so those add
            ' nothing to the sum for their VAT code.
            Dim VaTot As Decimal = 0
            Dim OldDDT As String = ""

            ' Rows print in the order this call returns them, and the reference-row logic below
            ' depends on that order.
            Dim ListaProdotti As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.L, "", "")

            For Each objProdotto As PWKernel.FunzioniFattureVendita.RigaFattura In ListaProdotti
                ' A delivery-note reference row is written whenever ChiaveDDT differs from the
                ' previous row's key. The first row always compares against the empty start value.
                ' Rows must therefore arrive grouped by delivery note. If keys come as 5, 7, 5,
                ' the reference for note 5 is printed twice.
                If OldDDT <> objProdotto.ChiaveDDT.ToString Then
                    OldDDT = objProdotto.ChiaveDDT.ToString

                    Dim ObjDDT As New PWKernel.FunzioniDDTVendita.TestataDDTVendita

                    ' OldDDT holds the key as text, and late conversion makes this comparison
                    ' numeric. A key of 0 means the row has no delivery note, so no reference row
                    ' is written for it. Any positive key fetches that note's header.
                    If OldDDT > 0 Then
                        ObjDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, OldDDT)
                        ' A missing delivery-note header throws here. One Try spans the whole
                        ' method, so every later line is left out of the PDF, along with the foot
                        ' notes, the advance payments and the closing row. The error is only
                        ' logged.
                        If ObjDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & OldDDT)

                        ' The reference row keeps the eight-column layout, with the text in the
                        ' description column and the other cells empty, so the column rules stay
                        ' continuous.
                        TableRow = Table.AddRow
                        TableCell = TableRow.AddCell()
                        TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                        TableCell.Width = New Siberix.Report.RelativeWidth(7)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        TableCell = TableRow.AddCell()

                        TableCell.Width = New Siberix.Report.RelativeWidth(43)
                        TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        Text = TableCell.AddText()
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = StileGenerico
                        ' "Riferimento " is fixed Italian text. The "numddt" and "dataddt" labels
                        ' fall back to the bare key when the dictionary lacks them.
                        Dim testo As String = "Riferimento "
                        If Language.ContainsKey("numddt") Then
                            testo += Language("numddt")
                        Else
                            testo += "numddt"
                        End If
                        ' NumeroDDT sits between single spaces. The text reads "Riferimento", the
                        ' number label, the number, the date label, then the date.
                        testo += " " & ObjDDT.NumeroDDT & " "

                        If Language.ContainsKey("dataddt") Then
                            testo += Language("dataddt")
                        Else
                            testo += "dataddt"
                        End If
                        ' No IsDate guard here. A DataDDT that is not a valid eight-digit yyyyMMdd
                        ' value throws, and the listing stops at this row.
                        testo += " " & Date.ParseExact(CStr(ObjDDT.DataDDT), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                        Text.AddContent(testo)

                        TableCell = TableRow.AddCell()
                        TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        TableCell.Width = New Siberix.Report.RelativeWidth(5)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        TableCell = TableRow.AddCell()
                        TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        TableCell.Width = New Siberix.Report.RelativeWidth(10)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        TableCell = TableRow.AddCell()
                        TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        TableCell.Width = New Siberix.Report.RelativeWidth(10)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        TableCell = TableRow.AddCell()
                        TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        TableCell.Width = New Siberix.Report.RelativeWidth(10)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        TableCell = TableRow.AddCell()
                        TableCell.Width = New Siberix.Report.RelativeWidth(10)
                        TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                        TableCell = TableRow.AddCell()
                        TableCell.Width = New Siberix.Report.RelativeWidth(5)
                        TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        TableCell.Paddings.Vertical = 3
                        TableCell.Paddings.Horizontal = 3
                        TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    End If
                End If

                ' Only DescrizioneProdotto is printed as the description. The product code goes in
                ' the first column.
                Dim DescrizioneRiga As String = objProdotto.DescrizioneProdotto

                TableRow = Table.AddRow()
                TableCell = TableRow.AddCell()
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StileGenerico
                Text.AddContent(objProdotto.Prodotto)

                TableCell = TableRow.AddCell()

                TableCell.Width = New Siberix.Report.RelativeWidth(43)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileGenerico

                Text.AddContent(DescrizioneRiga)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(5)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StileGenerico
                ' Commento rows print no unit of measure, and the same rule applies in the grouped
                ' layout.
                If objProdotto.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    Text.AddContent(objProdotto.UnitaMisura)
                End If

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Width = New Siberix.Report.RelativeWidth(10)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' By De Morgan, the test reads: quantity above zero, and a row type of Preventivo,
                ' DistintaBase or Commento. Not (T <> Preventivo AndAlso T <> DistintaBase) is the
                ' same as T = Preventivo OrElse T = DistintaBase. Any other row type leaves the
                ' quantity cell empty, and so does a zero or negative quantity. StampaRigaProdotto
                ' repeats this test word for word, so change both together or the grouped and
                ' ungrouped layouts will differ.
                If objProdotto.Quantita > 0 AndAlso (Not (objProdotto.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Preventivo AndAlso objProdotto.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.DistintaBase) OrElse objProdotto.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento) Then
                    Text = TableCell.AddText()
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = StileGenerico
                    ' With NumeroDecimaliQuantita at 3, a quantity of 2.5 prints as 2.500. With 0
                    ' decimals, 12.4 prints as 12.
                    Text.AddContent(objProdotto.Quantita.ToString("N" & NumeroDecimaliQuantita))
                End If

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Width = New Siberix.Report.RelativeWidth(10)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileGenerico
                ' A zero price leaves the price cell empty and also suppresses the amount cell
                ' below.
                If objProdotto.Prezzo <> 0 Then
                    ' Negative prices still print, in the culture's negative form. Only an exact
                    ' zero leaves the cell blank.
                    Text.AddContent(objProdotto.Prezzo.ToString("N" & NumeroDecimaliValori))
                End If

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileGenerico
                Dim Stringa_Sconti As String = ""

                ' Only the first three of the nine discounts are shown, each followed by "%" and
                ' joined with commas. Under N2 with discounts 10 and 5 this prints "10.00%,5.00%".
                ' With Sconto1 zero and Sconto2 at 5 the text is "5.00%".
                If objProdotto.Sconto1 <> 0 Then
                    Stringa_Sconti += objProdotto.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                If objProdotto.Sconto2 <> 0 Then
                    Stringa_Sconti += If(Stringa_Sconti = "", "", ",") & objProdotto.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                If objProdotto.Sconto3 <> 0 Then
                    Stringa_Sconti += If(Stringa_Sconti = "", "", ",") & objProdotto.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                End If
                ' An empty string is still added, so the cell always has a text element even when
                ' the line has no discounts.
                Text.AddContent(Stringa_Sconti)

                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(10)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileGenerico


                ' Commento rows and zero-price rows skip both the amount and AggiungiImponibile,
                ' so they never add their VAT code to ElencoImponibili.
                If objProdotto.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento AndAlso objProdotto.Prezzo <> 0 Then
                    ' InvertiImportoImposta prints every priced line as zero, in the configured
                    ' value decimals. Omaggio prints the dictionary's "omaggio" label instead of
                    ' an amount. Neither check is reached for Commento rows or zero-price rows,
                    ' whose amount cell stays empty.
                    If ObjCausale.InvertiImportoImposta Then
                        VaTot = 0
                        Text.AddContent(Math.Round(0D, 2).ToString("N" & NumeroDecimaliValori))
                    Else
                        If objProdotto.Omaggio Then
                            VaTot = 0
                            Text.AddContent(If(Language.ContainsKey("omaggio"), Language("omaggio"), "omaggio"))
                        Else
                            VaTot = objProdotto.VaTot
                            ' Math.Round with no mode rounds half to even, so 2.345 gives 2.34 and
                            ' 2.355 gives 2.36. The N format then applies NumeroDecimaliValori on
                            ' top. With 4 decimals, 12.3456 prints as 12.3500. With 0 decimals,
                            ' 12.35 prints as 12. The VAT computation in the totals rounds away
                            ' from zero instead, so the two can differ on a half cent.
                            Text.AddContent(Math.Round(VaTot, 2).ToString("N" & NumeroDecimaliValori))
                        End If
                    End If
                    ' Called for each priced non-comment line, including reversed and free lines
                    ' with VaTot 0. Such a line still creates its VAT code's key with 0 if the key
                    ' is absent, so that code joins the tax loop. A free line coded A next to a
                    ' 100.00 line coded A leaves 100.00 under A.
                    AggiungiImponibile(ElencoImponibili, objProdotto.CodiceIva, VaTot)
                End If

                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(5)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileGenerico
                Dim NomeIva As String = ""
                ' The VAT column prints the exemption text from an_assogiva when there is one,
                ' otherwise the bare VAT code.
                If (objProdotto.CodiceIva & "").Trim() <> "" Then
                    ' ESENZIONE is looked up once per line, so a code repeated on many lines costs
                    ' one lookup each time it appears.
                    NomeIva = Utility.GetCodeValue(DBData, "an_assogiva", objProdotto.CodiceIva, "CODICE", "ESENZIONE")
                End If
                If (NomeIva & "").ToString.Trim() <> "" Then
                    Text.AddContent(NomeIva)
                Else
                    Text.AddContent(objProdotto.CodiceIva)

                End If

                ' Bill-of-materials components are drawn before the line's notes, so they sit
                ' directly under their parent line.
                If objProdotto.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DistintaBase Then
                    PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, objProdotto)
                End If
                ' Line notes follow every line, priced or not. The helper decides per note whether
                ' it prints.
                PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, objProdotto)

            Next

            ' Foot notes follow the same filter with POSIZIONE "FONDO". They print after all
            ' lines, before the advance payments.
            For Each objTmp As PWKernel.FunzioniCommenti.Nota In ListaNote
                If (objTmp.CampiCodice("POSIZIONE") & "").Trim = "FONDO" _
                     AndAlso (objTmp.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                    TableRow = Table.AddRow
                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(7)
                    TableCell = TableRow.AddCell()
                    TableCell.Width = New Siberix.Report.RelativeWidth(43)
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                    TableCell.Paddings.Vertical = 3
                    TableCell.Paddings.Horizontal = 3
                    TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileGenerico
                    Text.AddContent(objTmp.Nota)


                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)

                End If
            Next

            'Stampo eventuali acconti o anticipi gia' erogati

            Dim StrSql As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' The invoice key is an Integer, so the concatenated query holds only its digits.
            ' Every advance row stored for the invoice is printed, in the order the database
            ' returns them.
            Dim objCommand As New Odbc.OdbcCommand(StrSql, DBData)
            Dim myAdapter As New Odbc.OdbcDataAdapter(objCommand)
            Dim dtAnticipi As New DataTable
            ' Fill leaves an already open connection open, so DBData stays usable for the lookups
            ' in the bottom row.
            myAdapter.Fill(dtAnticipi)

            ' Each advance becomes one row with its text in the description column. Its amount
            ' does not go in the amount column and is not added to ElencoImponibili.
            For Each objAcconto As DataRow In dtAnticipi.Rows
                TableRow = Table.AddRow
                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(43)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileGenerico
                ' Fixed Italian text. DATA must be an eight-digit yyyyMMdd value, or ParseExact
                ' throws and the remaining rows are skipped. VALORE is parsed from its
                ' current-culture text and formatted with the value decimals, two spaces after the
                ' date.
                Text.AddContent("Già pagato con acconto in data " & Date.ParseExact(CStr(objAcconto.Item("DATA")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(CStr(objAcconto.Item("VALORE"))).ToString("N" & NumeroDecimaliValori))


                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(5)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New Siberix.Report.RelativeWidth(5)

            Next

            ' The empty closing row keeps the eight column borders running below the last content
            ' row.
            TableRow = Table.AddRow

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(43)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileGenerico
            Text.AddContent("")


            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(5)

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Paddings.Vertical = 3
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Paddings.Vertical = 3
            TableCell.Width = New Siberix.Report.RelativeWidth(5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Prints a row for each line note marked for the invoice, skipping technical-sheet notes. The
    ''' text goes in the description column, and the other seven cells stay empty.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try

            Dim StileGenerico As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' An empty ListaNote adds no rows. Each note that passes both tests gets its own row
            ' under the line, in list order.
            For Each objTmp As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' Prefixing "0" turns an empty TIPONOTA into "0" and "3" into "03". With late
                ' binding the text is compared numerically with the enum, so "03" matches 3.
                ' RIPORTASUFATTURA must read "true" after trimming and lower-casing.
                If (objTmp.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" _
                AndAlso ("0" & objTmp.CampiCodice("TIPONOTA")).Trim() <> PWKernel.FunzioniCommenti.TipoNota.SchedaTecnica Then
                    TableRow = Table.AddRow
                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(7)
                    TableCell = TableRow.AddCell()
                    TableCell.Width = New Siberix.Report.RelativeWidth(43)
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


                    TableCell.Paddings.Vertical = 3
                    TableCell.Paddings.Horizontal = 3
                    TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Dim TestoPiccolo As Siberix.Report.Text.IText

                    TestoPiccolo = TableCell.AddText
                    TestoPiccolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TestoPiccolo.Style = StileGenerico

                    ' Line notes go through AddRichContent, while head notes, foot notes and
                    ' advance rows use AddContent. The same note text can therefore render
                    ' differently depending on where it is attached.
                    TestoPiccolo.AddRichContent(objTmp.Nota)


                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)

                End If
            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Prints a bill-of-materials block under a DistintaBase line: a "compostoda" heading, then one
    ''' row per component read from dt_fatven_rows_dis.
    ''' </summary>
    Private Sub PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim StileGenerico As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            ' The line key is quoted in the query, so the database compares it as text.
            Dim StrSql As String = "SELECT * FROM dt_fatven_rows_dis WHERE CHIAVERIGA='" & RigaFattura.Chiave & "'"
            ' The adapter is built from the query text and the connection, and Fill leaves the
            ' open connection as it found it.
            Dim myAdapter As New Odbc.OdbcDataAdapter(StrSql, DBData)
            Dim dtTmp As New DataTable
            myAdapter.Fill(dtTmp)

            ' The "compostoda" heading row is drawn only when at least one component exists, so a
            ' bill of materials with no rows adds nothing.
            If dtTmp.Rows.Count > 0 Then
                Dim TableRow As Siberix.Report.Table.IRow
                Dim TableCell As Siberix.Report.Table.ICell
                Dim Text As Siberix.Report.Text.IText

                TableRow = Table.AddRow
                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(43)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileGenerico
                ' Direct lookup. A dictionary without "compostoda" throws KeyNotFoundException,
                ' and no component rows follow.
                Text.AddContent(Language("compostoda"))

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(5)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New Siberix.Report.RelativeWidth(5)
            End If

            ' Components print in the order the query returns them, since the query sets no
            ' ordering.
            For Each objProd As DataRow In dtTmp.Rows

                Dim DescrizioneImballo As String = ""
                ' Each component loads its product separately, so a large bill of materials means
                ' one lookup per row.
                Dim objImballo As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, CStr(objProd.Item("PRODOTTO")), True, True)
                ' Picks the first description, in list order, whose language equals Login.Lingua
                ' ignoring case and whose type is invoice or generic. Neither type is preferred
                ' over the other. When nothing matches, the description stays empty. The language
                ' is the login's, not the one chosen for the document from the holder's country.
                For Each objDesc As PWKernel.FunzioniProdotti.DescrizioneProdotto In objImballo.DescrizioniInLingua
                    If objDesc.Lingua.ToLower = Login.Lingua.ToLower AndAlso (objDesc.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescrizioneDaFatture OrElse objDesc.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescrizioneGenerica) Then
                        DescrizioneImballo = objDesc.Valore
                        Exit For
                    End If
                Next

                Dim TableRow As Siberix.Report.Table.IRow
                Dim TableCell As Siberix.Report.Table.ICell
                Dim Text As Siberix.Report.Text.IText


                TableRow = Table.AddRow()
                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileGenerico
                ' The component code is right-aligned, while parent line codes are centered.
                Text.AddContent(objProd.Item("PRODOTTO").ToString())

                TableCell = TableRow.AddCell()

                TableCell.Width = New Siberix.Report.RelativeWidth(43)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileGenerico

                Text.AddContent(DescrizioneImballo)

                TableCell = TableRow.AddCell()

                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(5)

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileGenerico
                ' The test reads the parent line's row type. This method runs only for
                ' DistintaBase parents, so the test passes and every component prints its
                ' product's unit.
                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    Text.AddContent(objImballo.UnitaMisura)
                End If

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)
                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileGenerico
                ' Component quantity is COEFFICIENTE times the parent line's quantity; for
                ' example, 0.5 × 4 = 2. It is printed with the value decimals, not the quantity
                ' decimals, so under N2 it shows as 2.00.
                Text.AddContent(Decimal.Parse(CStr(objProd.Item("COEFFICIENTE") * RigaFattura.Quantita)).ToString("N" & NumeroDecimaliValori))

                ' Price, discount, amount and VAT cells stay empty, and components add nothing to
                ' ElencoImponibili.
                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New Siberix.Report.RelativeWidth(5)

            Next
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the table divider, a fixed 120-high band with the "continues on next page" label
    ''' between dashes. The lookup of "germ_continuaallaprossimapagina" is direct and throws if the
    ''' key is missing, leaving the divider without text.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim StileGenerico As Siberix.Report.Text.Style
            StileGenerico = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            Dim Divider As Siberix.Report.Table.IDivider
            Divider = TablePrincipale.Divider
            Divider.Height = New Siberix.Report.FixedHeight(120)
            Divider.Inner = True

            Dim CellaDivider As Siberix.Report.Table.ICell
            Dim TabellaDivider As Siberix.Report.Table.ITable
            Dim RigaDivider As Siberix.Report.Table.IRow

            CellaDivider = Divider.AddCell()
            ' The divider cell holds a one-row table with zero spacing and padding, so the top
            ' border of its cell runs across the full width.
            TabellaDivider = CellaDivider.AddTable()
            TabellaDivider.Spacings.All = 0
            TabellaDivider.Paddings.All = 0
            RigaDivider = TabellaDivider.AddRow()

            CellaDivider = RigaDivider.AddCell()
            CellaDivider.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaDivider.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim Testo As Siberix.Report.Text.IText
            Testo = CellaDivider.AddText()
            Testo.Style = StileGenerico
            Testo.Alignment = Siberix.Report.TextAlignment.Center
            Testo.AddContent("--------------- " & Language("germ_continuaallaprossimapagina") & " ---------------")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Wraps PDF_Body_TabellaFooter_TotaleFattura in a second Try. TotaleFattura logs and returns
    ''' on its own errors, so this catch only sees errors raised outside that call.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StileTitoloBold As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIndirizzoClientePiccolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Bottom row of fixed height 90, with deadlines at width 30, the VAT summary at 40 and the
    ''' totals at 30.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StileTitoloBold As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitoloPiccolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIndirizzoClientePiccolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StileTitoloPiccolissimo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 5), Siberix.Graphics.Brushes.Black)

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell

            TableRow = Table.AddRow
            ' The row height is fixed at 90, so the deadlines, VAT and totals cells share that
            ' height.
            TableRow.Height = New Siberix.Report.FixedHeight(90)


            'Calcolo totale iva
            Dim TotaleIvaFattura As Decimal = 0
            ' A Nothing table skips the loop and leaves TotaleIvaFattura at 0, which is then
            ' passed as the tax part of the computed deadlines.
            If Not ElencoImponibili Is Nothing Then

                ' Enumerating a Hashtable yields DictionaryEntry items in no defined order. The
                ' key is the VAT code and the value is the taxable amount, both reached through
                ' late binding on Object. The order does not matter here because only the running
                ' sum leaves the loop.
                For Each objImp As Object In ElencoImponibili
                    Dim CodiceIva As String = ""
                    ' DESCRIZIONEAGGIUNTIVA is read first. When it is blank, the label is just the
                    ' code, a dash and DESCRIZIONE.
                    Dim Descrizione As String = Utility.GetCodeValue(DBData, "an_assogiva", objImp.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA") & ""
                    If (Descrizione & "").Trim() <> "" Then
                        CodiceIva = objImp.key.ToString & " - " & Descrizione & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", objImp.key, "CODICE", "DESCRIZIONE").ToString
                    Else
                        CodiceIva = objImp.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", objImp.key, "CODICE", "DESCRIZIONE").ToString
                    End If

                    ' The Hashtable value is an Object holding a Decimal, and the assignment
                    ' converts it back implicitly.
                    Dim Imponibile As Decimal = objImp.value

                    ' The rate returned by GetCodeValue is converted implicitly to Decimal. A
                    ' value that does not convert throws, and the surrounding Try then leaves the
                    ' whole bottom row unfinished.
                    Dim Aliquota As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", objImp.key, "CODICE", "ALIQUOTA")

                    ' Tax for each VAT code is rounded away from zero to cents. Taxable 123.45 at
                    ' rate 22 gives 27.159, which becomes 27.16. Taxable 0.25 at rate 10 gives
                    ' 0.025, which becomes 0.03 here; default half-to-even rounding would give
                    ' 0.02. The sum of these rounded amounts is TotaleIvaFattura.
                    Dim Imposta As Decimal = Math.Round(Imponibile / 100 * Aliquota, 2, MidpointRounding.AwayFromZero)
                    TotaleIvaFattura += Imposta

                    Dim DescIvaImponibileImposto As New DescIvaImponibileImposto
                    DescIvaImponibileImposto.Desc = CodiceIva
                    DescIvaImponibileImposto.Imponibile = Imponibile
                    DescIvaImponibileImposto.Imposta = Imposta
                Next
            End If

            ' First of the three bottom cells: the 30-wide deadlines column, bordered on top, left
            ' and bottom. The VAT cell next to it draws the dividing left border.
            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(30)
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim Scadenze As Siberix.Report.Table.ITable
            ' Scadenze is a two-column table at 50 and 50, with dates on the left and amounts on
            ' the right. The two labels form its first row.
            Scadenze = TableCell.AddTable()
            Dim RigaScadenze As Siberix.Report.Table.IRow = Scadenze.AddRow
            Dim CellaScadenze As Siberix.Report.Table.ICell
            CellaScadenze = RigaScadenze.AddCell
            CellaScadenze.Paddings.Vertical = 1
            CellaScadenze.Paddings.Horizontal = 1
            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
            Dim TestoScadenze As Siberix.Report.Text.IText
            TestoScadenze = CellaScadenze.AddText
            TestoScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoScadenze.Style = StileIndirizzoClientePiccolo
            TestoScadenze.AddContent(If(Language.ContainsKey("germ_scadenze"), Language("germ_scadenze"), "germ_scadenze"))

            CellaScadenze = RigaScadenze.AddCell
            CellaScadenze.Paddings.Vertical = 1
            CellaScadenze.Paddings.Horizontal = 1
            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
            TestoScadenze = CellaScadenze.AddText
            TestoScadenze.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoScadenze.Style = StileIndirizzoClientePiccolo
            TestoScadenze.AddContent(If(Language.ContainsKey("germ_importoscadenza"), Language("germ_importoscadenza"), "germ_importoscadenza"))

            ' i starts at 1, but each deadline loop assigns it from 0, so a loop never starts from
            ' 1.
            Dim i = 1
            ' Deadlines and the totals cell need an invoice with a positive key. For any other
            ' header, only the two column labels are drawn here, and blank cells of width 10 and
            ' 15 take the place of the totals.
            If TestataFattura.Chiave > 0 Then
                'Calcolo l'importo del totale delle scadenze già riscosse
                Dim StrSqlAcconti As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                Dim mc As New Odbc.OdbcCommand(StrSqlAcconti, DBData)
                ' ExecuteScalar returns the first column of the first row, which here is the
                ' single sum for the invoice.
                Dim retValue As Object = mc.ExecuteScalar
                Dim TotAcconto As Decimal = 0
                ' SUM over no matching rows still returns one row holding NULL. That arrives as
                ' DBNull, and TotAcconto stays at 0.
                If retValue IsNot System.DBNull.Value Then
                    ' Implicit conversion from the returned Object to Decimal. Advances of 150.00
                    ' and 50.00 give TotAcconto 200.00.
                    TotAcconto = retValue
                End If

                'compongo le scadenze
                Dim ArrScad As ArrayList = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.Cliente)
                Dim ArrScadManuali As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' One holder per source, each of the element type of its list. Each loop casts the
                ' current element into the matching holder.
                Dim ObjScad As New PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita
                Dim ObjScadElenco As New PWKernel.FunzioniScadenziari.Scadenza
                Dim ObjScadModPag As New PWKernel.FunzioniModalitaPagamento.Scadenza

                ' Deadlines come from the first non-empty source, and sources are never merged.
                ' First come the deadlines stored on the invoice, then the customer ledger
                ' entries, and only when both are empty a schedule computed from the payment mode.
                If Not ArrScadManuali Is Nothing AndAlso ArrScadManuali.Count > 0 Then
                    For i = 0 To ArrScadManuali.Count - 1
                        RigaScadenze = Scadenze.AddRow
                        ObjScad = ArrScadManuali(i)
                        CellaScadenze = RigaScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        Dim TestoScadenzeElenco As Siberix.Report.Text.IText
                        TestoScadenzeElenco = CellaScadenze.AddText
                        TestoScadenzeElenco.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoScadenzeElenco.Style = StileIndirizzoClientePiccolo
                        ' DataScadenza must be a yyyyMMdd value. A bad one throws, and the catch
                        ' leaves the deadlines table unfinished and adds neither the VAT cell nor
                        ' the totals cell.
                        TestoScadenzeElenco.AddContent(Date.ParseExact(CStr(ObjScad.DataScadenza), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                        CellaScadenze = RigaScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        TestoScadenzeElenco = CellaScadenze.AddText
                        TestoScadenzeElenco.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoScadenzeElenco.Style = StileIndirizzoClientePiccolo
                        ' Negative deadline amounts are printed without their sign, so -150.00
                        ' shows as 150.00. The ledger branch below does the same.
                        If ObjScad.Importo < 0 Then
                            TestoScadenzeElenco.AddContent((ObjScad.Importo * -1).ToString("N" & NumeroDecimaliValori))
                        Else
                            TestoScadenzeElenco.AddContent(ObjScad.Importo.ToString("N" & NumeroDecimaliValori))
                        End If
                    Next
                ElseIf Not ArrScad Is Nothing AndAlso ArrScad.Count <> 0 Then
                    For i = 0 To ArrScad.Count - 1
                        RigaScadenze = Scadenze.AddRow
                        ObjScadElenco = ArrScad(i)
                        CellaScadenze = RigaScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        Dim TestoScadenzeElenco As Siberix.Report.Text.IText
                        TestoScadenzeElenco = CellaScadenze.AddText
                        TestoScadenzeElenco.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoScadenzeElenco.Style = StileIndirizzoClientePiccolo

                        ' Both branches print the same date; only the amount below depends on the
                        ' sign.
                        If ObjScadElenco.Importo < 0 Then
                            TestoScadenzeElenco.AddContent(Date.ParseExact(CStr(ObjScadElenco.DataScadenza), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        Else
                            TestoScadenzeElenco.AddContent(Date.ParseExact(CStr(ObjScadElenco.DataScadenza), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                        End If


                        CellaScadenze = RigaScadenze.AddCell
                        CellaScadenze.Paddings.Vertical = 1
                        CellaScadenze.Paddings.Horizontal = 1
                        CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
                        TestoScadenzeElenco = CellaScadenze.AddText
                        TestoScadenzeElenco.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoScadenzeElenco.Style = StileIndirizzoClientePiccolo

                        If ObjScadElenco.Importo < 0 Then
                            TestoScadenzeElenco.AddContent((ObjScadElenco.Importo * -1).ToString("N" & NumeroDecimaliValori))
                        Else
                            TestoScadenzeElenco.AddContent(ObjScadElenco.Importo.ToString("N" & NumeroDecimaliValori))
                        End If

                    Next
                Else
                    'cosi' e' provvisorio (per le fatture inserite senza scadenze libere)
                    ArrScad = FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotAcconto, TotaleIvaFattura, Intestatario.AttributiFinanziari, 0, 0)

                    ' The computed schedule spreads the invoice total less advances already
                    ' recorded. For example, Totale 1,000.00 with 200.00 in advances gives 800.00,
                    ' with TotaleIvaFattura passed as the tax part. Each printed amount is the
                    ' installment plus its VAT share.
                    If Not ArrScad Is Nothing AndAlso ArrScad.Count > 0 Then
                        For i = 0 To ArrScad.Count - 1
                            RigaScadenze = Scadenze.AddRow
                            ObjScadModPag = ArrScad(i)
                            CellaScadenze = RigaScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            Dim TestoScadenzeElenco As Siberix.Report.Text.IText
                            TestoScadenzeElenco = CellaScadenze.AddText
                            TestoScadenzeElenco.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoScadenzeElenco.Style = StileIndirizzoClientePiccolo
                            TestoScadenzeElenco.AddContent(Date.ParseExact(CStr(ObjScadModPag.DataScadenza), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))

                            CellaScadenze = RigaScadenze.AddCell
                            CellaScadenze.Paddings.Vertical = 1
                            CellaScadenze.Paddings.Horizontal = 1
                            CellaScadenze.Width = New Siberix.Report.RelativeWidth(50)
                            TestoScadenzeElenco = CellaScadenze.AddText
                            TestoScadenzeElenco.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoScadenzeElenco.Style = StileIndirizzoClientePiccolo
                            ' ValoreRata plus ValoreIva prints as computed, with no sign handling.
                            ' Unlike the stored and ledger branches, a negative installment keeps
                            ' its minus.
                            TestoScadenzeElenco.AddContent((ObjScadModPag.ValoreRata + ObjScadModPag.ValoreIva).ToString("N" & NumeroDecimaliValori))
                        Next
                    End If
                End If
            End If


            'STAMPO CELLA IVA
            TableCell = TableRow.AddCell()
            ' StampaCellaIva reads the stored tax rows itself. Nothing computed in this method is
            ' passed to it.
            StampaCellaIva(DBData, TableCell, TestataFattura)

            If TestataFattura.Chiave > 0 Then
                TableCell = TableRow.AddCell()
                ' The totals cell sets its own width of 30, so a found invoice's row reads 30, 40,
                ' 30.
                StampaCellaTotale(TableCell, TestataFattura)
            Else
                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(10)
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                Dim Testo As Siberix.Report.Text.IText
                Testo = TableCell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StileTitoloBold
                ' A single space, so the placeholder cell has a text line with nothing visible.
                Testo.AddContent(" ")


                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(15)
                TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                Dim TestoRiggaDestro As Siberix.Report.Text.IText
                TestoRiggaDestro = TableCell.AddText
                TestoRiggaDestro.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TestoRiggaDestro.Style = StileTitoloBold
                TestoRiggaDestro.AddContent(" ")


            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the associated delivery-note block as one full-width row. For each address or holder,
    ''' a heading line is followed by a date and text row for each delivery note. The
    ''' "germ_bloccoddtassociate" lookup is direct and throws if the key is missing.
    ''' </summary>
    Private Sub PDF_Body_Dati_DDTAssociate(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ListaIndirizzo_DDT As SortedList)

        Try
            Dim StileTitolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileGenerico As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StileTestoCorpo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9), Siberix.Graphics.Brushes.Black)

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim Testo As Siberix.Report.Text.IText


            ' One row with a single 100-wide cell inside the lines table. Only its left and right
            ' borders carry the table's outer sides through the block.
            TableRow = TablePrincipale.AddRow
            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(100)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim TableDDT As Siberix.Report.Table.ITable
            TableDDT = TableCell.AddTable
            TableDDT.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Dim RowDDT As Siberix.Report.Table.IRow
            Dim CelDDT As Siberix.Report.Table.ICell
            RowDDT = TableDDT.AddRow
            CelDDT = RowDDT.AddCell()

            CelDDT.Paddings.Top = 20
            CelDDT.Paddings.Bottom = 5
            Testo = CelDDT.AddText()

            Testo.Style = StileTitolo

            ' The line break after the heading adds an empty line below it within the cell.
            Testo.AddContent(Language("germ_bloccoddtassociate") & Environment.NewLine)


            Dim VoceIndirizzo As DictionaryEntry
            ' Walked through an IDictionaryEnumerator. de.Current yields each entry as a
            ' DictionaryEntry: the prefixed key and its SortedList of delivery notes.
            Dim de As IDictionaryEnumerator = ListaIndirizzo_DDT.GetEnumerator()
            ' SortedList enumerates in key order, so address keys and element keys are interleaved
            ' by their full text, prefix included.
            Do While de.MoveNext()
                VoceIndirizzo = de.Current
                Dim DataDDTString As String = ""


                RowDDT = TableDDT.AddRow
                ' One full-width row per address or element holds the heading text built below.
                CelDDT = RowDDT.AddCell()
                CelDDT.Paddings.Vertical = 1
                CelDDT.Paddings.Horizontal = 1
                CelDDT.Width = New Siberix.Report.RelativeWidth(100)
                Testo = CelDDT.AddText()

                Testo.Style = StileTestoCorpo
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Dim ObjIndirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
                ' ObjIndirizzo is reloaded only on the address branch. The heading below tests its
                ' Codice to choose between the address form and the company-name form.
                Dim Obj As New PWKernel.FunzioniElementi.AnagraficaElementi

                ' Keys carry a two-character prefix. "I-" is followed by an address key; any other
                ' key holds an element code after its first two characters. Both branches strip
                ' two characters. DictionaryEntry is a structure, so assigning Key changes only
                ' this local copy, never the SortedList.
                If VoceIndirizzo.Key.ToString.StartsWith("I-") Then
                    VoceIndirizzo.Key = VoceIndirizzo.Key.ToString.Remove(0, 2)
                    ' CInt on the remaining text throws if it is not numeric. An address or
                    ' element that cannot be found throws as well. In either case the rest of the
                    ' delivery-note block is skipped and the error is logged.
                    ObjIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CInt(VoceIndirizzo.Key.ToString()))

                    If ObjIndirizzo.Codice <= 0 Then
                        Throw New Exception("er_prelevaAnagraficaIndirizzo_" & VoceIndirizzo.Key.ToString)
                    End If
                    ' The element is read with just the connection and its code, unlike the holder
                    ' lookup in GeneraStampa, which passes an address mode and five flags.
                    Obj = FunzioniElementi.PrelevaAnagraficaElementi(DBData, ObjIndirizzo.Elemento)
                    If Obj.Codice = "" Then
                        Throw New Exception("er_prelevaAnagraficaElemento_" & ObjIndirizzo.Elemento)
                    End If
                Else
                    VoceIndirizzo.Key = VoceIndirizzo.Key.ToString.Remove(0, 2)
                    Obj = FunzioniElementi.PrelevaAnagraficaElementi(DBData, CStr(VoceIndirizzo.Key))
                    If Obj.Codice = "" Then
                        Throw New Exception("er_prelevaAnagraficaElemento_" & VoceIndirizzo.Key.ToString)
                    End If
                End If
                Dim Intestazione As String = ""
                If ObjIndirizzo.Codice > 0 Then
                    ' CIG and CUP are added only when both are present; if either is empty,
                    ' neither is printed. Address entries show locality, street and number, while
                    ' element entries show the company name.
                    If Obj.AttributiFinanziari.Cig = "" OrElse Obj.AttributiFinanziari.Cup = "" Then
                        Intestazione = Environment.NewLine & ObjIndirizzo.Localita & " " & ObjIndirizzo.Via & " " & ObjIndirizzo.Civico
                    Else
                        Intestazione = Environment.NewLine & ObjIndirizzo.Localita & " " & ObjIndirizzo.Via & " " & ObjIndirizzo.Civico &
                        " - CIG: " & Obj.AttributiFinanziari.Cig & " - CUP: " & Obj.AttributiFinanziari.Cup

                    End If
                Else
                    If Obj.AttributiFinanziari.Cig = "" OrElse Obj.AttributiFinanziari.Cup = "" Then
                        Intestazione = Environment.NewLine & Obj.RagioneSociale
                    Else
                        Intestazione = Environment.NewLine & Obj.RagioneSociale &
                        " - CIG: " & Obj.AttributiFinanziari.Cig & " - CUP: " & Obj.AttributiFinanziari.Cup

                    End If

                End If

                ' The heading starts with a line break, so it sits one line below the top of its
                ' cell.
                Testo.AddContent(Intestazione)

                Dim ListaDate As New SortedList
                ' Each value is a SortedList keyed by delivery-note date in yyyyMMdd form.
                ' Fixed-width digit text sorts in date order, so rows print oldest first. The
                ' value is printed through ToString as it stands.
                ListaDate = VoceIndirizzo.Value
                Dim de1 As IDictionaryEnumerator = ListaDate.GetEnumerator()
                Do While de1.MoveNext()
                    Dim VoceDDT As DictionaryEntry = de1.Current

                    DataDDTString = Date.ParseExact(CStr(VoceDDT.Key), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")


                    RowDDT = TableDDT.AddRow
                    CelDDT = RowDDT.AddCell()
                    CelDDT.Paddings.Vertical = 1
                    CelDDT.Paddings.Horizontal = 1
                    ' Each delivery note gets a row: a 10-wide date cell, then a 90-wide cell with
                    ' the stored text.
                    CelDDT.Width = New Siberix.Report.RelativeWidth(10)
                    Testo = CelDDT.AddText()
                    Testo.Style = StileGenerico
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.AddContent(DataDDTString)

                    CelDDT = RowDDT.AddCell()
                    CelDDT.Paddings.Vertical = 1
                    CelDDT.Paddings.Horizontal = 1
                    CelDDT.Width = New Siberix.Report.RelativeWidth(90)
                    Testo = CelDDT.AddText()
                    Testo.Style = StileGenerico
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Testo.AddContent(VoceDDT.Value.ToString())
                Loop
            Loop
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Grouped listing: head notes, merged lines, foot notes, advance payments and a closing row.
    ''' Delivery notes are listed in their own block afterwards, not inline.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_AssociaRigheUguali(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try

            Dim StileGenerico As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText


            ' Same note query and TESTATA and FONDO filters as the ungrouped listing. Change both
            ' copies together so the two layouts print the same notes.
            Dim ListaNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.L, PWKernel.FunzioniCommenti.NoteDaRecuperare.Note)
            For Each objTmp As PWKernel.FunzioniCommenti.Nota In ListaNote
                If (objTmp.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" _
                    AndAlso (objTmp.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                    TableRow = Table.AddRow
                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(7)
                    TableCell = TableRow.AddCell()
                    TableCell.Width = New Siberix.Report.RelativeWidth(43)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Paddings.Horizontal = 3
                    TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileGenerico
                    Text.AddContent(objTmp.Nota)


                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                End If
            Next

            'raggruppo le righe in modo da ottenere quante piu' associazione tra righe differenti
            'ES: cappello uomo ripetuto 10 volte in 10 righe differenti e cappello 2 bimbo ripetuto un altra volta: sarà un rigo unico...

            Dim ListaProdotti As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVenditaOrdinatePerProdottoPrezzoIvaSconto(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.L, "")
            ' The sorted lines and the header go to RicalcolaRigheConRaggruppamento, and its
            ' result replaces ListaProdotti. Only the returned rows are printed.
            ListaProdotti = FunzioniFattureVendita.RicalcolaRigheConRaggruppamento(ListaProdotti, TestataFattura)
            ' A Nothing result throws before any line is drawn. Head notes already added stay, but
            ' lines, foot notes, advances and the closing row are left out.
            If ListaProdotti Is Nothing Then Throw New Exception("er_RicalcolaRigheConRaggruppamento")

            For Each objProdotto As PWKernel.FunzioniFattureVendita.RigaFattura In ListaProdotti
                ' Only rows with a positive key are printed. Any other row is dropped from the
                ' grouped listing.
                If objProdotto.Chiave > 0 Then
                    ' Each row goes through StampaRigaProdotto, which prints it, adds its amount
                    ' to ElencoImponibili, then adds its components and notes.
                    StampaRigaProdotto(DBData, Table, objProdotto, ElencoImponibili, ObjCausale)
                End If
            Next
            For Each objTmp As PWKernel.FunzioniCommenti.Nota In ListaNote
                If (objTmp.CampiCodice("POSIZIONE") & "").Trim = "FONDO" _
                     AndAlso (objTmp.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then

                    TableRow = Table.AddRow
                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(7)
                    TableCell = TableRow.AddCell()
                    TableCell.Width = New Siberix.Report.RelativeWidth(43)
                    TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                    TableCell.Paddings.Vertical = 3
                    TableCell.Paddings.Horizontal = 3
                    TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileGenerico
                    Text.AddContent(objTmp.Nota)


                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 3
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(10)

                    TableCell = TableRow.AddCell()
                    TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    TableCell.Paddings.Vertical = 3
                    TableCell.Width = New Siberix.Report.RelativeWidth(5)

                End If
            Next

            'Stampo eventuali acconti o anticipi gia' erogati

            Dim StrSql As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' Same advance query and row layout as the ungrouped listing.
            Dim objCommand As New Odbc.OdbcCommand(StrSql, DBData)
            Dim myAdapter As New Odbc.OdbcDataAdapter(objCommand)
            Dim dtAnticipi As New DataTable
            myAdapter.Fill(dtAnticipi)

            For Each objAcconto As DataRow In dtAnticipi.Rows
                TableRow = Table.AddRow
                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(7)
                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(43)
                TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                TableCell.Paddings.Vertical = 3
                TableCell.Paddings.Horizontal = 3
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StileGenerico
                ' Same advance-payment row as the ungrouped listing, with the same yyyyMMdd
                ' requirement on DATA.
                Text.AddContent("Già pagato con acconto in data " & Date.ParseExact(CStr(objAcconto.Item("DATA")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(CStr(objAcconto.Item("VALORE"))).ToString("N" & NumeroDecimaliValori))


                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(5)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Paddings.Vertical = 3
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New Siberix.Report.RelativeWidth(10)

                TableCell = TableRow.AddCell()
                TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                TableCell.Paddings.Vertical = 3
                TableCell.Width = New Siberix.Report.RelativeWidth(5)

            Next

            TableRow = Table.AddRow

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(43)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileGenerico
            Text.AddContent("")


            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(5)

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 3
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Paddings.Vertical = 3
            TableCell.Width = New Siberix.Report.RelativeWidth(10)

            TableCell = TableRow.AddCell()
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Paddings.Vertical = 3
            TableCell.Width = New Siberix.Report.RelativeWidth(5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Accumulates a taxable amount under its VAT code. A new code is added with the value, and an
    ''' existing one has the value added. Appending "" turns a Nothing code into the key "", so
    ''' lines without a code share one entry. Adding 100 then 50 under A leaves 150 under A.
    ''' </summary>
    Private Sub AggiungiImponibile(ByVal ElencoImponibili As Hashtable, ByVal CodiceIva As String, ByVal Valore As Decimal)
        Dim Chiave As String = CodiceIva & ""
        If ElencoImponibili.ContainsKey(Chiave) Then
            ' CDec converts the stored Object back before the addition, and the sum is stored
            ' again as Decimal.
            ElencoImponibili(Chiave) = CDec(ElencoImponibili(Chiave)) + Valore
        Else
            ElencoImponibili.Add(Chiave, Valore)
        End If
    End Sub
    ''' <summary>
    ''' Two rows count as equal when product, price, VAT code, ScontoNC, all nine discounts, row
    ''' type and Omaggio match. Quantity and description play no part. An exception counts as
    ''' "different".
    ''' </summary>
    Private Function ProdottoUgualeAlPrecedente(ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByVal OldRigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura) As Boolean
        Try
            ' Fields are compared in this order. The first difference returns False without
            ' reading the rest.
            If RigaFattura.Prodotto <> OldRigaFattura.Prodotto Then
                Return False
            End If
            If RigaFattura.Prezzo <> OldRigaFattura.Prezzo Then
                Return False
            End If
            If RigaFattura.CodiceIva <> OldRigaFattura.CodiceIva Then
                Return False
            End If
            If RigaFattura.ScontoNC <> OldRigaFattura.ScontoNC Then
                Return False
            End If
            If RigaFattura.Sconto1 <> OldRigaFattura.Sconto1 Then
                Return False
            End If
            If RigaFattura.Sconto2 <> OldRigaFattura.Sconto2 Then
                Return False
            End If
            If RigaFattura.Sconto3 <> OldRigaFattura.Sconto3 Then
                Return False
            End If
            If RigaFattura.Sconto4 <> OldRigaFattura.Sconto4 Then
                Return False
            End If
            If RigaFattura.Sconto5 <> OldRigaFattura.Sconto5 Then
                Return False
            End If
            If RigaFattura.Sconto6 <> OldRigaFattura.Sconto6 Then
                Return False
            End If
            If RigaFattura.Sconto7 <> OldRigaFattura.Sconto7 Then
                Return False
            End If
            If RigaFattura.Sconto8 <> OldRigaFattura.Sconto8 Then
                Return False
            End If
            If RigaFattura.Sconto9 <> OldRigaFattura.Sconto9 Then
                Return False
            End If
            If RigaFattura.TipoRiga <> OldRigaFattura.TipoRiga Then
                Return False
            End If
            If RigaFattura.Omaggio <> OldRigaFattura.Omaggio Then
                Return False
            End If
            ' Every compared field matched.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Draws one merged row in the same eight columns as the ungrouped listing, then its bill of
    ''' materials and notes. No delivery-note reference row is written here.
    ''' </summary>
    Private Sub StampaRigaProdotto(ByVal DBData As Odbc.OdbcConnection, ByVal Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try

            Dim StileGenerico As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            Dim DescrizioneRiga As String = RigaFattura.DescrizioneProdotto

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText


            TableRow = Table.AddRow()
            TableCell = TableRow.AddCell()
            Text = TableCell.AddText
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(7)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileGenerico
            Text.AddContent(RigaFattura.Prodotto)

            TableCell = TableRow.AddCell()

            TableCell.Width = New Siberix.Report.RelativeWidth(43)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileGenerico

            Text.AddContent(DescrizioneRiga)

            TableCell = TableRow.AddCell()
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(5)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileGenerico
            If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                Text.AddContent(RigaFattura.UnitaMisura)
            End If
            TableCell = TableRow.AddCell()
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Same test as in the ungrouped listing: a quantity shows only when it is above zero
            ' and the row type is Preventivo, DistintaBase or Commento. Keep the two copies
            ' identical.
            If RigaFattura.Quantita > 0 AndAlso (Not (RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Preventivo AndAlso RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.DistintaBase) OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento) Then
                Text = TableCell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StileGenerico
                Text.AddContent(RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
            End If


            TableCell = TableRow.AddCell()
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileGenerico
            ' Same zero test as the ungrouped listing: negative prices print, and zero is blank.
            If RigaFattura.Prezzo <> 0 Then
                Text.AddContent(RigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
            End If

            TableCell = TableRow.AddCell()
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileGenerico
            Dim Stringa_Sconti As String = ""

            ' Same three-discount rule as the ungrouped listing. Sconto4 to Sconto9 still decide
            ' grouping but are never printed.
            If RigaFattura.Sconto1 <> 0 Then
                Stringa_Sconti += RigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
            End If

            If RigaFattura.Sconto2 <> 0 Then
                Stringa_Sconti += If(Stringa_Sconti = "", "", ",") & RigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            If RigaFattura.Sconto3 <> 0 Then
                Stringa_Sconti += If(Stringa_Sconti = "", "", ",") & RigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
            End If
            Text.AddContent(Stringa_Sconti)

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(10)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileGenerico


            ' Commento rows and zero-price rows skip the amount and AggiungiImponibile, as in the
            ' ungrouped listing.
            If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento AndAlso RigaFattura.Prezzo <> 0 Then

                ' Same amount rules as the ungrouped listing: zero under InvertiImportoImposta,
                ' the "omaggio" label for free items, otherwise VaTot rounded half to even.
                If ObjCausale.InvertiImportoImposta Then
                    Text.AddContent(Math.Round(0D, 2).ToString("N" & NumeroDecimaliValori))
                Else

                    If RigaFattura.Omaggio Then
                        Text.AddContent(If(Language.ContainsKey("omaggio"), Language("omaggio"), "omaggio"))
                    Else
                        Text.AddContent(Math.Round(RigaFattura.VaTot, 2).ToString("N" & NumeroDecimaliValori))
                    End If

                End If
                ' The amount added follows the printed one: zero for reversed or free rows, VaTot
                ' otherwise. The Hashtable gets VaTot unrounded while the cell shows it rounded to
                ' two places, so 10.005 adds 10.005 but prints as 10.00.
                AggiungiImponibile(ElencoImponibili, RigaFattura.CodiceIva, If(ObjCausale.InvertiImportoImposta OrElse RigaFattura.Omaggio, 0D, RigaFattura.VaTot))

            End If

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(5)
            TableCell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TableCell.Paddings.Vertical = 3
            TableCell.Paddings.Horizontal = 3
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Text = TableCell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileGenerico
            Dim NomeIva As String = ""
            If (RigaFattura.CodiceIva & "").Trim() <> "" Then
                NomeIva = Utility.GetCodeValue(DBData, "an_assogiva", RigaFattura.CodiceIva, "CODICE", "ESENZIONE")
            End If
            If (NomeIva & "").ToString.Trim() <> "" Then
                Text.AddContent(NomeIva)
            Else
                Text.AddContent(RigaFattura.CodiceIva)
            End If

            If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DistintaBase Then
                PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaFattura)
            End If
            ' Notes are added after any components, so they follow the whole bill of materials.
            PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the 40-wide VAT summary cell with columns VAT, taxable, spacer and tax at widths 35,
    ''' 28, 9 and 28. The blank padding rows use a single 100-wide cell. The labels "germ_iva",
    ''' "germ_imponibile", "germ_imposta" and "totale" are direct lookups and throw if missing.
    ''' </summary>
    Private Sub StampaCellaIva(ByRef DBdata As Odbc.OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim StileTitoloBold As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitoloPiccolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitoloPiccolissimo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)

            ' Width 40, the middle of the 30, 40, 30 row. There is no right border here because
            ' the totals cell draws all four of its own.
            Cell.Width = New Siberix.Report.RelativeWidth(40)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim Table As Siberix.Report.Table.ITable
            ' An inner four-column table: a label row, the stored VAT rows, blank filler rows,
            ' then the totals row.
            Table = Cell.AddTable

            Dim TableRow As Siberix.Report.Table.IRow
            Dim TableCell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            TableRow = Table.AddRow
            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Width = New Siberix.Report.RelativeWidth(35)

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileTitoloPiccolissimo
            Text.AddContent(Language("germ_iva"))

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Width = New Siberix.Report.RelativeWidth(28)

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileTitoloPiccolissimo
            Text.AddContent(Language("germ_imponibile"))

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Width = New Siberix.Report.RelativeWidth(9)

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileTitoloPiccolissimo
            ' The 9-wide column is a spacer and holds a space in every row.
            Text.AddContent(" ")

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Width = New Siberix.Report.RelativeWidth(28)

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileTitoloPiccolissimo
            Text.AddContent(Language("germ_imposta"))

            Dim i As Integer = 0
            Dim Totaleimponibile As Decimal = 0
            Dim Totaleimposta As Decimal = 0
            ' The summary reads the tax rows stored for the invoice through
            ' RecuperaListaCoGeImposteFat, not the taxable amounts passed in ElencoImponibili. Its
            ' totals therefore follow those stored rows, independently of the printed lines.
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBdata, TestataFattura.Chiave)
            ' For Each assigns each list element to ObjImpIva_Fatt, so the instance created here
            ' is replaced on the first pass.
            Dim ObjImpIva_Fatt As New PWKernel.FunzioniFattureVendita.CoGeImposteFat
            If Not ListaRighe Is Nothing AndAlso ListaRighe.Count > 0 Then
                For Each ObjImpIva_Fatt In ListaRighe
                    i += 1
                    TableRow = Table.AddRow

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 1
                    TableCell.Paddings.Horizontal = 1
                    TableCell.Width = New Siberix.Report.RelativeWidth(35)

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileTitoloPiccolissimo
                    ' Code and description joined with " - ". The supplementary description used
                    ' in the bottom row's tax loop is not shown here.
                    Text.AddContent(ObjImpIva_Fatt.CodIva & " - " & Utility.GetCodeValue(DBdata, "an_assogiva", ObjImpIva_Fatt.CodIva, "CODICE", "DESCRIZIONE") & "")

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 1
                    TableCell.Paddings.Horizontal = 1
                    TableCell.Width = New Siberix.Report.RelativeWidth(28)

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = StileTitoloPiccolissimo
                    Text.AddContent(ObjImpIva_Fatt.Importo.ToString("N" & NumeroDecimaliValori))
                    ' Sums the unformatted stored amounts, while each row prints rounded by the N
                    ' format, so the printed total can differ from the sum of the printed rows.
                    ' Under N0, two rows of 1.40 print as 1 and 1 but total 3.
                    Totaleimponibile += ObjImpIva_Fatt.Importo

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 1
                    TableCell.Paddings.Horizontal = 1
                    TableCell.Width = New Siberix.Report.RelativeWidth(9)

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileTitoloPiccolissimo
                    Text.AddContent(" ")

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 1
                    TableCell.Paddings.Horizontal = 1
                    TableCell.Width = New Siberix.Report.RelativeWidth(28)

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = StileTitoloPiccolissimo
                    Text.AddContent(ObjImpIva_Fatt.Imposta.ToString("N" & NumeroDecimaliValori))
                    ' The tax column sums the same way, so the same rounding difference can appear
                    ' in the tax total.
                    Totaleimposta += ObjImpIva_Fatt.Imposta
                Next
            End If
            'Stampo righe vuote con codifiche Iva per completare la tabella
            If i < 3 Then
                ' For i = i To 3 runs 4 - i times. With no VAT rows, 4 blank rows are added. With
                ' 1 row, 3 are added, and with 2 rows, 2 are added, so the body has 4 rows in each
                ' of these cases. With exactly 3 rows nothing is added, and more rows are printed
                ' as they come.
                For i = i To 3
                    TableRow = Table.AddRow

                    TableCell = TableRow.AddCell()
                    TableCell.Paddings.Vertical = 1
                    TableCell.Paddings.Horizontal = 1
                    TableCell.Width = New Siberix.Report.RelativeWidth(100)

                    Text = TableCell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileTitoloPiccolissimo
                    Text.AddContent(" ")
                Next
            End If

            ' Totals row. Black top borders over the taxable and tax columns mark the sum lines.
            TableRow = Table.AddRow

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Width = New Siberix.Report.RelativeWidth(35)

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileTitoloPiccolissimo
            Text.AddContent(Language("totale"))

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Width = New Siberix.Report.RelativeWidth(28)
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileTitoloPiccolissimo
            Text.AddContent(Totaleimponibile.ToString("N" & NumeroDecimaliValori))

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Width = New Siberix.Report.RelativeWidth(9)

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileTitoloPiccolissimo
            Text.AddContent(" ")

            TableCell = TableRow.AddCell()
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Width = New Siberix.Report.RelativeWidth(28)
            TableCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileTitoloPiccolissimo
            Text.AddContent(Totaleimposta.ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            ' Errors here are logged under the fixed label "PWNET", not the login user.
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Fills the totals cell: Totale as taxable total, payment discount, total taxes, withholding
    ''' when present, a spacer, then the amount due. Each amount shows the invoice currency and the
    ''' value decimals.
    ''' </summary>
    Private Sub StampaCellaTotale(ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim StileTitoloBold As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitoloPiccolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitoloPiccolissimo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            Dim StileTitolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9), Siberix.Graphics.Brushes.Black)

            Cell.Width = New Siberix.Report.RelativeWidth(30)
            ' All four borders, closing the right edge of the bottom row.
            Cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim Table As Siberix.Report.Table.ITable
            ' An inner table of three columns, 40, 15 and 45: label, currency, amount.
            Table = Cell.AddTable

            Dim TableRow As Siberix.Report.Table.IRow

            TableRow = Table.AddRow
            Dim TableCell As Siberix.Report.Table.ICell

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(40)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim Text As Siberix.Report.Text.IText

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Text.Style = StileTitolo
            If Language.ContainsKey("germ_totaleimponibile") Then
                Text.AddContent(Language("germ_totaleimponibile"))
            Else
                ' The fallback text drops the "germ_" prefix of the key, unlike the header band,
                ' which falls back to the full key.
                Text.AddContent("totaleimponibile")
            End If

            Text.AddContent(": ")

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(15)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            Text.Style = StileTitolo
            Text.AddContent(TestataFattura.Valuta)

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(45)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            Text.Style = StileTitolo
            ' Totale is printed under the taxable-total label and is also the base of the amount
            ' due at the bottom.
            Text.AddContent(TestataFattura.Totale.ToString("N" & NumeroDecimaliValori))

            TableRow = Table.AddRow
            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(40)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Text.Style = StileTitolo
            If Language.ContainsKey("germ_scontopagamento") Then
                Text.AddContent(Language("germ_scontopagamento"))
            Else
                Text.AddContent("scontopagamento")
            End If
            ' The rate shows only when it is not zero, but the amount cell below always prints.
            ' With no discount under N2 it prints -0.00.
            If TestataFattura.ScontoPagamento <> 0 Then
                ' N0 prints the payment discount percentage with no decimals, so a fractional rate
                ' appears rounded. The amount beside it keeps the value decimals.
                Text.AddContent(" " & TestataFattura.ScontoPagamento.ToString("N0") & "%")
            End If
            Text.AddContent(": ")

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(15)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            Text.Style = StileTitolo
            Text.AddContent(TestataFattura.Valuta)

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(45)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            Text.Style = StileTitolo
            ' The deduction is shown by a "-" added as text in front of vaScontoPag, matching its
            ' subtraction in the amount due.
            Text.AddContent("-" & TestataFattura.vaScontoPag.ToString("N" & NumeroDecimaliValori))

            TableRow = Table.AddRow
            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(40)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Text.Style = StileTitolo
            If Language.ContainsKey("germ_totaleimposta") Then
                Text.AddContent(Language("germ_totaleimposta"))
            Else
                Text.AddContent("totaleimposta")
            End If
            Text.AddContent(": ")

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(15)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            Text.Style = StileTitolo
            Text.AddContent(TestataFattura.Valuta)

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(45)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            Text.Style = StileTitolo
            ' TotaleImposte comes from the header, not from the VAT summary cell's sum or the
            ' bottom row's tax loop.
            Text.AddContent(TestataFattura.TotaleImposte.ToString("N" & NumeroDecimaliValori))

            ' The withholding row is added only when TotRitenuta is not zero, so the cell has one
            ' row fewer otherwise.
            If TestataFattura.TotRitenuta <> 0 Then
                TableRow = Table.AddRow
                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(40)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

                Text.Style = StileTitolo
                If Language.ContainsKey("germ_totaleritenute") Then
                    Text.AddContent(Language("germ_totaleritenute"))
                Else
                    Text.AddContent("totaleritenute")
                End If
                Text.AddContent(": ")

                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(15)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

                Text.Style = StileTitolo
                Text.AddContent(TestataFattura.Valuta)

                TableCell = TableRow.AddCell()
                TableCell.Width = New Siberix.Report.RelativeWidth(45)
                TableCell.Paddings.Vertical = 1
                TableCell.Paddings.Horizontal = 1
                TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = TableCell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

                Text.Style = StileTitolo
                Text.AddContent(TestataFattura.TotRitenuta.ToString("N" & NumeroDecimaliValori))
            End If

            TableRow = Table.AddRow
            ' A single-cell spacer row holding a space separates the detail rows from the amount
            ' due.
            TableCell = TableRow.AddCell()

            Text = TableCell.AddText
            Text.Style = StileTitolo
            Text.AddContent(" ")

            TableRow = Table.AddRow
            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(40)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left

            Text.Style = StileTitoloBold
            If Language.ContainsKey("totale") Then
                Text.AddContent(Language("totale"))
            Else
                Text.AddContent("totale")
            End If
            Text.AddContent(": ")

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(15)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StileTitoloBold
            Text.AddContent(TestataFattura.Valuta)

            TableCell = TableRow.AddCell()
            TableCell.Width = New Siberix.Report.RelativeWidth(45)
            TableCell.Paddings.Vertical = 1
            TableCell.Paddings.Horizontal = 1
            TableCell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = TableCell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right

            Text.Style = StileTitoloBold
            ' Amount due is Totale + TotaleImposte - vaScontoPag - TotRitenuta. For example,
            ' 1,000.00 + 220.00 - 20.00 - 200.00 = 1,000.00. The CStr and Decimal.Parse pair
            ' round-trips the value through current-culture text before formatting.
            Text.AddContent(Decimal.Parse(CStr(TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta)).ToString("N" & NumeroDecimaliValori))

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
End Class
