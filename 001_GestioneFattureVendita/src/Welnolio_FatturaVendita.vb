''' <summary>
''' Builds an A4 portrait PDF of one sales invoice with the Siberix report library and returns
''' Utility.CryptData applied to the file path, or an empty string on failure. GeneraStampa opens
''' the company and system ODBC connections, loads the invoice header and its holder, and calls PDF.
''' PDF puts the label dictionary into the shared Language field, then builds the page header, the
''' page-number footer and the body, in that order. The body fills a table of rows and collects
''' per-VAT-code taxable sums in a Hashtable, which the totals footer turns into VAT lines, due
''' dates and totals. Every method catches and logs its own exceptions, so a failing part leaves its
''' section incomplete while the rest is still built and published.
''' </summary>
Public Class Welnolio_FatturaVendita
    ''' <summary>
    ''' One VAT summary line: the text shown for a VAT code, the taxable sum collected from the
    ''' invoice rows for that code, and the tax on it rounded to two decimals.
    ''' PDF_Body_TabellaFooter_TotaleFattura fills one per code, and StampaCellaIva prints them in
    ''' list order.
    ''' </summary>
    Private Structure DescIvaImponibileImposto
        Dim Desc As String
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
    End Structure
    ''' <summary>
    ''' Session credentials and connection strings. The constructor builds every kernel helper from
    ''' this one value, and Login.Utente tags the logged errors of every method except the two total
    ''' cells, which log under a fixed string.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper for code lookups (GetCodeValue), dictionaries, paths, string checks,
    ''' encryption and error logging. It is constructed from Login in New, so Login has to be
    ''' assigned before it.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary chosen per holder in PDF and read by every helper that prints a caption. No
    ''' helper may run before PDF has set it. Indexing a key that is not in it throws, and the
    ''' calling method's Catch logs that and stops the section; only StampaCellaTotale checks
    ''' ContainsKey first.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location passed to Utility.GetDictionary each time Language is loaded, together with the
    ''' two-letter language code.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' Reads the invoice data: the header, the header notes, the rows and the due dates stored with
    ''' the invoice.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    ''' <summary>
    ''' Registry lookups: the invoice holder with or without addresses, a shipping address by key,
    ''' and the VAT exemption declaration.
    ''' </summary>
    Private FunzioniElementi As PWKernel.FunzioniElementi
    ''' <summary>
    ''' Both methods that read products declare a local FunzioniProdotti with the same name. Inside
    ''' them the local hides this field.
    ''' </summary>
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    ''' <summary>
    ''' Computes due dates from the payment terms. It is the last source tried when the invoice has
    ''' no stored due dates and the ledger has none either.
    ''' </summary>
    Private FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento
    ''' <summary>
    ''' Reads the company bank record through the system connection for the bank line of the header
    ''' block.
    ''' </summary>
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    ''' <summary>
    ''' Reads the ledger due dates of the invoice. This is the second source tried for the due-date
    ''' table.
    ''' </summary>
    Private FunzioniScadenziari As PWKernel.FunzioniScadenziari
    ''' <summary>
    ''' Font family for the page footer and the whole totals area. The header block, the row
    ''' captions and the data rows name Arial directly, so changing this field alters only the
    ''' footer and the totals.
    ''' </summary>
    Private Carattere As String = "arial"
    ''' <summary>
    ''' Stores the session and builds every helper from it. Nothing here touches a database;
    ''' connections are opened later, by GeneraStampa, and are passed down as arguments.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
        FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        FunzioniScadenziari = New PWKernel.FunzioniScadenziari(Login)
    End Sub
    '*****************************************************************************************************
    '   Funzione che genera la stampa del documento
    '   Torna una stringa crittografata contenente il percorso del file generato
    '*****************************************************************************************************
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Two separate connections. DBData points at the company database and serves invoice,
        ' registry, VAT, payment and advance data. DBsys points at the system database and, in
        ' this class, reaches only the company page header and the bank lookup.
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBsys As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            ' Both are opened before anything is read. If either Open fails, the Catch logs it and
            ' returns an empty string, and Finally closes whichever connection did open.
            DBData.Open()
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            '***** Recupero della testata della fattura
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            ' A header with Chiave zero or below counts as not found. The whole print is then
            ' abandoned with a logged error and an empty return, so every method below always
            ' receives a positive key when reached from here.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")
            '***** Recupero dell'elemento intestatario
            Dim AnagraficaIntestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo, False, False, False, False, False)
            ' The file name is the FTV_ prefix plus the invoice number and date joined by an
            ' underscore and passed through ValidateString, with a .pdf extension. Every print of
            ' the same invoice therefore produces the same path inside the folder that CreatePath
            ' returns for PathfTemp.
            Dim NomeDoc As String = "FTV_" & Utility.ValidateString(TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura, TelnoVan.TelnoVan.MatchType.All) & ".pdf"
            Dim PathDoc As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathfTemp, "GENERIC", "", "", 0, "") & NomeDoc
            Dim Report As New Siberix.Report.Report
            '***** Creazione PDF della fattura
            PDF(DBData, DBsys, Report, TestataFattura, AnagraficaIntestatario)
            '***** Pubblicazione PDF
            Report.Publish(PathDoc, Siberix.Report.FileFormat.PDF)
            ' Closing here and again in Finally is harmless, because Finally first checks whether
            ' State is already Closed.
            DBData.Close()
            DBsys.Close()
            Return Utility.CryptData(PathDoc)

        Catch Err As Exception
            ' Any failure in opening, in the header lookup, in publishing or in encryption ends
            ' here. The error is logged under the session user, and the caller gets an empty
            ' string instead of a path.
            Utility.LogRecord(Err, Login.Utente)
            Return ""
        Finally
            ' Runs on success and on failure alike, and closes only the connections that are still
            ' open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try

    End Function
    '*****************************************************************************************************
    '   E' il gestiore della generazione del PDF, tutte le funzioni successive vengono chiamate da questa
    '*****************************************************************************************************
    Public Sub PDF(ByRef DBData As Odbc.OdbcConnection, _
                   ByRef DBsys As Odbc.OdbcConnection, _
                   ByRef Report As Siberix.Report.Report, _
                   ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                   ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' Language rule: a Nazione of 0 or 82 on the holder loads the Italian dictionary, and
            ' any other value loads the English one. For example, Nazione 0 gives Italian and
            ' Nazione 5 gives English. The choice goes into the shared field before any caption is
            ' printed.
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If
            ' A single section holds the whole document. The company header, the footer with page
            ' numbers and the body container all belong to it.
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            ' The company page header is built by PWKernel.Report from the system connection,
            ' which is the reason DBsys is passed this far.
            Dim ReportKernel As New PWKernel.Report(Login)
            ReportKernel.Welnolio_Header_V(Section, DBsys, "")
            ' The footer and page numbering are set up on the section before the body container is
            ' added below the header.
            PDF_Footer(Section)
            ' The body sits in a container named ContainerDati. PDF_Body fills it with the outer
            ' table that carries the data block and the totals row.
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            PDF_Body(DBData, DBsys, Container, TestataFattura, Intestatario)

        Catch Err As Exception
            ' Any error in this build, including a failed dictionary load, is logged here and not
            ' passed on. GeneraStampa then goes on to publish the section as it stands.
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            ' Footer text uses the shared Carattere font at 8 points in black.
            Dim Style As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8), Siberix.Graphics.Brushes.Black)
            With Section.AddFooter
                ' Repeat puts the 20-point footer on every page of the section.
                .Repeat = True
                .Height = 20.0F
                Dim PageNumbering As New Siberix.Report.Section.PageNumbering
                ' Fixed Italian template, whatever Language holds. The library fills the two
                ' placeholders with page numbers.
                PageNumbering.Template = "Pagina {0} di {1}"
                PageNumbering.Style = Style
                PageNumbering.OffsetY = -3.0F
                ' Continue and SkipFirst are both set off explicitly. The numbering object is then
                ' attached to the section itself, not to the footer created in the With block.
                PageNumbering.Continue = False
                PageNumbering.SkipFirst = False
                Section.PageNumbering = PageNumbering
            End With

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, _
                         ByRef DBSys As Odbc.OdbcConnection, _
                         ByVal Container As Siberix.Report.IContainer, _
                         ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                         ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' Outer table at full width, with 20-point spacing on top and both sides and 5 at the
            ' bottom. It receives two things in turn: the data block from PDF_Body_Dati, then the
            ' totals row from the footer methods.
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100.0F)
            TablePrincipale.Spacings.Top = 20.0F
            TablePrincipale.Spacings.Right = 20.0F
            TablePrincipale.Spacings.Left = 20.0F
            TablePrincipale.Spacings.Bottom = 5.0F
            ' lista degli imponibili calcolati sulla riga del documento
            Dim ListaImponibili As New Hashtable
            ' Must run before the footer call, because the footer reads ListaImponibili only after
            ' the rows have filled it. If row building fails early, the footer still runs with
            ' whatever the map holds, possibly nothing, and prints zero totals.
            PDF_Body_Dati(DBData, DBSys, TablePrincipale, TestataFattura, ListaImponibili)
            '*** Costruisce la tabella contenente le informazioni calcolate dalle righe del documento
            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, _
                              ByRef DBSys As Odbc.OdbcConnection, _
                              ByVal TablePrincipale As Siberix.Report.Table.ITable, _
                              ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                              ByRef ListaImponibili As Hashtable)
        Try
            '*** Innesta la tabella che conterrà i dati vari del documento
            Dim RigaPrincipaleIniziale As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim CellDatiDoc As Siberix.Report.Table.ICell = RigaPrincipaleIniziale.AddCell
            Dim TableDatiDoc As Siberix.Report.Table.ITable = CellDatiDoc.AddTable
            ' The nested table has no spacing, so the header block and the rows table touch and
            ' their light gray borders meet.
            TableDatiDoc.Spacings.All = 0.0F
            '*** Recupero dell'intestatario del documento con l'indirizzo di default
            Dim Mittente = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.RecuperoIndirizzoDefault, False, True, False, False, False)
            ' An empty Codice means the holder was not found. The throw skips both the header
            ' block and the rows, leaves ListaImponibili empty, and is logged by this method's
            ' Catch. PDF_Body then still builds the totals row.
            If (Mittente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            '*** INtestazione del Documento
            PDF_Body_Dati_Intestazione(DBData, DBSys, TableDatiDoc, TestataFattura, Mittente)
            '*** Righe del documento
            PDF_Body_Dati_RigheDoc(DBData, TableDatiDoc, TestataFattura, ListaImponibili)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    '*****************************************************************************************************
    '   Funzione che si preoccupa di inserire tutte le informazioni relative allo ZOPPO che contiene
    '   le principali informazioni del documento, Mittente, destinatari etc
    '*****************************************************************************************************
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection, _
                                           ByRef DBSys As Odbc.OdbcConnection, _
                                           ByRef TablePrincipale As Siberix.Report.Table.ITable, _
                                           ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                           ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            ' Styles: bold 9 for the title, plain 8 for values, and plain 5 for the small captions
            ' printed above each value. Every caption-and-value pair below follows that pattern.
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleIntestazioni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleDati As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Siberix.Graphics.Brushes.Black)
            Dim StyleVuoto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5.0F), Siberix.Graphics.Brushes.Black)
            ' The whole block is added to the nested table's header with Repeat set. Title,
            ' addresses, payment and tax data therefore appear again at the top of each page the
            ' table runs onto.
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True
            '*** In questa prima parte viene gestita tutta la testata
            Dim CellTestata As Siberix.Report.Table.ICell = Header.AddCell
            ' Reads TIPOCAUSALE of the invoice causale from an_causaliven. The trailing & "" turns
            ' a missing value into an empty string, so the comparison with N below still works
            ' when nothing is found.
            Dim CausaleNotaAccredito As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""
            Dim TabellaTesta As Siberix.Report.Table.ITable = CellTestata.AddTable
            Dim RigaTitolo As Siberix.Report.Table.IRow = TabellaTesta.AddRow
            Dim CellTitolo As Siberix.Report.Table.ICell = RigaTitolo.AddCell
            ' First row of the top block: a 40-wide title cell on the left, bottom-aligned, and a
            ' 60-wide address cell on the right.
            CellTitolo.Width = New Siberix.Report.RelativeWidth(40.0F)
            CellTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            Dim TabellaTitolo As Siberix.Report.Table.ITable = CellTitolo.AddTable
            Dim Riga As Siberix.Report.Table.IRow = TabellaTitolo.AddRow
            Dim CellTitoloTitolo As Siberix.Report.Table.ICell = Riga.AddCell
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(100.0F)
            CellTitoloTitolo.Paddings.Left = 3.0F
            Dim TestOggetto As Siberix.Report.Text.IText = CellTitoloTitolo.AddText
            TestOggetto.Spacings.Bottom = 3.0F
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleTitolo
            ' Title choice. A causale of type N prints the fixed text NOTA ACCREDITO in every
            ' language. Otherwise PreFattura selects the pro-forma label, and anything else the
            ' invoice label, both taken from Language. A type-N causale on a pro-forma therefore
            ' still prints NOTA ACCREDITO.
            If CausaleNotaAccredito = "N" Then
                TestOggetto.AddContent("NOTA ACCREDITO")
            Else
                If TestataFattura.PreFattura Then
                    TestOggetto.AddContent(Language("jalvevio_prefatturavendita"))
                Else
                    TestOggetto.AddContent(Language("jalvevio_fatturavendita"))
                End If
            End If
            ' The next two rows form a small grid of two 50-wide columns: captions for number and
            ' date in the tiny style, with the values beneath. The left, right and top borders
            ' draw the boxes.
            Riga = TabellaTitolo.AddRow
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(50.0F)
            CellTitoloTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleVuoto
            TestOggetto.AddContent(Language("jalvevio_numerofattura"))
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(50.0F)
            CellTitoloTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleVuoto
            TestOggetto.AddContent(Language("jalvevio_datafattura"))

            Riga = TabellaTitolo.AddRow
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(50.0F)
            CellTitoloTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleDati
            ' The number is printed as stored in the header, without formatting.
            TestOggetto.AddContent(TestataFattura.NumeroFattura)
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(50.0F)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleDati
            ' The stored date is an eight-digit year-month-day string. Only when Utility.IsDate
            ' accepts it is it parsed with that exact pattern and rewritten as day/month/year;
            ' otherwise a single space goes in.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TestOggetto.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
            Else
                TestOggetto.AddContent(" ")
            End If

            ' Right-hand cell: a two-by-two table with the captions holder and shipping address on
            ' top and the two address texts beneath, each 50 wide.
            Dim CellTesta As Siberix.Report.Table.ICell = RigaTitolo.AddCell
            CellTesta.Width = New Siberix.Report.RelativeWidth(60.0F)
            '*** In questa parte, in una tabella di due righe, viene gestito l'indirizzo
            Dim TabellaIndirizzo As Siberix.Report.Table.ITable = CellTesta.AddTable
            Dim RigaIndirizzo As Siberix.Report.Table.IRow = TabellaIndirizzo.AddRow
            Dim CellIndirizzo As Siberix.Report.Table.ICell = RigaIndirizzo.AddCell
            CellIndirizzo.Paddings.Vertical = 2.0F
            CellIndirizzo.Paddings.Horizontal = 3.0F
            CellIndirizzo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellIndirizzo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellIndirizzo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellIndirizzo.Width = New Siberix.Report.RelativeWidth(50.0F)
            Dim TestIndirizzo As Siberix.Report.Text.IText = CellIndirizzo.AddText()
            TestIndirizzo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestIndirizzo.Style = StyleVuoto
            TestIndirizzo.AddContent(Language("jalvevio_intestatario"))
            CellIndirizzo = RigaIndirizzo.AddCell
            CellIndirizzo.Paddings.Vertical = 2.0F
            CellIndirizzo.Paddings.Horizontal = 3.0F
            CellIndirizzo.Width = New Siberix.Report.RelativeWidth(50.0F)
            CellIndirizzo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellIndirizzo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestIndirizzo = CellIndirizzo.AddText()
            TestIndirizzo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestIndirizzo.Style = StyleVuoto
            TestIndirizzo.AddContent(Language("htpdoc_indirizzospedizione"))
            RigaIndirizzo = TabellaIndirizzo.AddRow
            CellIndirizzo = RigaIndirizzo.AddCell
            CellIndirizzo.Paddings.Vertical = 2.0F
            CellIndirizzo.Paddings.Horizontal = 5.0F
            CellIndirizzo.Width = New Siberix.Report.RelativeWidth(50.0F)
            CellIndirizzo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellIndirizzo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestIndirizzo = CellIndirizzo.AddText()
            TestIndirizzo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestIndirizzo.Style = StyleDati
            Dim Indirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
            ' Uses the first address of the default-address read. With no addresses, the freshly
            ' created AnagraficaIndirizzo stays, and the lines print without their parts; only the
            ' separators remain.
            If Intestatario.Indirizzi.Count > 0 Then Indirizzo = Intestatario.Indirizzi(0)
            ' Four lines: company name; street and house number; postcode, locality and province;
            ' and the country description, looked up in an_nazioni from the address Nazione code.
            Dim StringaIndirizzo As String = Intestatario.RagioneSociale & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
            StringaIndirizzo &= Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
            StringaIndirizzo &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
            TestIndirizzo.AddContent(StringaIndirizzo)

            CellIndirizzo = RigaIndirizzo.AddCell
            CellIndirizzo.Paddings.Vertical = 2.0F
            CellIndirizzo.Paddings.Horizontal = 5.0F
            CellIndirizzo.Width = New Siberix.Report.RelativeWidth(50.0F)
            CellIndirizzo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestIndirizzo = CellIndirizzo.AddText()
            TestIndirizzo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestIndirizzo.Style = StyleDati

            ' The shipping cell is filled only when the invoice names a shipping address key above
            ' zero. That address is read by key alone, and its first line still shows the invoice
            ' holder's company name.
            If TestataFattura.IndirizzoClieSped > 0 Then
                Indirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                StringaIndirizzo = Intestatario.RagioneSociale & Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
                StringaIndirizzo &= Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                StringaIndirizzo &= Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                TestIndirizzo.AddContent(StringaIndirizzo)
            Else
                TestIndirizzo.AddContent(" ")
            End If

            '*** Ora l'altra tabella, con le altre info che sono sempre presenti
            TabellaTesta = CellTestata.AddTable
            RigaTitolo = TabellaTesta.AddRow
            Dim CellDestinatario As Siberix.Report.Table.ICell = RigaTitolo.AddCell
            CellDestinatario.Paddings.Vertical = 2.0F
            CellDestinatario.Paddings.Horizontal = 3.0F
            ' Widths of 20, 20 and 60 for customer, causale and payment terms. The value row below
            ' repeats them so the columns line up.
            CellDestinatario.Width = New Siberix.Report.RelativeWidth(20.0F)
            CellDestinatario.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellDestinatario.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellDestinatario.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleVuoto
            TestOggetto.AddContent(Language("jalvevio_cliente"))

            CellDestinatario = RigaTitolo.AddCell
            CellDestinatario.Paddings.Vertical = 2.0F
            CellDestinatario.Paddings.Horizontal = 3.0F
            CellDestinatario.Width = New Siberix.Report.RelativeWidth(20.0F)
            CellDestinatario.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellDestinatario.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellDestinatario.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleVuoto
            TestOggetto.AddContent(Language("jalvevio_causale"))
            CellDestinatario = RigaTitolo.AddCell
            CellDestinatario.Paddings.Vertical = 2.0F
            CellDestinatario.Paddings.Horizontal = 3.0F
            CellDestinatario.Width = New Siberix.Report.RelativeWidth(60.0F)
            CellDestinatario.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellDestinatario.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellDestinatario.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellDestinatario.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleVuoto
            TestOggetto.AddContent(Language("jalvevio_modalitapagamento"))

            RigaTitolo = TabellaTesta.AddRow
            CellDestinatario = RigaTitolo.AddCell
            CellDestinatario.Paddings.Vertical = 2.0F
            CellDestinatario.Paddings.Horizontal = 3.0F
            CellDestinatario.Width = New Siberix.Report.RelativeWidth(20.0F)
            CellDestinatario.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellDestinatario.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleDati
            ' Prints the holder code taken from the invoice header, not a field of the registry
            ' record.
            TestOggetto.AddContent(TestataFattura.IntestatarioOriginale)
            CellDestinatario = RigaTitolo.AddCell
            CellDestinatario.Paddings.Vertical = 2.0F
            CellDestinatario.Paddings.Horizontal = 3.0F
            CellDestinatario.Width = New Siberix.Report.RelativeWidth(20.0F)
            CellDestinatario.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellDestinatario.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleDati
            ' The causale description is looked up only for a non-blank causale. Otherwise the
            ' cell gets no text at all, whereas the payment cell gets a space.
            If (TestataFattura.Causale & "").Trim <> "" Then
                TestOggetto.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If
            CellDestinatario = RigaTitolo.AddCell
            CellDestinatario.Paddings.Vertical = 2.0F
            CellDestinatario.Paddings.Horizontal = 3.0F
            CellDestinatario.Width = New Siberix.Report.RelativeWidth(60.0F)
            CellDestinatario.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellDestinatario.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellDestinatario.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleDati
            ' Payment terms are shown by their description from an_modpag. A blank code leaves a
            ' single space.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                TestOggetto.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                TestOggetto.AddContent(" ")
            End If

            ' Bank, VAT number and tax code take widths of 70, 15 and 15. The value row after it
            ' closes the block with bottom borders.
            Riga = TabellaTesta.AddRow
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(70.0F)
            CellTitoloTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleVuoto
            TestOggetto.AddContent(Language("weldarel_banca"))
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(15.0F)
            CellTitoloTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleVuoto
            TestOggetto.AddContent(Language("jalvevio_partitaiva"))
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(15.0F)
            CellTitoloTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleVuoto
            TestOggetto.AddContent(Language("jalvevio_codicefiscale"))

            Riga = TabellaTesta.AddRow
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(70.0F)
            CellTitoloTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestOggetto.Style = StyleDati
            ' The bank line is printed only when BancaAppoggio is set, and is read through the
            ' system connection. A lookup returning an empty CodiceBanca throws; the Catch below
            ' logs it, and the VAT number and tax code cells of this row are then never added.
            If TestataFattura.BancaAppoggio <> "" Then
                Dim DatiBanca = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, TestataFattura.BancaAppoggio, True)
                If DatiBanca.CodiceBanca = "" Then Throw New Exception("er_prelevabancaappoggio")
                TestOggetto.AddContent("IBAN: " & DatiBanca.Iban & " - " & "BANCA: " & DatiBanca.Descrizione)
            End If
            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(15.0F)
            CellTitoloTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestOggetto.Style = StyleDati
            ' A VAT number that is empty or the text 0 counts as absent and leaves a blank cell.
            ' The tax code below follows the same rule.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                TestOggetto.AddContent(Intestatario.PartitaIVA)
            Else
                TestOggetto.AddContent(" ")
            End If

            CellTitoloTitolo = Riga.AddCell
            CellTitoloTitolo.Paddings.Vertical = 2.0F
            CellTitoloTitolo.Paddings.Horizontal = 3.0F
            CellTitoloTitolo.Width = New Siberix.Report.RelativeWidth(15.0F)
            CellTitoloTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellTitoloTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TestOggetto = CellTitoloTitolo.AddText()
            TestOggetto.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestOggetto.Style = StyleDati
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                TestOggetto.AddContent(Intestatario.CodiceFiscale)
            Else
                TestOggetto.AddContent(" ")
            End If

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    '*****************************************************************************************************
    '   Funzione che si preoccupa di inserire le informazioni relative alle righe del documento
    '*****************************************************************************************************
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection, _
                                       ByVal TablePrincipale As Siberix.Report.Table.ITable, _
                                       ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                       ByRef ListaImponibili As Hashtable)
        Try
            Dim Riga As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell

            ' The second row of the nested table holds the rows table. It is filled in this order:
            ' header, data rows, divider setup, closing row. Every data row has seven cells of
            ' widths 50, 5, 10, 10, 10, 10 and 5, matching the header, so the light gray column
            ' borders line up from top to bottom.
            Dim RigaCentrale As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim CellCentrale As Siberix.Report.Table.ICell = RigaCentrale.AddCell
            Dim TableRighe As Siberix.Report.Table.ITable = CellCentrale.AddTable
            TableRighe.Spacings.Vertical = 3.0F
            TableRighe.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' The header comes first, so the column captions sit in the table's repeating header
            ' before any data row exists.
            PDF_Body_Dati_RigheDoc_Header(TableRighe)
            '*** Crea le colonne dei dati articolo
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableRighe, TestataFattura, ListaImponibili)
            '*** Crea il divisore con scritta: continua alla prossima pagina
            PDF_Body_DatiDoc_Divider(DBData, TableRighe, TestataFattura)
            'Rigadivisoria
            Riga = TableRighe.AddRow
            ' Closing row. Its first cell carries a group with a stretcher of clearance 70. The
            ' remaining six cells repeat the column widths with bottom and right borders, so the
            ' grid is closed under the last data row.
            Cell = Riga.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(50.0F)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Dim Group As Siberix.Report.IGroup = Cell.AddGroup
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher
            Stretcher.Clearance = 70.0F


            Cell = Riga.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(5.0F)
            Cell = Riga.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10.0F)
            Cell = Riga.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10.0F)
            Cell = Riga.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(10.0F)

            Cell = Riga.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(10.0F)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell = Riga.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(5.0F)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    '*****************************************************************************************************
    '   Funzione che si preoccupa di inserire l'Header delle informazioni relative alle righe 
    '   del documento
    '*****************************************************************************************************
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim Header As Siberix.Report.Table.IHeader
            Dim Cell As Siberix.Report.Table.ICell
            Dim CellInterna As Siberix.Report.Table.ICell
            Dim Table As Siberix.Report.Table.ITable
            Dim Riga As Siberix.Report.Table.IRow
            Dim Text As Siberix.Report.Text.IText
            Dim StileIntestazioni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' Light gray fill for every caption cell, built from the System.Drawing color.
            Dim ColoreSfondoIntestazione As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(System.Drawing.Color.LightGray))
            ' The captions go into this table's header with Repeat set, so they recur on each page
            ' the rows table spans. Repeat is set once more at the end with the same value.
            Header = TablePrincipale.Header
            Header.Repeat = True
            Cell = Header.AddCell
            Table = Cell.AddTable()
            Table.Spacings.All = 0.0F
            Riga = Table.AddRow

            ' Seven caption cells in order: article, unit, quantity, price, discounts, net amount
            ' and VAT, with widths 50, 5, 10, 10, 10, 10 and 5 summing to 100. Any change here has
            ' to be mirrored in every method that adds rows to this table.
            CellInterna = Riga.AddCell
            CellInterna.Background.Brush = ColoreSfondoIntestazione
            CellInterna.Width = New Siberix.Report.RelativeWidth(50.0F)
            CellInterna.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Paddings.Vertical = 3.0F
            CellInterna.Paddings.Horizontal = 3.0F
            CellInterna.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellInterna.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioni
            Text.AddContent(Language("jalvevio_articolo"))

            CellInterna = Riga.AddCell
            CellInterna.Background.Brush = ColoreSfondoIntestazione
            CellInterna.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Width = New Siberix.Report.RelativeWidth(5.0F)
            CellInterna.Paddings.Vertical = 3.0F
            CellInterna.Paddings.Horizontal = 3.0F
            CellInterna.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellInterna.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioni
            ' The unit caption is the fixed text um, not a Language entry.
            Text.AddContent("um")

            CellInterna = Riga.AddCell
            CellInterna.Background.Brush = ColoreSfondoIntestazione
            CellInterna.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Width = New Siberix.Report.RelativeWidth(10.0F)
            CellInterna.Paddings.Vertical = 3.0F
            CellInterna.Paddings.Horizontal = 3.0F
            CellInterna.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellInterna.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioni
            Text.AddContent(Language("jalvevio_quantordine"))

            CellInterna = Riga.AddCell
            CellInterna.Background.Brush = ColoreSfondoIntestazione
            CellInterna.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Width = New Siberix.Report.RelativeWidth(10.0F)
            CellInterna.Paddings.Vertical = 3.0F
            CellInterna.Paddings.Horizontal = 3.0F
            CellInterna.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellInterna.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioni
            Text.AddContent(Language("jalvevio_prezzo"))


            CellInterna = Riga.AddCell
            CellInterna.Background.Brush = ColoreSfondoIntestazione
            CellInterna.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Width = New Siberix.Report.RelativeWidth(10.0F)
            CellInterna.Paddings.Vertical = 3.0F
            CellInterna.Paddings.Horizontal = 3.0F
            CellInterna.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellInterna.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioni
            Text.AddContent(Language("jalvevio_sconti"))

            CellInterna = Riga.AddCell
            CellInterna.Background.Brush = ColoreSfondoIntestazione
            CellInterna.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Width = New Siberix.Report.RelativeWidth(10.0F)
            CellInterna.Paddings.Vertical = 3.0F
            CellInterna.Paddings.Horizontal = 3.0F
            CellInterna.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellInterna.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioni
            Text.AddContent(Language("jalvevio_importonetto"))

            CellInterna = Riga.AddCell
            CellInterna.Background.Brush = ColoreSfondoIntestazione
            CellInterna.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellInterna.Width = New Siberix.Report.RelativeWidth(5.0F)
            CellInterna.Paddings.Vertical = 3.0F
            CellInterna.Paddings.Horizontal = 3.0F
            CellInterna.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = CellInterna.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = StileIntestazioni
            Text.AddContent(Language("jalvevio_iva"))

            Header.Repeat = True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    '*****************************************************************************************************
    '   Funzione che si preoccupa di inserire tutte le informazioni relative all'articolo
    '*****************************************************************************************************
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, _
                                                   ByRef Table As Siberix.Report.Table.ITable, _
                                                   ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                                   ByRef ElencoImponibili As Hashtable)
        Try
            ' Local helper that hides the class field of the same name.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim StyleDati As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Siberix.Graphics.Brushes.Black)
            Dim Riga As Siberix.Report.Table.IRow
            Dim Cella As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText
            ' All header notes are read once in complete form and scanned twice: first for those
            ' placed at the top, then, after the rows, for those placed at the bottom.
            Dim ListaNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Completa, PWKernel.FunzioniCommenti.NoteDaRecuperare.Tutte)
            '***** Inserimento delle note di testata che riportano su fattura
            For Each NotaT As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' Top notes need POSIZIONE equal to TESTATA and FATTURA equal to true after
                ' trimming. The test is case-sensitive, so True or TRUE does not print. Each such
                ' note gets a row with its text in the article column and six empty cells that
                ' keep the column borders.
                If (NotaT.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (NotaT.CampiCodice("FATTURA") & "").Trim = "true" Then
                    Riga = Table.AddRow
                    Cella = Riga.AddCell
                    Cella.Width = New Siberix.Report.RelativeWidth(50.0F)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Paddings.Horizontal = 3.0F
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleDati
                    Text.AddContent(NotaT.Nota)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                End If
            Next
            ' ***** Recupero delle righe del documento solamente
            Dim ListaRighe = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Semplice, "", "")
            For Each RigaVendita As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                Riga = Table.AddRow
                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50.0F)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDati
                ' Description by row type. ArticoloVero and FreeRowPrezzoNero print the product
                ' code, a dash and the description. Sottolineato, TestoLibero and StampaVuota
                ' print only the description. Any other type leaves the text empty, while the
                ' other columns still follow their own rules.
                Select Case RigaVendita.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloVero, _
                         TelnoVan.TelnoVan.TipoRigaCicloAttivo.FreeRowPrezzoNero
                        Text.AddContent(RigaVendita.Prodotto & " - " & RigaVendita.DescrizioneProdotto)
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Sottolineato, TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoLibero, TelnoVan.TelnoVan.TipoRigaCicloAttivo.StampaVuota
                        Text.AddContent(RigaVendita.DescrizioneProdotto)
                End Select

                Cella = Riga.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' Unit and quantity appear only for ArticoloVero and StampaVuota. A
                ' FreeRowPrezzoNero row, for instance, shows a price but no quantity.
                If RigaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloVero OrElse RigaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.StampaVuota Then
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = StyleDati
                    Text.AddContent(RigaVendita.UnitaMisura)
                End If

                Cella = Riga.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                If RigaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloVero OrElse RigaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.StampaVuota Then
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = StyleDati
                    ' Format N applies the current culture's number pattern with two decimals and
                    ' group separators.
                    Text.AddContent(RigaVendita.Quantita.ToString("N"))
                End If

                Cella = Riga.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' The price prints for every type except TestoLibero, to two decimals.
                If RigaVendita.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoLibero Then
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = StyleDati
                    Text.AddContent(RigaVendita.Prezzo.ToString("N2"))
                End If

                Cella = Riga.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDati
                ' Non-zero discounts are joined with commas, each followed by a percent sign. For
                ' example, Sconto1 10, Sconto2 0 and Sconto3 5 give 10.00%,5.00% in a culture that
                ' uses a dot for decimals. When all three are zero the cell is empty.
                Dim Sconti As String = ""
                If RigaVendita.Sconto1 <> 0 Then Sconti = Sconti & RigaVendita.Sconto1.ToString("N") & "%"
                If RigaVendita.Sconto2 <> 0 Then Sconti = Sconti & If(Sconti = "", "", ",") & RigaVendita.Sconto2.ToString("N") & "%"
                If RigaVendita.Sconto3 <> 0 Then Sconti = Sconti & If(Sconti = "", "", ",") & RigaVendita.Sconto3.ToString("N") & "%"
                Text.AddContent(Sconti)

                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDati
                ' The net row amount VaTot prints for every type except TestoLibero.
                If RigaVendita.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoLibero Then
                    Text.AddContent(RigaVendita.VaTot.ToString("N"))
                Else
                End If

                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleDati

                Dim DescIva As String = ""
                ' The VAT column shows the ESENZIONE text of the code from an_assogiva when one
                ' exists, and otherwise the bare code.
                If (RigaVendita.CodiceIva & "").Trim <> "" Then DescIva = Utility.GetCodeValue(DBData, "an_assogiva", RigaVendita.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                If (DescIva & "").ToString.Trim <> "" Then
                    Text.AddContent(DescIva)
                Else
                    Text.AddContent(RigaVendita.CodiceIva)
                End If

                'In questo caso viene sommato il corrispettivo da fermare sotto a quella aliquota IVA
                If ElencoImponibili.ContainsKey(RigaVendita.CodiceIva) Then
                    Dim TotImponibile As Decimal = CDec(ElencoImponibili(RigaVendita.CodiceIva))
                    TotImponibile += RigaVendita.VaTot
                    ElencoImponibili(RigaVendita.CodiceIva) = TotImponibile
                Else
                    If RigaVendita.CodiceIva <> "" Then
                        Dim TypeDatiRiga As New Decimal
                        TypeDatiRiga = RigaVendita.VaTot
                        ElencoImponibili.Add(RigaVendita.CodiceIva, TypeDatiRiga)
                    End If
                End If
                ' Ora se necessario vengono esplose le distinte
                If RigaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ArticoloVero Then
                    PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, RigaVendita)
                End If
                ' Ora se necessario stampa le note dell'articolo.
                PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, RigaVendita)
            Next

            '*** Inserimento delle note di testata a FONDO PAGINA che riportano su fattura
            For Each NotaT As PWKernel.FunzioniCommenti.Nota In ListaNote
                ' Bottom notes use the same exact-match test with POSIZIONE equal to FONDO. They
                ' print after all rows, in the order the note list gives.
                If (NotaT.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (NotaT.CampiCodice("FATTURA") & "").Trim = "true" Then
                    Riga = Table.AddRow
                    Cella = Riga.AddCell
                    Cella.Width = New Siberix.Report.RelativeWidth(50.0F)
                    Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Paddings.Horizontal = 3.0F
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StyleDati
                    Text.AddContent(NotaT.Nota)

                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                    Cella = Riga.AddCell
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                    Cella = Riga.AddCell
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Paddings.Vertical = 3.0F
                    Cella.Width = New Siberix.Report.RelativeWidth(5.0F)

                End If
            Next

            ' *****Controllo della presenza di acconti su fatture
            Dim SqlAcconti = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            ' Advances are read with a parameter bound to the invoice key. Every row of
            ' dt_fatven_acco becomes a text line in the article column, in the order the query
            ' returns them.
            Dim CmdAcconti As New Odbc.OdbcCommand(SqlAcconti, DBData)
            CmdAcconti.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)

            Dim DAAcconti As New Odbc.OdbcDataAdapter(CmdAcconti)

            Dim DTAcconti As New DataTable

            DAAcconti.Fill(DTAcconti)

            Dim ElencoAcconti As IEnumerator = DTAcconti.Rows.GetEnumerator
            While ElencoAcconti.MoveNext
                Riga = Table.AddRow
                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50.0F)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDati
                ' Fixed Italian sentence, whatever Language holds. DATA has to parse as an
                ' eight-digit year-month-day value and VALORE as a decimal. Otherwise the
                ' exception ends the method here, and the exemption line below is never added.
                Text.AddContent("Già pagato con acconto in data " & Date.ParseExact(ElencoAcconti.Current("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(ElencoAcconti.Current("VALORE")).ToString("N"))

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
            End While

            ' Nel caso in cui sia prevista una dichiarazione di esenzione recupero quella
            Dim DichiarazioneEsenzione As New PWKernel.FunzioniElementi.DichiarazioneEsenzione
            Dim FunzioneEsenzioni = New PWKernel.FunzioniElementi(Login)

            ' A declaration is loaded only for a positive EsenzioneIva. The value -1 and every
            ' other value keep the newly created declaration, and a line is printed only when its
            ' Codice is above zero.
            If TestataFattura.EsenzioneIva > 0 Then
                DichiarazioneEsenzione = FunzioneEsenzioni.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then
            End If
            If DichiarazioneEsenzione.Codice > 0 Then
                Riga = Table.AddRow
                Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50.0F)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Text = Cella.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = StyleDati
                ' The declaration's Nota fills the article column; the other six cells only keep
                ' the grid.
                Text.AddContent(DichiarazioneEsenzione.Nota)

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            End If


        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    Private Sub PDF_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            ' Italic 7-point style, shared with the bill-of-materials lines. The left padding of 8
            ' instead of 3 indents these lines under their row.
            Dim StylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7.0F, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' ricerca di una nota dettagliata
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' A note prints when RIPORTASUFATTURA reads true in any letter case after
                ' trimming, and its TIPONOTA differs from rago. The 0 prefix turns an empty
                ' TIPONOTA into 0. For a digit string the value is unchanged once compared as a
                ' number; for example, 3 becomes 03, which still equals 3.
                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & Nota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.rago Then
                    Dim RigaNota = Table.AddRow
                    Dim CellaNota = RigaNota.AddCell
                    CellaNota.Width = New Siberix.Report.RelativeWidth(50.0F)
                    CellaNota.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaNota.Paddings.Vertical = 3.0F
                    CellaNota.Paddings.Right = 3.0F
                    CellaNota.Paddings.Left = 8.0F
                    CellaNota.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Dim TestoNota = CellaNota.AddText
                    TestoNota.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TestoNota.Style = StylePiccolo
                    ' Rich content, unlike the plain AddContent used in every other cell of this
                    ' class.
                    TestoNota.AddRichContent(Nota.Nota)

                    CellaNota = RigaNota.AddCell
                    CellaNota.Paddings.Vertical = 3.0F
                    CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaNota.Width = New Siberix.Report.RelativeWidth(5.0F)
                    CellaNota = RigaNota.AddCell
                    CellaNota.Paddings.Vertical = 3.0F
                    CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaNota.Width = New Siberix.Report.RelativeWidth(10.0F)
                    CellaNota = RigaNota.AddCell
                    CellaNota.Paddings.Vertical = 3.0F
                    CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaNota.Width = New Siberix.Report.RelativeWidth(10.0F)
                    CellaNota = RigaNota.AddCell
                    CellaNota.Paddings.Vertical = 3.0F
                    CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaNota.Width = New Siberix.Report.RelativeWidth(10.0F)
                    CellaNota = RigaNota.AddCell
                    CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaNota.Paddings.Vertical = 3.0F
                    CellaNota.Width = New Siberix.Report.RelativeWidth(10.0F)
                    CellaNota = RigaNota.AddCell
                    CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaNota.Paddings.Vertical = 3.0F
                    CellaNota.Width = New Siberix.Report.RelativeWidth(5.0F)
                End If
            Next
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    Private Sub PDF_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim StylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7.0F, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
            ' Se  l'articolo ha la distinta va esplosa
            Dim FunzioniDistintaBase As New PWKernel.FunzioniDistintaBase(Login)
            ' Components of the row's product are requested for the invoice date and the row's
            ' customer code, with 1D as the quantity argument.
            Dim ListaFigli As ArrayList = FunzioniDistintaBase.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1D, False)
            ' The heading row with the compostoda label is added only when there is at least one
            ' component. An empty list adds nothing at all.
            If ListaFigli.Count > 0 Then
                Dim RigaNota = Table.AddRow
                Dim CellaNota = RigaNota.AddCell
                CellaNota.Width = New Siberix.Report.RelativeWidth(50.0F)
                CellaNota.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaNota.Paddings.Vertical = 3.0F
                CellaNota.Paddings.Right = 3.0F
                CellaNota.Paddings.Left = 8.0F
                CellaNota.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Dim TestoNota = CellaNota.AddText
                TestoNota.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TestoNota.Style = StylePiccolo
                TestoNota.AddContent(Language("compostoda"))

                CellaNota = RigaNota.AddCell
                CellaNota.Paddings.Vertical = 3.0F
                CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaNota.Width = New Siberix.Report.RelativeWidth(5.0F)
                CellaNota = RigaNota.AddCell
                CellaNota.Paddings.Vertical = 3.0F
                CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaNota.Width = New Siberix.Report.RelativeWidth(10.0F)
                CellaNota = RigaNota.AddCell
                CellaNota.Paddings.Vertical = 3.0F
                CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaNota.Width = New Siberix.Report.RelativeWidth(10.0F)
                CellaNota = RigaNota.AddCell
                CellaNota.Paddings.Vertical = 3.0F
                CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaNota.Width = New Siberix.Report.RelativeWidth(10.0F)
                CellaNota = RigaNota.AddCell
                CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaNota.Paddings.Vertical = 3.0F
                CellaNota.Width = New Siberix.Report.RelativeWidth(10.0F)
                CellaNota = RigaNota.AddCell
                CellaNota.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                CellaNota.Paddings.Vertical = 3.0F
                CellaNota.Width = New Siberix.Report.RelativeWidth(5.0F)
            End If
            For Each Distinta As PWKernel.FunzioniDistintaBase.DistintaBase In ListaFigli
                Dim DescrComponente As String = ""
                ' Each component is read to get its description and unit of measure. The printed
                ' code comes from the bill-of-materials record itself.
                Dim DatiComponente = FunzioniProdotti.PrelevaProdotto(DBData, Distinta.Codice, True, True)
                DescrComponente = DatiComponente.Descrizione
                Dim Riga = Table.AddRow
                Dim Cella = Riga.AddCell
                Cella.Width = New Siberix.Report.RelativeWidth(50.0F)
                Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Right = 3.0F
                Cella.Paddings.Left = 8.0F
                Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Dim Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Testo.Style = StylePiccolo
                Testo.AddContent(Distinta.Codice.ToString & " - " & DescrComponente)

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StylePiccolo
                Testo.AddContent(DatiComponente.UnitaMisura)

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Paddings.Horizontal = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Testo.Style = StylePiccolo
                ' The printed quantity is Coefficiente times the invoice row quantity, to two
                ' decimals; a coefficient of 2.5 on a row of 4 prints 10.00. The price, discount,
                ' amount and VAT cells of component lines stay empty.
                Testo.AddContent(Decimal.Parse(Distinta.Coefficiente * RigaFattura.Quantita).ToString("N2"))

                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Paddings.Vertical = 3.0F
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cella = Riga.AddCell
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Paddings.Vertical = 3.0F
                Cella.Width = New Siberix.Report.RelativeWidth(5.0F)
            Next
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        Try
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8.0F), Siberix.Graphics.Brushes.Black)
            ' Configures the table's Divider instead of adding a row: a fixed 20-point strip with
            ' Inner set. It holds a table with one top-bordered cell and centered text.
            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Dim Cell As Siberix.Report.Table.ICell
            Dim Tabella As Siberix.Report.Table.ITable
            Dim Riga As Siberix.Report.Table.IRow
            Dim Text As Siberix.Report.Text.IText
            Divider.Height = New Siberix.Report.FixedHeight(20.0F)
            Divider.Inner = True
            Cell = Divider.AddCell
            Tabella = Cell.AddTable
            Tabella.Spacings.All = 0.0F
            Tabella.Paddings.All = 0.0F
            Riga = Tabella.AddRow
            Cell = Riga.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Style = StyleTitolo
            Text.Alignment = Siberix.Report.TextAlignment.Center
            ' Fixed Italian text, whatever Language holds.
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    '*****************************************************************************************************
    '   Funzione che si preoccupa di inserire tutte le informazioni relative al piede del documento
    '*****************************************************************************************************
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, _
                                       ByRef Table As Siberix.Report.Table.ITable, _
                                       ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                       ByVal ElencoImponibili As Hashtable, _
                                       ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Delegates the whole totals row to PDF_Body_TabellaFooter_TotaleFattura. The Hashtable is
        ' passed ByVal, but as a reference type both methods see the same entries filled by the
        ' rows.
        Try
            Dim StylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StylePiccoloNoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8.0F), Siberix.Graphics.Brushes.Black)

            '*** Riga intestata con le scadenze e totali
            PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    '*****************************************************************************************************
    '   Funzione che visualizza Aliquote con Imponibili e scadenze
    '*****************************************************************************************************
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, _
                                                     ByRef Table As Siberix.Report.Table.ITable, _
                                                     ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, _
                                                     ByVal ElencoImponibili As Hashtable, _
                                                     ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StylePiccoloNoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8.0F), Siberix.Graphics.Brushes.Black)
            Dim StyleTiny As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 5.0F), Siberix.Graphics.Brushes.Black)
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' One row of the outer table, fixed at 80 points high. It is split into due dates (30
            ' wide), VAT summary (40) and totals (30, or two empty cells of 10 and 15 when the key
            ' is not positive).
            Dim RigaContenitoreScadenze = Table.AddRow
            RigaContenitoreScadenze.Height = New Siberix.Report.FixedHeight(80.0F)
            ' Dati scadenza
            Dim Imposta As Decimal = 0.0
            ' Gathers one DescIvaImponibileImposto per code; StampaCellaIva later prints them in
            ' this list's order.
            Dim ListaDescImposta As New ArrayList

            ' Walks the map once, building one summary line per code and the overall tax. A
            ' Hashtable enumerates in no guaranteed order, so the VAT lines need not follow the
            ' order in which codes appeared in the rows.
            If Not ElencoImponibili Is Nothing Then
                ' Mette le linee con gli imponibili calcolati direttamente sulla riga del documento
                Dim Eleimposta As IEnumerator = ElencoImponibili.GetEnumerator
                While Eleimposta.MoveNext()
                    Dim DescIva As String = ""
                    ' Dati per la lista dello IVA
                    Dim Descrizioneaggiuntiva As String = Utility.GetCodeValue(DBData, "an_assogiva", Eleimposta.Current.key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    If (Descrizioneaggiuntiva & "").Trim <> "" Then
                        ' When an additional description exists, the line reads: code, " - ",
                        ' additional description, a line break, then the main description.
                        DescIva = Eleimposta.Current.key.ToString & " - " & Descrizioneaggiuntiva & Environment.NewLine & Utility.GetCodeValue(DBData, "an_assogiva", Eleimposta.Current.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString
                    Else
                        DescIva = Eleimposta.Current.key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Eleimposta.Current.key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString
                    End If

                    Dim DatiRigaIva As Decimal = Eleimposta.Current.value
                    'Recupero dell'aliquota dell'IVA.
                    Dim AliquotaIva As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", Eleimposta.Current.key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
                    'Calcolo dell'IVA da aggiungere al totale dell'iva per arrotondamento.
                    Dim ImpostaRiga As Decimal = Math.Round(((DatiRigaIva / 100) * AliquotaIva), 2, MidpointRounding.AwayFromZero)
                    'totale iva.
                    Imposta = Imposta + ImpostaRiga
                    ' The same rounded value is stored in the line and added to Imposta. The tax
                    ' column total in StampaCellaIva therefore equals the tax figure passed to
                    ' StampaCellaTotale.
                    Dim Val As New DescIvaImponibileImposto
                    Val.Desc = DescIva
                    Val.Imponibile = DatiRigaIva
                    Val.Imposta = ImpostaRiga
                    ListaDescImposta.Add(Val)
                End While
            End If
            ' Left cell: a two-column table of due dates and amounts under the scadenze captions,
            ' aligned to the top.
            Cell = RigaContenitoreScadenze.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(30.0F)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1.0F
            Cell.Paddings.Horizontal = 1.0F
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim TableScadenze = Cell.AddTable
            Dim RigaScadenza = TableScadenze.AddRow
            Dim CellaScadenza = RigaScadenza.AddCell
            CellaScadenza.Paddings.Vertical = 1.0F
            CellaScadenza.Paddings.Horizontal = 1.0F
            CellaScadenza.Width = New Siberix.Report.RelativeWidth(50.0F)

            Dim TestoScadenza As Siberix.Report.Text.IText = CellaScadenza.AddText()
            TestoScadenza.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoScadenza.Style = StylePiccoloNoBold
            TestoScadenza.AddContent(Language("germ_scadenze"))
            CellaScadenza = RigaScadenza.AddCell
            CellaScadenza.Paddings.Vertical = 1.0F
            CellaScadenza.Paddings.Horizontal = 1.0F
            CellaScadenza.Width = New Siberix.Report.RelativeWidth(50.0F)
            TestoScadenza = CellaScadenza.AddText()
            TestoScadenza.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoScadenza.Style = StylePiccoloNoBold
            TestoScadenza.AddContent(Language("germ_importoscadenza"))
            '*** Le scadenze tengono conto di eventuali acconti versati
            Dim EtichettaScadenza As Integer = 1
            ' Due dates are built only for a positive key. GeneraStampa has already rejected any
            ' other key, so on that path this block always runs.
            If TestataFattura.Chiave > 0 Then
                ' SUM over no rows gives NULL, which arrives as DBNull, so ImportoPagato stays 0
                ' for an invoice without advances.
                Dim SqlAcconti As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
                Dim CmdQuery As New Odbc.OdbcCommand(SqlAcconti, DBData)
                CmdQuery.Parameters.AddWithValue("@CHIAVEFATTURA", CStr(TestataFattura.Chiave))
                Dim Valore As Object = CmdQuery.ExecuteScalar
                Dim ImportoPagato As Decimal = 0.0
                If Not Valore Is DBNull.Value Then ImportoPagato = CDec(Valore)
                ' Three sources in priority order: the due dates stored with the invoice, then the
                ' ledger due dates, then dates computed from the payment terms. Both stored lists
                ' are read up front, even when the first one is used.
                Dim ListaScadenze As ArrayList = FunzioniScadenziari.PrelevaScadenzeFattura(DBData, Nothing, TestataFattura.Chiave, PWKernel.FunzioniScadenziari.TipoScadenziario.vendite)
                Dim ListaScadenzeFattura As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                Dim RigaScadenzaVendita As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = Nothing
                Dim RigaScadenzaContabile As PWKernel.FunzioniScadenziari.Scadenza = Nothing
                Dim RigaScadenzaPagamento As PWKernel.FunzioniModalitaPagamento.Scadenza = Nothing

                If Not ListaScadenzeFattura Is Nothing AndAlso ListaScadenzeFattura.Count > 0 Then
                    For k As Integer = 0 To ListaScadenzeFattura.Count - 1
                        RigaScadenza = TableScadenze.AddRow
                        RigaScadenzaVendita = ListaScadenzeFattura(k)
                        CellaScadenza = RigaScadenza.AddCell
                        CellaScadenza.Paddings.Vertical = 1.0F
                        CellaScadenza.Paddings.Horizontal = 1.0F
                        CellaScadenza.Width = New Siberix.Report.RelativeWidth(50.0F)
                        TestoScadenza = CellaScadenza.AddText
                        TestoScadenza.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoScadenza.Style = StylePiccoloNoBold
                        ' Due dates are stored as eight-digit year-month-day strings and shown as
                        ' day/month/year.
                        TestoScadenza.AddContent(Date.ParseExact(RigaScadenzaVendita.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))

                        CellaScadenza = RigaScadenza.AddCell
                        CellaScadenza.Paddings.Vertical = 1.0F
                        CellaScadenza.Paddings.Horizontal = 1.0F
                        CellaScadenza.Width = New Siberix.Report.RelativeWidth(50.0F)
                        TestoScadenza = CellaScadenza.AddText()
                        TestoScadenza.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoScadenza.Style = StylePiccoloNoBold
                        ' Negative amounts print as absolute values, so -150.00 shows as 150.00.
                        ' The ledger branch below applies the same rule.
                        If RigaScadenzaVendita.Importo < 0 Then
                            TestoScadenza.AddContent(Math.Abs(RigaScadenzaVendita.Importo).ToString("N"))
                        Else
                            TestoScadenza.AddContent(RigaScadenzaVendita.Importo.ToString("N"))
                        End If
                    Next
                ElseIf Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                    For k As Integer = 0 To ListaScadenze.Count - 1
                        RigaScadenza = TableScadenze.AddRow
                        RigaScadenzaContabile = ListaScadenze(k)
                        CellaScadenza = RigaScadenza.AddCell
                        CellaScadenza.Paddings.Vertical = 1.0F
                        CellaScadenza.Paddings.Horizontal = 1.0F
                        CellaScadenza.Width = New Siberix.Report.RelativeWidth(50.0F)
                        TestoScadenza = CellaScadenza.AddText
                        TestoScadenza.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoScadenza.Style = StylePiccoloNoBold
                        ' The date prints the same way whatever the sign; only the amount cell
                        ' after it uses the absolute value.
                        If RigaScadenzaContabile.Importo < 0 Then
                            TestoScadenza.AddContent(Date.ParseExact(RigaScadenzaContabile.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
                        Else
                            TestoScadenza.AddContent(Date.ParseExact(RigaScadenzaContabile.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
                        End If

                        CellaScadenza = RigaScadenza.AddCell
                        CellaScadenza.Paddings.Vertical = 1.0F
                        CellaScadenza.Paddings.Horizontal = 1.0F
                        CellaScadenza.Width = New Siberix.Report.RelativeWidth(50.0F)
                        TestoScadenza = CellaScadenza.AddText()
                        TestoScadenza.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TestoScadenza.Style = StylePiccoloNoBold
                        If RigaScadenzaContabile.Importo < 0 Then
                            TestoScadenza.AddContent(Math.Abs(RigaScadenzaContabile.Importo).ToString("N"))
                        Else
                            TestoScadenza.AddContent((RigaScadenzaContabile.Importo).ToString("N"))
                        End If
                    Next
                Else
                    ' Calcolo della singola scadenza in base al tipo
                    ListaScadenze = FunzioniModalitaPagamento.CalcoloScadenze(DBData, TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - ImportoPagato, Imposta, Intestatario.AttributiFinanziari, 0, 0)
                    If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                        For k As Integer = 0 To ListaScadenze.Count - 1
                            RigaScadenza = TableScadenze.AddRow
                            RigaScadenzaPagamento = ListaScadenze(k)
                            CellaScadenza = RigaScadenza.AddCell
                            CellaScadenza.Paddings.Vertical = 1.0F
                            CellaScadenza.Paddings.Horizontal = 1.0F
                            CellaScadenza.Width = New Siberix.Report.RelativeWidth(50.0F)
                            TestoScadenza = CellaScadenza.AddText
                            TestoScadenza.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoScadenza.Style = StylePiccoloNoBold
                            TestoScadenza.AddContent(Date.ParseExact(RigaScadenzaPagamento.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))

                            CellaScadenza = RigaScadenza.AddCell
                            CellaScadenza.Paddings.Vertical = 1.0F
                            CellaScadenza.Paddings.Horizontal = 1.0F
                            CellaScadenza.Width = New Siberix.Report.RelativeWidth(50.0F)
                            TestoScadenza = CellaScadenza.AddText()
                            TestoScadenza.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TestoScadenza.Style = StylePiccoloNoBold
                            ' Each computed instalment shows its rate value plus its VAT share.
                            TestoScadenza.AddContent((RigaScadenzaPagamento.ValoreRata + RigaScadenzaPagamento.ValoreIva).ToString("N"))
                        Next
                    End If
                End If
            End If

            ' Stampa il codice iva ed i totali
            Cell = RigaContenitoreScadenze.AddCell
            ' The VAT summary goes into the middle cell whatever the key, built from the lines
            ' collected above.
            StampaCellaIva(Cell, ListaDescImposta)
            ' A real invoice gets the totals cell. Otherwise two cells of widths 10 and 15,
            ' holding only a space, keep the row's borders closed.
            If TestataFattura.Chiave > 0 Then
                Cell = RigaContenitoreScadenze.AddCell
                StampaCellaTotale(Cell, TestataFattura, Imposta)
            Else
                ' Altrimenti non stampa il totale della fattura
                Cell = RigaContenitoreScadenze.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10.0F)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cell.Paddings.Vertical = 3.0F
                Cell.Paddings.Horizontal = 3.0F
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = StyleTitolo
                Text.AddContent(" ")

                Cell = RigaContenitoreScadenze.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(15.0F)
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

                Cell.Paddings.Vertical = 3.0F
                Cell.Paddings.Horizontal = 3.0F
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = StyleTitolo
                Text.AddContent(" ")
            End If
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub
    '*****************************************************************************************************
    '   Stampa la Cella IVA del documento
    '*****************************************************************************************************
    Private Sub StampaCellaIva(ByRef Cell As Siberix.Report.Table.ICell, ByVal ListaIva As ArrayList)
        Try
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StylePiccoloNoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8.0F), Siberix.Graphics.Brushes.Black)

            ' Middle cell of the totals row, 40 wide. Its inner table has four columns of 35, 28,
            ' 9 and 28: description, taxable amount, a spacer, and tax.
            Cell.Width = New Siberix.Report.RelativeWidth(40.0F)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            Cell.Paddings.Vertical = 1.0F
            Cell.Paddings.Horizontal = 1.0F
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim TabellaTotali = Cell.AddTable
            Dim RigaTotali = TabellaTotali.AddRow

            Dim CellTotali = RigaTotali.AddCell
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Width = New Siberix.Report.RelativeWidth(35.0F)
            Dim TestoCellIva As Siberix.Report.Text.IText = CellTotali.AddText()
            TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCellIva.Style = StylePiccoloNoBold
            TestoCellIva.AddContent(Language("germ_iva"))

            CellTotali = RigaTotali.AddCell
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Width = New Siberix.Report.RelativeWidth(28.0F)
            TestoCellIva = CellTotali.AddText()
            TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCellIva.Style = StylePiccoloNoBold
            TestoCellIva.AddContent(Language("germ_imponibile"))

            CellTotali = RigaTotali.AddCell
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Width = New Siberix.Report.RelativeWidth(9.0F)
            TestoCellIva = CellTotali.AddText()
            TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCellIva.Style = StylePiccoloNoBold
            TestoCellIva.AddContent(" ")

            CellTotali = RigaTotali.AddCell
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Width = New Siberix.Report.RelativeWidth(28.0F)
            TestoCellIva = CellTotali.AddText()
            TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCellIva.Style = StylePiccoloNoBold
            TestoCellIva.AddContent(Language("germ_imposta"))

            Dim ValorePrintIva As Integer = 0
            Dim TotImponibile As Decimal = 0.0
            Dim TotImposta As Decimal = 0.0
            'Stampa nella cella  le linee con gli imponibili calcolati dalle righe della fattura
            For Each ImponibileImposta As Welnolio_FatturaVendita.DescIvaImponibileImposto In ListaIva
                ' Counts the printed VAT lines to decide how much padding comes below.
                ValorePrintIva = ValorePrintIva + 1
                RigaTotali = TabellaTotali.AddRow
                CellTotali = RigaTotali.AddCell
                CellTotali.Paddings.Vertical = 1.0F
                CellTotali.Paddings.Horizontal = 1.0F
                CellTotali.Width = New Siberix.Report.RelativeWidth(35.0F)
                TestoCellIva = CellTotali.AddText()
                TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TestoCellIva.Style = StylePiccoloNoBold
                TestoCellIva.AddContent(ImponibileImposta.Desc)

                CellTotali = RigaTotali.AddCell
                CellTotali.Paddings.Vertical = 1.0F
                CellTotali.Paddings.Horizontal = 1.0F
                CellTotali.Width = New Siberix.Report.RelativeWidth(28.0F)
                TestoCellIva = CellTotali.AddText()
                TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TestoCellIva.Style = StylePiccoloNoBold
                ' Taxable and tax totals are summed from the same values printed in each line, so
                ' the totals row always matches the lines above it.
                TestoCellIva.AddContent(ImponibileImposta.Imponibile.ToString("N"))
                TotImponibile = TotImponibile + ImponibileImposta.Imponibile

                CellTotali = RigaTotali.AddCell
                CellTotali.Paddings.Vertical = 1.0F
                CellTotali.Paddings.Horizontal = 1.0F
                CellTotali.Width = New Siberix.Report.RelativeWidth(9.0F)
                TestoCellIva = CellTotali.AddText()
                TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TestoCellIva.Style = StylePiccoloNoBold
                TestoCellIva.AddContent(" ")

                CellTotali = RigaTotali.AddCell
                CellTotali.Paddings.Vertical = 1.0F
                CellTotali.Paddings.Horizontal = 1.0F
                CellTotali.Width = New Siberix.Report.RelativeWidth(28.0F)
                TestoCellIva = CellTotali.AddText()
                TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TestoCellIva.Style = StylePiccoloNoBold
                TestoCellIva.AddContent(ImponibileImposta.Imposta.ToString("N"))
                TotImposta = TotImposta + ImponibileImposta.Imposta
            Next
            ' The loop runs from the count up to 3 inclusive. With 0 lines it adds 4 blank rows,
            ' with 1 it adds 3, with 2 it adds 2; three or more lines add none.
            If ValorePrintIva < 3 Then
                'Aggiunge delle linee vuote in funzione della differenza rispetto a 3
                For i As Integer = ValorePrintIva To 3
                    RigaTotali = TabellaTotali.AddRow
                    CellTotali = RigaTotali.AddCell
                    CellTotali.Paddings.Vertical = 1.0F
                    CellTotali.Paddings.Horizontal = 1.0F
                    ' Padding rows use one full-width cell because they carry no data.
                    CellTotali.Width = New Siberix.Report.RelativeWidth(100.0F)
                    TestoCellIva = CellTotali.AddText()
                    TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TestoCellIva.Style = StylePiccoloNoBold
                    TestoCellIva.AddContent(" ")
                Next
            End If
            '*** Stampa totale imponibile e imposta
            RigaTotali = TabellaTotali.AddRow
            ' Totals row: the sums of the printed taxable and tax values, with black top borders
            ' over both figures.
            CellTotali = RigaTotali.AddCell
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Width = New Siberix.Report.RelativeWidth(35.0F)
            TestoCellIva = CellTotali.AddText()
            TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoCellIva.Style = StylePiccoloNoBold
            TestoCellIva.AddContent(Language("totale"))

            CellTotali = RigaTotali.AddCell
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Width = New Siberix.Report.RelativeWidth(28.0F)
            CellTotali.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCellIva = CellTotali.AddText()
            TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCellIva.Style = StylePiccoloNoBold
            TestoCellIva.AddContent(TotImponibile.ToString("N"))
            CellTotali = RigaTotali.AddCell
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Width = New Siberix.Report.RelativeWidth(9.0F)
            TestoCellIva = CellTotali.AddText()
            TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TestoCellIva.Style = StylePiccoloNoBold
            TestoCellIva.AddContent(" ")

            CellTotali = RigaTotali.AddCell
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Width = New Siberix.Report.RelativeWidth(28.0F)
            CellTotali.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TestoCellIva = CellTotali.AddText()
            TestoCellIva.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TestoCellIva.Style = StylePiccoloNoBold
            TestoCellIva.AddContent(TotImposta.ToString("N"))

        Catch Err As Exception
            ' Logs under the fixed string PWNET rather than the session user; StampaCellaTotale
            ' does the same.
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub
    '*****************************************************************************************************
    '   Stampa la Cella Totale del documento
    '*****************************************************************************************************
    Private Sub StampaCellaTotale(ByRef Cell As Siberix.Report.Table.ICell, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal TotaleImposta As Decimal)
        Try
            Dim StyleTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StylePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8.0F, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StylePiccoloNoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 8.0F), Siberix.Graphics.Brushes.Black)
            Dim StyleNoBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font(Carattere, 9.0F), Siberix.Graphics.Brushes.Black)

            ' Right cell of the totals row, 30 wide and bordered on every side. Its inner table
            ' has label, currency and amount columns of 40, 15 and 45.
            Cell.Width = New Siberix.Report.RelativeWidth(30.0F)
            Cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Paddings.Vertical = 1.0F
            Cell.Paddings.Horizontal = 1.0F
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim TabellaTotali = Cell.AddTable
            Dim RigaTotali = TabellaTotali.AddRow
            Dim CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(40.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Text As Siberix.Report.Text.IText
            Text = CellTotali.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleNoBold

            ' Each label comes from Language when the key exists, otherwise the bare key text is
            ' printed. So a missing entry does not throw here, as it would in the other methods.
            If Language.ContainsKey("germ_totaleimponibile") Then
                Text.AddContent(Language("germ_totaleimponibile"))
            Else
                Text.AddContent("totaleimponibile")
            End If
            Text.AddContent(": ")


            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(15.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = CellTotali.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleNoBold
            ' The currency is printed as stored in the header, beside each amount.
            Text.AddContent(TestataFattura.Valuta)

            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(45.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = CellTotali.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleNoBold
            ' The first line is the header Totale, printed as the taxable total.
            Text.AddContent(Decimal.Parse(TestataFattura.Totale).ToString("N2"))

            '*** Inserimento della riga sotto (TOTALE IVA)
            RigaTotali = TabellaTotali.AddRow
            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(40.0F)

            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = CellTotali.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleNoBold
            If Language.ContainsKey("germ_totaleimposta") Then
                Text.AddContent(Language("germ_totaleimposta"))
            Else
                Text.AddContent("totaleimposta")
            End If
            Text.AddContent(": ")

            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(15.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = CellTotali.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleNoBold
            Text.AddContent(TestataFattura.Valuta)

            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(45.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = CellTotali.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleNoBold
            ' The second line is the tax summed from the rounded per-code values, not a figure
            ' stored in the header.
            Text.AddContent(Decimal.Parse(TotaleImposta).ToString("N2"))

            '*** Inserimento della riga Sconto pagamento

            RigaTotali = TabellaTotali.AddRow
            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(40.0F)

            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = CellTotali.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleNoBold
            ' The payment discount row is always added, but it is filled only when vaScontoPag is
            ' non-zero. Its amount is then shown with a leading minus.
            If TestataFattura.vaScontoPag <> 0 Then
                If Language.ContainsKey("germ_scontopagamento") Then
                    Text.AddContent(Language("germ_scontopagamento"))
                Else
                    Text.AddContent("scontopagamento")
                End If
                Text.AddContent(": ")
            End If

            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(15.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = CellTotali.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleNoBold
            If TestataFattura.vaScontoPag <> 0 Then Text.AddContent(TestataFattura.Valuta)

            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(45.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = CellTotali.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleNoBold
            If TestataFattura.vaScontoPag <> 0 Then Text.AddContent("-" & Decimal.Parse(TestataFattura.vaScontoPag).ToString("N2"))

            ' A blank spacer row, written with a space, before the grand total.
            RigaTotali = TabellaTotali.AddRow

            CellTotali = RigaTotali.AddCell

            Text = CellTotali.AddText
            Text.Style = StyleNoBold
            Text.AddContent(" ")

            RigaTotali = TabellaTotali.AddRow

            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(40.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = CellTotali.AddText

            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StyleTitolo
            If Language.ContainsKey("totale") Then
                Text.AddContent(Language("totale"))
            Else
                Text.AddContent("totale")
            End If
            Text.AddContent(": ")

            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(15.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = CellTotali.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleTitolo
            Text.AddContent(TestataFattura.Valuta)

            CellTotali = RigaTotali.AddCell
            CellTotali.Width = New Siberix.Report.RelativeWidth(45.0F)
            CellTotali.Paddings.Vertical = 1.0F
            CellTotali.Paddings.Horizontal = 1.0F
            CellTotali.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = CellTotali.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
            Text.Style = StyleTitolo
            ' Grand total = Totale + tax − payment discount, in the bold title style. For example,
            ' 1000.00 + 220.00 − 20.00 prints 1,200.00 in a culture that groups thousands with
            ' commas.
            Text.AddContent(Decimal.Parse(TestataFattura.Totale + TotaleImposta - TestataFattura.vaScontoPag).ToString("N2"))

        Catch Err As Exception
            Utility.LogRecord(Err, "PWNET")
        End Try
    End Sub


End Class
