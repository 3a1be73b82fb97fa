' Builds a sales invoice as a PDF with the Siberix report library, writes it to disk and returns
' the encrypted file path. GeneraStampa opens the company and system ODBC connections, loads the
' invoice header into TestataFattura and the customer into Intestatario, and then calls PDF. PDF
' picks the dictionary, sets up the A4 section, footer and optional plain-paper decorations, and
' hands a container to PDF_Body. PDF_Body builds one main table: the header block and line table
' come from PDF_Body_Dati, then the weights, VAT and totals tables from PDF_Body_TabellaFooter.
' Every builder reads the fields set by the constructor and by GeneraStampa, so GeneraStampa must
' run first. Each method logs its own exceptions and returns, so a failure leaves a partial table
' rather than stopping the document.
Imports Siberix
Imports Siberix.Report
Imports System.Data.Odbc

''' <summary>
''' One instance holds the state of the invoice being printed. Each GeneraStampa call overwrites
''' TestataFattura, Intestatario, isIntestatrioUE and Language before any builder reads them. The
''' decimal settings, StampaColonnaSconti and UsaCartaIntestata stay fixed from the constructor.
''' </summary>
Public Class Selrerex_FatturaVendita

#Region "Attributi"
    ''' <summary>
    ''' One VAT summary line as used by StampaCellaIva: description, taxable amount, VAT code, rate
    ''' and tax.
    ''' </summary>
    Private Structure DescIvaImponibileImposto
        ''' <summary>
        ''' Desc is printed unchanged in the first, 35-wide column of StampaCellaIva's summary
        ''' table.
        ''' </summary>
        Dim Desc As String
        ''' <summary>
        ''' Imponibile is printed with the culture's default "N" format and also added to the
        ''' taxable total in the closing row.
        ''' </summary>
        Dim Imponibile As Decimal
        Dim CodiceIVA As String
        Dim Aliquota As Decimal
        ''' <summary>
        ''' Imposta is printed and summed the same way as Imponibile, into the tax total of the
        ''' closing row.
        ''' </summary>
        Dim Imposta As Decimal
    End Structure
    'Controllo Struttura Login Inserita
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    'Dichiarazione variabili struttura
    Private Utility As TelnoVan.TelnoVan
    'Carico il Dictionary
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location of the dictionary files, passed to Utility.GetDictionary together with the language
    ''' code.
    ''' </summary>
    Private IndirizzoDictionary As String
    ''' <summary>
    ''' All PWKernel helpers are built in the constructor from the same Login, and each call
    ''' receives whichever ODBC connection GeneraStampa opened. Several builders also create local
    ''' helper instances of their own from that Login.
    ''' </summary>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita
    Private FunzioniElementi As PWKernel.FunzioniElementi
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
    Private FunzioniModalitaPagamento As PWKernel.FunzioniModalitaPagamento
    Private FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
    Private FunzioniScadenziari As PWKernel.FunzioniScadenziari
    Private FunzioniLingue As PWKernel.FunzioniLingue
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Font family used by every text style in this class.
    ''' </summary>
    Private Carattere As String = "Arial"
    ''' <summary>
    ''' Set only in the constructor, from the company parameter GUMM_COLONNASCONTI_FTVEN. Every row
    ''' builder then checks it to add or leave out the discount cell.
    ''' </summary>
    Private StampaColonnaSconti As Boolean 'Variabile per indicare se stampare o meno la colonna sconti
    ''' <summary>
    ''' When the discount column is hidden, the total column grows by this width, so every row still
    ''' sums to 100.
    ''' </summary>
    Private LarghezzaColSconti As Integer = 6 'Larghezza della colonna degli sconti
    'Dichiarazione variabili attributo per la testata
    Private TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
    ''' <summary>
    ''' Set by GeneraStampa and read by every builder. The builders assume it is already loaded.
    ''' </summary>
    Private Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi

    'Personalizzazione per Selrerex
    Private NumeroDecimaliValori As Integer
    ''' <summary>
    ''' Decimals for quantities, weights and parcels. The default is 2.
    ''' </summary>
    Private NumeroDecimaliQuantita As Integer
    ''' <summary>
    ''' Decimals for each discount percentage. The default is 2.
    ''' </summary>
    Private NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Totals always use two decimals; no parameter changes this.
    ''' </summary>
    Private NumeroDecimaliTotali As Integer
    ''' <summary>
    ''' Reset to False and recomputed on every GeneraStampa call from the UE column of the
    ''' customer's nation.
    ''' </summary>
    Private isIntestatrioUE As Boolean
    ''' <summary>
    ''' True means printing on letterhead paper: no page borders and no printed header, and the body
    ''' starts lower on the page.
    ''' </summary>
    Private UsaCartaIntestata As Boolean
    ''' <summary>
    ''' Must not be Nothing, because the constructor calls ContainsKey on it.
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)

#End Region
#Region "Costruttore"
    ''' <summary>
    ''' Creates the helpers bound to the login and reads the decimal settings. Each setting starts
    ''' at 2 and is replaced only by a non-blank value. A non-numeric value makes Integer.Parse
    ''' throw out of the constructor.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String, ByVal ListaParametriValue As Dictionary(Of String, String), ByVal UsaCartaIntestataValue As Boolean)
        ' Login must be stored first: Utility and every PWKernel helper below are created from it,
        ' and every log call later reads Login.Utente.
        Login = LoginValue
        ' Utility provides the services used throughout the class: dictionary loading, code
        ' lookups, path building, date checks, encryption of the result and error logging.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        ' Each helper call later receives DBData or DBSys as an explicit argument, so the helpers
        ' can be created before any connection is open.
        FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
        FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
        FunzioniModalitaPagamento = New PWKernel.FunzioniModalitaPagamento(Login)
        FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
        FunzioniScadenziari = New PWKernel.FunzioniScadenziari(Login)
        FunzioniLingue = New PWKernel.FunzioniLingue(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)

        'Gestione personalizzazione per Selrerex
        ListaParametri = ListaParametriValue
        ' Every decimal setting follows the same sequence: set the default of 2, then overwrite it
        ' only when the key is present and its value is not blank. For example,
        ' NUMERODECIMALIVALORI = "4" makes an ordinary product price of 1.5 print as 1.5000.
        NumeroDecimaliValori = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") Then
            ' Appending "" turns Nothing into an empty string, so a missing value keeps the
            ' default.
            If (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
                ' Integer.Parse with default settings accepts surrounding spaces, so " 3 " gives
                ' 3. A value such as "3.0" or "three" throws FormatException out of the
                ' constructor.
                NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
            End If
        End If

        ' This setting is also used for net weight, gross weight and parcels in the footer, not
        ' only for line quantities.
        NumeroDecimaliQuantita = 2
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") Then
            If (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
                NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
            End If
        End If

        ' This setting applies separately to Sconto1, Sconto2 and Sconto3 in the discount column.
        ' It has no visible effect while that column is hidden.
        NumeroDecimaliSconti = 2
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") Then
            If (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
                NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
            End If
        End If

        ' There is no parameter for totals; they stay at two decimals.
        NumeroDecimaliTotali = 2

        ' Only read later. PDF uses it to decide whether borders and the printed header are added,
        ' and PDF_Body uses it for the top spacing of the main table.
        UsaCartaIntestata = UsaCartaIntestataValue

        ' The default hides the discount column. Every total cell then widens to 10 +
        ' LarghezzaColSconti = 16, so each row still sums to 100.
        StampaColonnaSconti = False
        ' AndAlso skips Boolean.Parse when the key is absent. A value present but other than
        ' "True" or "False" (any case) throws FormatException out of the constructor.
        If Login.ParametriAziendali.ContainsKey("GUMM_COLONNASCONTI_FTVEN") AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("GUMM_COLONNASCONTI_FTVEN"))) Then
            StampaColonnaSconti = True
        End If
    End Sub

#End Region

#Region "Funzioni Pubbliche"
    ''' <summary>
    ''' Builds and writes the invoice PDF for ChiaveFattura and returns the full path encrypted with
    ''' Utility.CryptData. Any failure is logged and "" is returned, so callers must treat an empty
    ''' result as failure.
    ''' </summary>
    Public Function GeneraStampa(ChiaveFattura As Integer) As String
        ' Both connections are created before the Try, so the Finally block can read their State
        ' even when the connection string or Open fails.
        Dim DBData As New OdbcConnection
        Dim DBSys As New OdbcConnection

        Try
            'creo una connessione con il DB.
            DBData.ConnectionString = Login.DBAziendaString
            ' DBData is the company database, used for the invoice, customer, lines, notes and
            ' most lookups. DBSys is the system database, used only for the printed header and the
            ' bank.
            DBData.Open()
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            'recupero la testata della fattura
            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ChiaveFattura)
            ' A key of zero or less means the invoice was not found. The thrown text is only
            ' logged by the catch below.
            If TestataFattura.Chiave <= 0 Then
                ' The message text is a short code that reaches only the log. The caller just
                ' receives an empty string.
                Throw New Exception("er_RecuperaTestataFatturaVendita")
            End If

            'carico i dati completi sull'intestatario originale
            Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, 3, False, True, False, False, False)
            ' An empty code means no such customer, so nothing is printed.
            If (Intestatario.Codice & "").Trim = "" Then
                ' Checked before anything is built, so a missing customer produces no file at all
                ' rather than an empty document.
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' Reset before parsing, so a value from an earlier invoice printed by the same
            ' instance cannot carry over.
            isIntestatrioUE = False
            ' The UE column of the customer's nation in an_nazioni, read as text, decides
            ' isIntestatrioUE.
            Dim ValoreUE As String = (Utility.GetCodeValue(DBData, "an_nazioni", Intestatario.Nazione, "CODICE", "UE") & "").Trim
            Dim NumeroUE As Double
            ' The UE value may be Boolean text or a number. "True" or "false" sets the flag
            ' directly. Otherwise TryParse leaves the flag False and a numeric text decides: "1"
            ' gives True and "0" gives False. Text that is neither, or empty, keeps False.
            If Not Boolean.TryParse(ValoreUE, isIntestatrioUE) AndAlso Double.TryParse(ValoreUE, NumeroUE) Then
                isIntestatrioUE = (NumeroUE <> 0)
            End If

            'definisco un nome univoco per il file da generare
            Dim NameFile As String = "FTV_" & Utility.ValidateString(TestataFattura.NumeroFattura & "_" & TestataFattura.DataFattura) & ".pdf"

            'genero il nome e il path completo del file
            Dim FullNameFile As String = Utility.CreatePath(0, "GENERIC", "", "", 0, "") & NameFile

            ' The report is assembled in memory by PDF and its helpers. Nothing reaches disk until
            ' Publish is called on it.
            Dim ReportPubblication As New Siberix.Report.Report

            'creo il documento e lo pubblico su disco
            PDF(DBData, DBSys, ReportPubblication)

            ' Publishing happens once, after the whole report is built.
            ReportPubblication.Publish(FullNameFile, FileFormat.Pdf)

            'Chiudo le connessioni con i DataBase
            DBData.Close()
            DBSys.Close()
            'restituisco il nome file.
            GeneraStampa = Utility.CryptData(FullNameFile)
        Catch ex As Exception
            ' Every failure in this method ends here, from opening a connection to publishing, and
            ' the exception is logged under the current user.
            Utility.LogRecord(ex, Login.Utente)
            GeneraStampa = ""
        Finally
            ' Closes connections left open by an exception. Ones already closed on the normal path
            ' are skipped.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the whole document into Report. It is public but relies on TestataFattura and
    ''' Intestatario having been loaded by GeneraStampa. Errors are logged and not rethrown, so the
    ''' caller cannot tell a partial document from a full one.
    ''' </summary>
    Public Sub PDF(ByRef DBData As OdbcConnection, ByRef DBsys As OdbcConnection, ByRef Report As Siberix.Report.Report)
        ' PDF does not report failure. GeneraStampa calls Publish right after it, so whatever was
        ' added to Report before an exception is still written to the file.
        Try
            ' Nation 0 and nation 82 get the Italian dictionary, any other nation gets English.
            ' Language must be set here, before any builder runs, because every label below reads
            ' it.
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                ' GetDictionary receives the language code, the dictionary location and the name
                ' "application". The result feeds every label lookup below: the gumm_ keys as well
                ' as data, omaggio and compostoda.
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            'Creo la prima sezione solo per stabilire il layout delle pagine successive
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            'Imposto le dimensioni del documento (in questo caso A4 verticale)
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait
            ' A padding of 20 on every side of each page.
            Section.PagePaddings = New Paddings(20)

            ' Assigned in both branches, always as a container named "ContainerDati" in the same
            ' section, and it receives the whole body.
            Dim Container As Siberix.Report.IContainer

            ' On plain paper the page gets a blue left border and a silver bottom border (pen
            ' width 40) plus the company header. On letterhead these are left out and only the
            ' footer and body are built.
            If Not UsaCartaIntestata Then
                'Stampa prima pagina
                'Creo sui 4 lati un bordo per le pagine successive
                Dim ColorBlue As Graphics.Color = New Graphics.Color(System.Drawing.Color.DarkBlue)
                ' Each border side gets its own pen, built from a System.Drawing colour wrapped in
                ' the library's Color type; both pens have width 40.
                Dim PenBlue As Graphics.Pen = New Graphics.Pen(ColorBlue, 40)
                Section.PageBorders.Left = New Siberix.Report.Border(PenBlue)

                Dim ColorSilver As Graphics.Color = New Graphics.Color(System.Drawing.Color.Silver)
                Dim PenSilver As Graphics.Pen = New Graphics.Pen(ColorSilver, 40)
                ' Only the left and bottom sides are set, so the top and right of the page have no
                ' border.
                Section.PageBorders.Bottom = New Siberix.Report.Border(PenSilver)

                'Stampo l'header nella sola prima pagina
                Dim Conf As PWKernel.Report = New PWKernel.Report(Login)
                ' The header is drawn from the system database.
                Conf.Selrerex_Header_V_SX_NEW(Section, DBsys)

                'stampo il piede su ogni pagina del documento
                PDF_Footer(Section)

                'Crea la prima sezione contenente il Body dotato di Tabella per l'intestazione
                Container = Section.AddContainer("ContainerDati")

                ' The body call is the same in both branches; only the decorations added before it
                ' differ.
                PDF_Body(DBData, DBsys, Container)
            Else
                ' The footer and page numbering are added in both branches.
                PDF_Footer(Section)

                'Crea la prima sezione contenente il Body dotato di Tabella per l'intestazione
                Container = Section.AddContainer("ContainerDati")
                PDF_Body(DBData, DBsys, Container)
            End If

        Catch Ex As Exception
            ' Logged under the current user and not rethrown.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Funzioni Private"
#Region "Footer pagine"

    ''' <summary>
    ''' Adds a repeated footer to the section and sets the page numbering. Errors are only logged,
    ''' so a failure here leaves the document without a footer.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        ' Failures are logged only. If this method fails after AddFooter, the footer may exist
        ' without the notice or the page numbering.
        Try
            ' One 8-point style in Carattere is shared by the notice text and the page numbers.
            Dim StyleBasePiede As New Siberix.Report.Text.Style(New Graphics.Font(Carattere, 8), graphics.brushes.black)
            Dim FooterSection As Siberix.Report.Section.IFooter = Section.AddFooter
            ' Repeat prints the footer on every page. A height of 20 leaves room for one line of
            ' 8-point text.
            FooterSection.Repeat = True
            FooterSection.Height = 20

            Dim TablePiede As Siberix.Report.Table.ITable = FooterSection.AddTable(10, 0)
            ' The footer table has a fixed width of 575 points instead of a relative width.
            TablePiede.Width = New FixedWidth(575)

            ' The notice is printed only for nation 82 and for invoices dated on or after the
            ' threshold. DataFattura is a yyyyMMdd integer, so the numeric comparison orders dates
            ' correctly.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                ' The notice is a single row with one cell of relative width 80 inside the
                ' 575-wide table. When the condition is false the table stays empty and only the
                ' page numbers show.
                Dim RowPiede As Siberix.Report.Table.IRow = TablePiede.AddRow
                Dim CellaDettagli As Siberix.Report.Table.ICell = RowPiede.AddCell
                CellaDettagli.Width = New RelativeWidth(80)
                Dim TestoDettagli As Siberix.Report.Text.IText = CellaDettagli.AddText
                TestoDettagli.Alignment.Horizontal = Alignment.Left
                TestoDettagli.Alignment.Vertical = Alignment.Middle
                TestoDettagli.Style = StyleBasePiede
                ' Fixed Italian text with padding spaces; it does not follow the Language
                ' dictionary.
                TestoDettagli.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If

            ' The numbering is set on the section itself, apart from the footer table, so it is
            ' configured even when the notice is skipped.
            Dim PageNumbering As New Siberix.Report.Section.PageNumbering
            ' {0} is replaced by the current page and {1} by the page count.
            PageNumbering.Template = "Pagina {0} di {1}" 'scrittura numerazione
            PageNumbering.Style = StyleBasePiede 'stile
            ' OffsetY of -3 shifts the page numbers by 3 units from their default vertical
            ' position.
            PageNumbering.OffsetY = -3
            ' Continue False restarts the count in this section. SkipFirst False numbers the first
            ' page as well.
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Body"

    ''' <summary>
    ''' Builds the main table: first the header block and the lines, then the weights, VAT and total
    ''' tables below them. ListaImponibili is shared between the two stages.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal Container As Siberix.Report.IContainer)
        ' The caller has already set Language. This method only lays out the main table and
        ' carries ListaImponibili from the line stage to the footer stage.
        Try
            'Imposto la tabella che conterrà tutti i dati della pagina
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable
            ' RelativeWidth(100) makes the table fill the container; every nested table below uses
            ' relative widths inside it.
            TablePrincipale.Width = New RelativeWidth(100)
            ' Letterhead leaves 65 points at the top for the preprinted heading, plain paper
            ' leaves 40.
            If UsaCartaIntestata Then
                TablePrincipale.Spacings.Top = 65
            Else
                TablePrincipale.Spacings.Top = 40
            End If

            ' Left and right spacings of 20 inset the whole body from the edges left by the
            ' section paddings, and the 5 at the bottom separates it from what follows.
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' A Hashtable keyed by VAT code. It is passed ByRef to the line stage and then to the
            ' footer tables, and PDF_Body_DatiDoc_Footer prints one row per key it holds.
            Dim ListaImponibili As New Hashtable
            ' This value is always 0 here. It is passed on and received as TotaleImportoSconti by
            ' PDF_Body_TabellaFooter_TotaliFattura.
            Dim TotaleImportoEsente As Decimal = 0
            ' Must run before the footer tables so that they follow the line table.
            PDF_Body_Dati(DBData, DBSys, TablePrincipale, ListaImponibili)

            ' Runs even after PDF_Body_Dati failed, because that method logs its own errors and
            ' returns normally. The weights, VAT and totals can therefore appear under a partial
            ' line table.
            PDF_Body_TabellaFooter(DBData, TablePrincipale, ListaImponibili, TotaleImportoEsente)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row holding a nested table with the header block and the line table. Both need the
    ''' invoice's causale.
    ''' </summary>
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByRef ListaImponibili As Hashtable)
        Try
            'Dichiara una riga
            Dim Rowdati As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            'Dichiara una cella da inserire nella riga
            Dim CellaTabellaDatiPrincipale As Siberix.Report.Table.ICell = Rowdati.AddCell
            'DICHIARO UNA NUOVA TABELLA
            Dim TableDettaglioIntestazione As Siberix.Report.Table.ITable = CellaTabellaDatiPrincipale.AddTable
            ' Zero spacing lets the header block and the line table sit flush inside the single
            ' cell.
            TableDettaglioIntestazione.Spacings.All = 0

            ' The causale is read once here and passed down. The header title (credit note or not)
            ' and the line totals (InvertiImportoImposta) therefore both see the same record.
            Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            ' An unknown causale throws before anything is added, so neither the header block nor
            ' the lines appear. PDF_Body still adds the footer tables.
            If (ObjCausale.Codice & "").Trim = "" Then
                ' The causale code is appended to the message, so the log shows which code could
                ' not be found.
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)
            End If

            'Gestione Righe
            PDF_Body_Dati_Intestazione(DBData, DBSys, TableDettaglioIntestazione, ObjCausale)
            ' The lines are added after the header block. The header builder logs its own errors
            ' and returns, so the lines still print when the header stopped partway.
            PDF_Body_Dati_RigheDoc(DBData, TableDettaglioIntestazione, ListaImponibili, ObjCausale)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The header block holds the customer address, the document type, number, date and causale,
    ''' then the customer code, payment, contact, bank, VAT number and tax code.
    ''' </summary>
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        ' Each value cell is added with the same width and in the same order as its label cell
        ' above it, so every label sits directly over its value.
        Try
            'Imposto lo stile da assegnare al testo sulla Linea di Intestazione della Ditta e sulle righe della tabella
            Dim StyleIntestazionePrincipale As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 15, Graphics.FontStyle.Bold), graphics.brushes.DarkBlue)
            Dim StyleTitoli As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 12, Graphics.FontStyle.Bold), graphics.brushes.DarkBlue)
            Dim StyleIntestazione2 As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 11, Graphics.FontStyle.Bold), graphics.brushes.black)
            ' The 10-point plain style is used for the customer address inside the customer box.
            Dim StyleCorpoSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 10), graphics.brushes.black)
            Dim StyleTitoliSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Bold), graphics.brushes.black)
            ' The 8-point plain style is used for most values in the document box and the
            ' customer-data rows. The 8-point bold style is used for the reference contact.
            Dim StyleCorpoSmall2 As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8), graphics.brushes.black)
            ' The 5-point style is used for every small box label, such as the document, date and
            ' causale labels.
            Dim StyleTitoliVerySmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 5), graphics.brushes.black)

            'creo l'intestazione della tabella
            'Imposto l'Header che si renderà visibile solo per i primi due fogli
            Dim HeaderTable As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat prints this block again at the top of each page the table runs onto.
            HeaderTable.Repeat = True
            ' The entire header block lives inside this one header cell, so it repeats on later
            ' pages as a single unit.
            Dim CellaHeaderTable As Siberix.Report.Table.ICell = HeaderTable.AddCell
            Dim TableGenerica As Siberix.Report.Table.ITable = CellaHeaderTable.AddTable
            ' This first row and its cell are created but never filled; the rows that carry
            ' content start with the next AddRow.
            Dim RowGenerica As Siberix.Report.Table.IRow = TableGenerica.AddRow
            Dim CellaGenerica As Siberix.Report.Table.ICell = RowGenerica.AddCell
            ' TestoRaggruppamento is reused as scratch text for several cells below.
            Dim TestoRaggruppamento As String = ""

            RowGenerica = TableGenerica.AddRow
            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Width = New RelativeWidth(100)
            CellaGenerica.Alignment.Vertical = Alignment.Middle
            Dim TestoGenericoXCella As Siberix.Report.Text.IText = CellaGenerica.AddText
            TestoGenericoXCella.Spacings.Bottom = 3
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Right
            TestoGenericoXCella.Style = StyleIntestazione2
            ' TestoRaggruppamento is still empty here, so this first row is only a blank
            ' right-aligned spacer.
            TestoGenericoXCella.AddContent(TestoRaggruppamento)

            RowGenerica = TableGenerica.AddRow
            CellaGenerica = RowGenerica.AddCell
            ' The left 60 stays empty and the right 40 holds the customer box.
            CellaGenerica.Width = New RelativeWidth(60)
            TestoGenericoXCella = CellaGenerica.AddText
            ' An empty text keeps the 60-wide cell as a placeholder, pushing the customer box to
            ' the right.
            TestoGenericoXCella.AddContent("")

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Width = New RelativeWidth(40)

            ' The customer box is a two-row table: a label row framed on the left, right and top,
            ' and an address row framed on the left, right and bottom. Together they form one
            ' closed frame.
            Dim TableDestinatario As Siberix.Report.Table.ITable = CellaGenerica.AddTable
            Dim RowDestinatario As Siberix.Report.Table.IRow = TableDestinatario.AddRow
            Dim CellaDestinatario As Siberix.Report.Table.ICell = RowDestinatario.AddCell
            ' Paddings of 2 vertically and 3 horizontally are used for the label cells throughout
            ' the header block.
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 3
            CellaDestinatario.Borders.Left = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Right = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Top = New Border(Graphics.Pens.Black)
            CellaDestinatario.Width = New RelativeWidth(100)
            Dim TestoDestinatario As Siberix.Report.Text.IText = CellaDestinatario.AddText
            TestoDestinatario.Alignment.Horizontal = Alignment.Left
            TestoDestinatario.Style = StyleTitoliVerySmall
            ' Every label follows the same rule: the dictionary value in uppercase, or the bare
            ' key when it is missing, so a missing translation shows up as the key name.
            If Language.ContainsKey("gumm_intestatario") Then
                TestoDestinatario.AddContent(Language("gumm_intestatario").ToUpper)
            Else
                TestoDestinatario.AddContent("gumm_intestatario")
            End If

            RowDestinatario = TableDestinatario.AddRow
            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 5
            CellaDestinatario.Width = New RelativeWidth(100)
            CellaDestinatario.Borders.Right = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Left = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Bottom = New Border(Graphics.Pens.Black)

            TestoDestinatario = CellaDestinatario.AddText
            TestoDestinatario.Alignment.Horizontal = Alignment.Left
            TestoDestinatario.Style = StyleCorpoSmall
            ' Spacing of 5 on every side keeps the address text off the frame.
            TestoDestinatario.Spacings = New Spacings(5)
            ' The first address is used. A customer with no address gets an empty one and prints
            ' only the separators.
            Dim Ind As PWKernel.FunzioniElementi.AnagraficaIndirizzo = If(Intestatario.Indirizzi.Count > 0, Intestatario.Indirizzi(0), New PWKernel.FunzioniElementi.AnagraficaIndirizzo)
            ' The address has four lines: company name; street, comma and number; postcode, place
            ' and province separated by spaces; nation text. With empty address fields only the ",
            ' " separator and the spaces remain.
            Dim StrIntestatario As String = Intestatario.RagioneSociale & Environment.NewLine
            StrIntestatario = StrIntestatario & Ind.Via & ", " & Ind.Civico & Environment.NewLine
            StrIntestatario = StrIntestatario & Ind.CAP & " " & Ind.Localita & " " & Ind.Provincia & Environment.NewLine
            ' The nation description is read from an_nazioni using the address's nation code, not
            ' the customer's.
            StrIntestatario = StrIntestatario & Utility.GetCodeValue(DBData, "an_nazioni", Ind.Nazione, "CODICE", "DESCRIZIONE") & ""
            TestoDestinatario.AddContent(StrIntestatario)

            'nuova riga per seconda tabella
            RowGenerica = TableGenerica.AddRow
            'Definisco una cella che ospita lo spazio per il documento
            CellaGenerica = RowGenerica.AddCell
            ' This row holds the document box in its left 60 and an empty cell in its right 40.
            ' The box therefore sits below the empty area to the left of the customer box.
            CellaGenerica.Width = New RelativeWidth(60)
            CellaGenerica.Alignment.Vertical = Alignment.Middle
            ' TableDestinatario is reused for a new nested table, the document box.
            TableDestinatario = CellaGenerica.AddTable
            'Definisco una riga che ospita i dati relativi al documento
            RowDestinatario = TableDestinatario.AddRow
            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Width = New RelativeWidth(100)
            CellaDestinatario.Paddings.Left = 3
            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Spacings.Bottom = 3
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleCorpoSmall2
            ' A single space gives the first row of the document box one line of height, forming a
            ' gap above the labels.
            TestoGenericoXCella.AddContent(" ")

            'nuova riga
            RowDestinatario = TableDestinatario.AddRow
            'nuova cella
            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 3
            ' The document box has four columns, 20, 21, 25 and 30 wide. The label row and the
            ' value row must keep the same widths.
            CellaDestinatario.Width = New RelativeWidth(20)
            CellaDestinatario.Borders.Left = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Top = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_documento") Then
                TestoRaggruppamento = Language("gumm_documento").ToUpper
            Else
                TestoRaggruppamento = "gumm_documento"
            End If
            ' The label comes from the same ContainsKey check as every other label; it is stored
            ' in TestoRaggruppamento before being added.
            TestoGenericoXCella.AddContent(TestoRaggruppamento)

            'nuova cella
            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            ' The number column has no horizontal padding and no left border, and the title cell
            ' to its left has no right border, so the two cells read as one framed box.
            CellaDestinatario.Paddings.Horizontal = 0
            CellaDestinatario.Spacings.Right = 5
            CellaDestinatario.Width = New RelativeWidth(21)
            CellaDestinatario.Borders.Right = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Top = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            ' The label over the number is blank, so the document label appears to cover both
            ' cells.
            TestoGenericoXCella.AddContent(" ")

            'nuova cella
            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 3
            CellaDestinatario.Spacings.Right = 5
            CellaDestinatario.Width = New RelativeWidth(25)
            CellaDestinatario.Borders.Left = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Right = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Top = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("data") Then
                TestoGenericoXCella.AddContent(Language("data").ToUpper)
            Else
                TestoGenericoXCella.AddContent("data")
            End If

            'nuova cella
            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 3
            CellaDestinatario.Spacings.Right = 5
            CellaDestinatario.Width = New RelativeWidth(30)
            CellaDestinatario.Borders.Left = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Top = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Right = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_causale") Then
                TestoGenericoXCella.AddContent(Language("gumm_causale").ToUpper)
            Else
                TestoGenericoXCella.AddContent("gumm_causale")
            End If

            'nuova riga per riportare i dati
            RowDestinatario = TableDestinatario.AddRow
            ' Bottom spacing of 5 separates the document box from the next table in the header
            ' cell.
            RowDestinatario.Spacings.Bottom = 5

            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 3
            CellaDestinatario.Width = New RelativeWidth(20)
            CellaDestinatario.Borders.Left = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Bottom = New Border(Graphics.Pens.Black)

            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Alignment.Vertical = Alignment.Middle
            TestoGenericoXCella.Style = StyleCorpoSmall2

            ' Cleared before the title is chosen, so the document label text stored here earlier
            ' does not remain.
            TestoRaggruppamento = ""
            ' Title precedence: a credit-note causale first, then the pre-invoice flag, then an
            ' ordinary invoice.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito Then
                If Language.ContainsKey("gumm_notacredito") Then
                    TestoRaggruppamento = Language("gumm_notacredito").ToUpper
                Else
                    TestoRaggruppamento = "gumm_notacredito"
                End If
            ElseIf TestataFattura.PreFattura Then
                If Language.ContainsKey("gumm_prefatturavendita") Then
                    TestoRaggruppamento = Language("gumm_prefatturavendita").ToUpper
                Else
                    TestoRaggruppamento = "gumm_prefatturavendita"
                End If
            Else
                If Language.ContainsKey("gumm_fatturavendita") Then
                    TestoRaggruppamento = Language("gumm_fatturavendita").ToUpper
                Else
                    TestoRaggruppamento = "gumm_fatturavendita"
                End If
            End If

            ' The title ends with " N."; the number goes in the next cell in the large blue style.
            TestoRaggruppamento = TestoRaggruppamento & " N. "
            ' The title and " N. " go in the left cell in the 8-point style, next to the large
            ' number.
            TestoGenericoXCella.AddContent(TestoRaggruppamento)

            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 0
            CellaDestinatario.Spacings.Right = 5
            CellaDestinatario.Width = New RelativeWidth(21)
            CellaDestinatario.Borders.Right = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Bottom = New Border(Graphics.Pens.Black)

            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Alignment.Vertical = Alignment.Middle
            TestoGenericoXCella.Style = StyleIntestazionePrincipale
            ' NumeroFattura is added as is, with no padding or formatting, in the 15-point blue
            ' style.
            TestoGenericoXCella.AddContent(TestataFattura.NumeroFattura)

            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 3
            CellaDestinatario.Spacings.Right = 5
            CellaDestinatario.Width = New RelativeWidth(25)
            CellaDestinatario.Borders.Left = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Right = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Bottom = New Border(Graphics.Pens.Black)

            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Alignment.Vertical = Alignment.Middle
            TestoGenericoXCella.Style = StyleCorpoSmall2
            ' DataFattura is a yyyyMMdd integer. When Utility.IsDate rejects it, a blank is
            ' printed instead of letting ParseExact throw.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                ' The new DateTimeFormatInfo is invariant, so parsing does not depend on the
                ' server culture. In the output format, "/" becomes the current culture's date
                ' separator.
                TestoGenericoXCella.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TestoGenericoXCella.AddContent(" ")
            End If

            CellaDestinatario = RowDestinatario.AddCell
            CellaDestinatario.Paddings.Vertical = 2
            CellaDestinatario.Paddings.Horizontal = 3
            CellaDestinatario.Spacings.Right = 5
            CellaDestinatario.Borders.Left = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Right = New Border(Graphics.Pens.Black)
            CellaDestinatario.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaDestinatario.Width = New RelativeWidth(30)
            TestoGenericoXCella = CellaDestinatario.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Alignment.Vertical = Alignment.Middle
            TestoGenericoXCella.Style = StyleCorpoSmall2

            ' A blank causale code prints a single space instead of doing a lookup.
            If (TestataFattura.Causale & "").Trim <> "" Then

                ' Uses the causale description in the customer's language first, then the default
                ' description from an_causaliven.
                Dim Descrizione As String = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_causaliven", TestataFattura.Causale, Intestatario.Lingua, True) & "").Trim
                If Descrizione <> "" Then
                    TestoGenericoXCella.AddContent(Descrizione)
                Else
                    ' Falls back to the DESCRIZIONE column of an_causaliven, looked up by CODICE.
                    ' Appending "" turns a Nothing result into an empty string.
                    TestoGenericoXCella.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True) & "")
                End If
            Else
                TestoGenericoXCella.AddContent(" ")
            End If

            ' The right 40 of the document row is an empty placeholder.
            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Width = New RelativeWidth(40)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.AddContent("")

            'ALTRA TABELLA
            TableGenerica = CellaHeaderTable.AddTable
            ' A second table in the same header cell holds the customer data. It has labels at
            ' 20/39/25/15 and their values, then bank, VAT number and tax code at 60/20/20.
            RowGenerica = TableGenerica.AddRow
            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Width = New RelativeWidth(20)
            CellaGenerica.Borders.Top = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_cliente") Then
                TestoGenericoXCella.AddContent(Language("gumm_cliente").ToUpper)
            Else
                TestoGenericoXCella.AddContent("gumm_cliente")
            End If

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Width = New RelativeWidth(39)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Top = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_modalitapagamento") Then
                TestoGenericoXCella.AddContent(Language("gumm_modalitapagamento").ToUpper)
            Else
                TestoGenericoXCella.AddContent("gumm_modalitapagamento")
            End If

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Width = New RelativeWidth(25)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Top = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_contattorif") Then
                TestoGenericoXCella.AddContent(Language("gumm_contattorif").ToUpper)
            Else
                TestoGenericoXCella.AddContent("gumm_contattorif")
            End If

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            ' The last 15-wide column has no borders and holds only a space in both rows, leaving
            ' a gap on the right.
            CellaGenerica.Width = New RelativeWidth(15)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            TestoGenericoXCella.AddContent(" ")

            RowGenerica = TableGenerica.AddRow
            ' Bottom spacing of 5 under each value row separates it from the next label row.
            RowGenerica.Spacings.Bottom = 5

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Width = New RelativeWidth(20)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Bottom = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleCorpoSmall2
            ' The code of the original customer, the same one used to load Intestatario.
            TestoGenericoXCella.AddContent(TestataFattura.IntestatarioOriginale)

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Width = New RelativeWidth(39)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Bottom = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleCorpoSmall2
            ' A blank payment code prints a single space.
            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then

                Dim Stringa As String
                ' Uses the payment description in the customer's language first, then the default
                ' from an_modpag.
                Stringa = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modpag", TestataFattura.ModalitaPagamento, Intestatario.Lingua, True) & "").Trim

                If Stringa <> "" Then
                    TestoGenericoXCella.AddContent(Stringa)
                Else
                    ' Default description from the DESCRIZIONE column of an_modpag, looked up by
                    ' CODICE.
                    TestoGenericoXCella.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
                End If
            Else
                TestoGenericoXCella.AddContent(" ")
            End If

            'Riporto i dati del contatto di riferimento
            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Width = New RelativeWidth(25)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleCorpoSmall2
            ' Starts as an empty contact and is replaced only when one of the two keys is
            ' positive. With neither key set, the contact cell keeps only the empty text created
            ' above.
            Dim ReferenteFatturazione As New PWKernel.FunzioniElementi.AnagraficaContatti
            'Riporto il contatto di fatturazione se presente, altrimenti quello di spedizione.
            If TestataFattura.ContattoRifFatturazione > 0 Then
                'Recupero i dati relativi alla fatturazione.
                ReferenteFatturazione = FunzioniElementi.PrelevaContatto(DBData, TestataFattura.ContattoRifFatturazione)
                ' A contact key that cannot be read throws. The rest of the header (bank, VAT
                ' number, tax code) is then skipped and the error is logged.
                If ReferenteFatturazione.Codice <= 0 Then
                    Throw New Exception("er_TestataFattura.ContattoRifFatturazione_" & TestataFattura.ContattoRifFatturazione)
                Else
                    ' A second text is added after the empty one created above, in bold small
                    ' style.
                    TestoGenericoXCella = CellaGenerica.AddText
                    TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
                    TestoGenericoXCella.Style = StyleTitoliSmall

                    ' Builds text such as "Name - Tel: 123 - Fax: 456". A blank phone or fax
                    ' number is left out together with its label.
                    TestoRaggruppamento = ReferenteFatturazione.Descrizione
                    If (ReferenteFatturazione.Telefono & "").Trim <> "" Then
                        TestoRaggruppamento = TestoRaggruppamento & " - Tel: " & ReferenteFatturazione.Telefono
                    End If
                    If (ReferenteFatturazione.Fax & "").Trim <> "" Then
                        TestoRaggruppamento = TestoRaggruppamento & " - Fax: " & ReferenteFatturazione.Fax
                    End If
                    TestoGenericoXCella.AddContent(TestoRaggruppamento)
                End If
            ElseIf TestataFattura.ContattoRiFSpedizione > 0 Then
                'recupero dati relativi alla spedizione.
                ReferenteFatturazione = FunzioniElementi.PrelevaContatto(DBData, TestataFattura.ContattoRiFSpedizione)
                ' The shipping contact is used only when no billing contact key is set, and it
                ' follows the same rules: a key that cannot be read throws and stops the rest of
                ' the header.
                If ReferenteFatturazione.Codice <= 0 Then
                    Throw New Exception("er_TestataFattura.ContattoRiFSpedizione_" & TestataFattura.ContattoRiFSpedizione)
                Else
                    TestoGenericoXCella = CellaGenerica.AddText
                    TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
                    TestoGenericoXCella.Style = StyleTitoliSmall

                    ' Builds the same "Name - Tel: ... - Fax: ..." text as for the billing
                    ' contact, leaving out a blank phone or fax together with its label.
                    TestoRaggruppamento = ReferenteFatturazione.Descrizione
                    If (ReferenteFatturazione.Telefono & "").Trim <> "" Then
                        TestoRaggruppamento = TestoRaggruppamento & " - Tel: " & ReferenteFatturazione.Telefono
                    End If
                    If (ReferenteFatturazione.Fax & "").Trim <> "" Then
                        TestoRaggruppamento = TestoRaggruppamento & " - Fax: " & ReferenteFatturazione.Fax
                    End If
                    TestoGenericoXCella.AddContent(TestoRaggruppamento)
                End If
            End If

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Width = New RelativeWidth(15)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            TestoGenericoXCella.AddContent(" ")


            'nuova riga
            RowGenerica = TableGenerica.AddRow
            'nuova cella
            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            ' The third row uses 60/20/20 for bank, VAT number and tax code. Each cell is framed
            ' on three sides in the label row and closed at the bottom in the value row.
            CellaGenerica.Width = New RelativeWidth(60)
            CellaGenerica.Borders.Top = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_banca") Then
                TestoGenericoXCella.AddContent(Language("gumm_banca").ToUpper)
            Else
                TestoGenericoXCella.AddContent("gumm_banca")
            End If

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Width = New RelativeWidth(20)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Top = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_partitaiva") Then
                TestoGenericoXCella.AddContent(Language("gumm_partitaiva").ToUpper)
            Else
                TestoGenericoXCella.AddContent("gumm_partitaiva")
            End If

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Width = New RelativeWidth(20)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Top = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_codicefiscale") Then
                TestoGenericoXCella.AddContent(Language("gumm_codicefiscale").ToUpper)
            Else
                TestoGenericoXCella.AddContent("gumm_codicefiscale")
            End If

            RowGenerica = TableGenerica.AddRow
            RowGenerica.Spacings.Bottom = 5

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Width = New RelativeWidth(60)
            CellaGenerica.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)

            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Left
            TestoGenericoXCella.Style = StyleCorpoSmall2
            ' The bank is printed only when the invoice has one, and it is read from the system
            ' database. An unknown bank code throws and stops the header here, so the VAT number
            ' and tax code cells are not added.
            If TestataFattura.BancaAppoggio <> "" Then
                ' The bank is read from DBSys, not from the company database used for the rest of
                ' the invoice.
                Dim ObjBanca As PWKernel.FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPegasoWeb.RecuperaBancaAzienda(DBSys, TestataFattura.BancaAppoggio, True)
                If ObjBanca.CodiceBanca = "" Then
                    Throw New Exception("er_RecuperaBancaAzienda_" & TestataFattura.BancaAppoggio)
                Else
                    ' The "IBAN:" and "BANCA:" labels are fixed text, not dictionary entries.
                    TestoGenericoXCella.AddContent("IBAN: " & ObjBanca.Iban & " - BANCA: " & ObjBanca.Descrizione)
                End If
            End If

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Width = New RelativeWidth(20)
            CellaGenerica.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            ' VAT number and tax code are centred, unlike the left-aligned values in the rows
            ' above.
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Center
            TestoGenericoXCella.Style = StyleCorpoSmall2
            ' "0" is treated as missing, the same as an empty value.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                TestoGenericoXCella.AddContent(Intestatario.PartitaIVA)
            Else
                TestoGenericoXCella.AddContent(" ")
            End If

            CellaGenerica = RowGenerica.AddCell
            CellaGenerica.Paddings.Vertical = 2
            CellaGenerica.Paddings.Horizontal = 3
            CellaGenerica.Spacings.Right = 5
            CellaGenerica.Width = New RelativeWidth(20)
            CellaGenerica.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Right = New Border(Graphics.Pens.Black)
            CellaGenerica.Borders.Left = New Border(Graphics.Pens.Black)
            TestoGenericoXCella = CellaGenerica.AddText
            TestoGenericoXCella.Alignment.Horizontal = Alignment.Center
            TestoGenericoXCella.Style = StyleCorpoSmall2
            ' Same rule as for the VAT number: an empty value or "0" prints a blank.
            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                TestoGenericoXCella.AddContent(Intestatario.CodiceFiscale)
            Else
                TestoGenericoXCella.AddContent(" ")
            End If

        Catch Ex As Exception
            ' Logged only. The header block keeps whatever cells were added before the error, and
            ' PDF_Body_Dati goes on to the lines.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the line table in this order: column header, lines, page divider, filler row, VAT
    ''' rows, closing row. Every row uses the widths 45, 4, 16, 14, the optional LarghezzaColSconti,
    ''' then 10 and 5. With discounts that is 45+4+16+14+6+10+5 = 100. Without them the total column
    ''' takes 10+6 and the row still sums to 100.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByRef ListaImponibili As Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            ' The line table gets its own row in the table passed in, below the header block.
            Dim Rowdati As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim CellaTabellaDatiPrincipale As Siberix.Report.Table.ICell = Rowdati.AddCell
            'DICHIARO UNA NUOVA TABELLA ALL'INTERNO DELLA CELLA
            Dim TableDatiDoc As Siberix.Report.Table.ITable = CellaTabellaDatiPrincipale.AddTable
            ' Vertical spacing of 3 above and below the line table.
            TableDatiDoc.Spacings.Vertical = 3
            ' Only the top border is set on the table; the side and bottom lines come from the
            ' cells of each row.
            TableDatiDoc.Borders.Top = New Border(Graphics.Pens.Black)
            'HEADER TABELLA
            PDF_Body_Dati_RigheDoc_Header(TableDatiDoc)
            ' One call adds all content rows: DDT reference, header notes, lines with their lots
            ' and notes, end notes, down payments and the exemption note. If it fails, the rows
            ' added so far stay and the rows below are still built.
            PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableDatiDoc, ListaImponibili, ObjCausale)
            ' The divider is configured after the data rows but applies wherever the table breaks
            ' across pages.
            PDF_Body_DatiDoc_Divider(DBData, TableDatiDoc)

            'Aggiungo Riga Footer Prima Pagina
            Dim Row_DatiFooter_P_I_B_F As Siberix.Report.Table.IRow = TableDatiDoc.AddRow
            ' The filler row has only side borders, so the column lines run through it with no
            ' horizontal line.
            Dim Cella_DatiFooter_P_I_B_F As Siberix.Report.Table.ICell = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(45)
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Borders.Left = New Border(Graphics.Pens.Black)
            Dim GroupRiga_DatiFooter_P_I_B_F As Siberix.Report.IGroup = Cella_DatiFooter_P_I_B_F.AddGroup
            ' The stretcher in the first cell lets this row grow into free space on the page, and
            ' Clearance 180 sets how much space it leaves free.
            Dim Stretcher_DatiFooter_P_I_B_F As Siberix.Report.IStretcher = GroupRiga_DatiFooter_P_I_B_F.AddStretcher
            Stretcher_DatiFooter_P_I_B_F.Clearance = 180

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(4)

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(16)

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(14)

            If StampaColonnaSconti Then
                Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
                Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
                Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(LarghezzaColSconti)
            End If

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(10)
            If Not StampaColonnaSconti Then
                Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(10 + LarghezzaColSconti)
            End If
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(5)
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)

            ' VAT-code rows go between the filler row and the closing row.
            PDF_Body_DatiDoc_Footer(DBData, TableDatiDoc, ListaImponibili)

            ' The closing row puts a bottom border on every column, which closes the grid under
            ' the last row.
            Row_DatiFooter_P_I_B_F = TableDatiDoc.AddRow
            ' The closing row repeats the widths of every other row, each cell with a bottom
            ' border.
            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(45)
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Borders.Left = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Alignment.Vertical = Alignment.Bottom
            Dim Testo_DatiFooter_P_I_B_F As Siberix.Report.Text.IText = Cella_DatiFooter_P_I_B_F.AddText
            Testo_DatiFooter_P_I_B_F.Alignment.Horizontal = Alignment.Left
            ' Three spaces give the closing row one line of text height.
            Testo_DatiFooter_P_I_B_F.AddContent("   ")

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(4)

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(16)

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Borders.Bottom = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(14)

            If StampaColonnaSconti Then
                Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
                Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
                Cella_DatiFooter_P_I_B_F.Borders.Bottom = New Border(Graphics.Pens.Black)
                Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(LarghezzaColSconti)
            End If

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(10)
            If Not StampaColonnaSconti Then
                Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(10 + LarghezzaColSconti)
            End If
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Borders.Bottom = New Border(Graphics.Pens.Black)

            Cella_DatiFooter_P_I_B_F = Row_DatiFooter_P_I_B_F.AddCell
            Cella_DatiFooter_P_I_B_F.Width = New RelativeWidth(5)
            Cella_DatiFooter_P_I_B_F.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiFooter_P_I_B_F.Borders.Bottom = New Border(Graphics.Pens.Black)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Column header of the line table, repeated on each page. The discount header exists only when
    ''' StampaColonnaSconti is set; otherwise the total header widens by LarghezzaColSconti.
    ''' </summary>
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            ' Two bold sizes are used: 6 points for the narrow unit and discount columns and 7
            ' points for the rest, so the short titles fit the narrow cells.
            Dim StyleTitoliVerySmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 6, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleTitoliVerySmall2 As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 7, Graphics.FontStyle.Bold), graphics.brushes.black)
            ' Every title cell gets a white background.
            Dim BrushBianca As New Graphics.SolidColorBrush(New Graphics.Color(System.Drawing.Color.White))
            'DICHIARO UNA REPEAT HEADER TABELLA
            Dim HeaderTableRigheDoc As Siberix.Report.Table.IHeader = TablePrincipale.Header
            HeaderTableRigheDoc.Repeat = True
            'DICHIARO UNA HEADER TABELLA
            Dim CellaHeaderTable As Siberix.Report.Table.ICell = HeaderTableRigheDoc.AddCell
            ' The titles sit in a nested table inside a single header cell. They use the same
            ' widths as the body rows, so the column lines continue from the header into the rows.
            Dim TableHeaderDatiPrincipali As Siberix.Report.Table.ITable = CellaHeaderTable.AddTable
            TableHeaderDatiPrincipali.Spacings.All = 0
            Dim RowTableHeaderDettagli As Siberix.Report.Table.IRow = TableHeaderDatiPrincipali.AddRow
            'RIGA ARTICOLO
            Dim CellaHeaderRowTableHeaderDettagli As Siberix.Report.Table.ICell = RowTableHeaderDettagli.AddCell
            CellaHeaderRowTableHeaderDettagli.Background.Brush = BrushBianca
            CellaHeaderRowTableHeaderDettagli.Width = New RelativeWidth(45)
            CellaHeaderRowTableHeaderDettagli.Borders.Right = New Border(graphics.pens.black)
            CellaHeaderRowTableHeaderDettagli.Borders.Left = New Border(graphics.pens.black)
            CellaHeaderRowTableHeaderDettagli.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaHeaderRowTableHeaderDettagli.Paddings.Vertical = 3
            CellaHeaderRowTableHeaderDettagli.Paddings.Horizontal = 3
            ' Titles align to the bottom of their cells, so all titles share the same bottom edge
            ' above the grid.
            CellaHeaderRowTableHeaderDettagli.Alignment.Vertical = Alignment.Bottom
            Dim TestoCellaHeaderRowTableHeaderDettagli As Siberix.Report.Text.IText = CellaHeaderRowTableHeaderDettagli.AddText
            TestoCellaHeaderRowTableHeaderDettagli.Alignment.Horizontal = Alignment.Center
            TestoCellaHeaderRowTableHeaderDettagli.Style = StyleTitoliVerySmall2
            If Language.ContainsKey("gumm_articolo") Then
                TestoCellaHeaderRowTableHeaderDettagli.AddContent(Language("gumm_articolo").ToUpper)
            Else
                TestoCellaHeaderRowTableHeaderDettagli.AddContent("gumm_articolo")
            End If

            'RIGA UM
            CellaHeaderRowTableHeaderDettagli = RowTableHeaderDettagli.AddCell
            CellaHeaderRowTableHeaderDettagli.Background.Brush = BrushBianca
            CellaHeaderRowTableHeaderDettagli.Borders.Right = New Border(graphics.pens.black)
            CellaHeaderRowTableHeaderDettagli.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaHeaderRowTableHeaderDettagli.Width = New RelativeWidth(4)
            CellaHeaderRowTableHeaderDettagli.Paddings.Vertical = 3
            CellaHeaderRowTableHeaderDettagli.Paddings.Horizontal = 3
            CellaHeaderRowTableHeaderDettagli.Alignment.Vertical = Alignment.Bottom
            TestoCellaHeaderRowTableHeaderDettagli = CellaHeaderRowTableHeaderDettagli.AddText
            TestoCellaHeaderRowTableHeaderDettagli.Alignment.Horizontal = Alignment.Center
            TestoCellaHeaderRowTableHeaderDettagli.Style = StyleTitoliVerySmall
            If Language.ContainsKey("gumm_um") Then
                TestoCellaHeaderRowTableHeaderDettagli.AddContent(Language("gumm_um").ToUpper)
            Else
                TestoCellaHeaderRowTableHeaderDettagli.AddContent("gumm_um")
            End If

            'RIGA QTA
            CellaHeaderRowTableHeaderDettagli = RowTableHeaderDettagli.AddCell
            CellaHeaderRowTableHeaderDettagli.Background.Brush = BrushBianca
            CellaHeaderRowTableHeaderDettagli.Borders.Right = New Border(graphics.pens.black)
            CellaHeaderRowTableHeaderDettagli.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaHeaderRowTableHeaderDettagli.Width = New RelativeWidth(16)
            CellaHeaderRowTableHeaderDettagli.Paddings.Vertical = 3
            CellaHeaderRowTableHeaderDettagli.Paddings.Horizontal = 3
            CellaHeaderRowTableHeaderDettagli.Alignment.Vertical = Alignment.Bottom
            TestoCellaHeaderRowTableHeaderDettagli = CellaHeaderRowTableHeaderDettagli.AddText
            TestoCellaHeaderRowTableHeaderDettagli.Alignment.Horizontal = Alignment.Center
            TestoCellaHeaderRowTableHeaderDettagli.Style = StyleTitoliVerySmall2
            If Language.ContainsKey("gumm_qta") Then
                TestoCellaHeaderRowTableHeaderDettagli.AddContent(Language("gumm_qta").ToUpper)
            Else
                TestoCellaHeaderRowTableHeaderDettagli.AddContent("gumm_qta")
            End If

            'RIGA PREZZO
            CellaHeaderRowTableHeaderDettagli = RowTableHeaderDettagli.AddCell
            CellaHeaderRowTableHeaderDettagli.Background.Brush = BrushBianca
            CellaHeaderRowTableHeaderDettagli.Borders.Right = New Border(graphics.pens.black)
            CellaHeaderRowTableHeaderDettagli.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaHeaderRowTableHeaderDettagli.Width = New RelativeWidth(14)
            CellaHeaderRowTableHeaderDettagli.Paddings.Vertical = 3
            CellaHeaderRowTableHeaderDettagli.Paddings.Horizontal = 3
            CellaHeaderRowTableHeaderDettagli.Alignment.Vertical = Alignment.Bottom
            TestoCellaHeaderRowTableHeaderDettagli = CellaHeaderRowTableHeaderDettagli.AddText
            TestoCellaHeaderRowTableHeaderDettagli.Alignment.Horizontal = Alignment.Center
            TestoCellaHeaderRowTableHeaderDettagli.Style = StyleTitoliVerySmall2
            If Language.ContainsKey("gumm_prezzo") Then
                TestoCellaHeaderRowTableHeaderDettagli.AddContent(Language("gumm_prezzo").ToUpper)
            Else
                TestoCellaHeaderRowTableHeaderDettagli.AddContent("gumm_prezzo")
            End If

            'RIGA SCONTO
            If StampaColonnaSconti Then
                CellaHeaderRowTableHeaderDettagli = RowTableHeaderDettagli.AddCell
                CellaHeaderRowTableHeaderDettagli.Background.Brush = BrushBianca
                CellaHeaderRowTableHeaderDettagli.Borders.Right = New Border(graphics.pens.black)
                CellaHeaderRowTableHeaderDettagli.Borders.Bottom = New Border(Graphics.Pens.Black)
                CellaHeaderRowTableHeaderDettagli.Width = New RelativeWidth(LarghezzaColSconti)
                CellaHeaderRowTableHeaderDettagli.Paddings.Vertical = 3
                CellaHeaderRowTableHeaderDettagli.Paddings.Horizontal = 3
                CellaHeaderRowTableHeaderDettagli.Alignment.Vertical = Alignment.Bottom
                TestoCellaHeaderRowTableHeaderDettagli = CellaHeaderRowTableHeaderDettagli.AddText
                TestoCellaHeaderRowTableHeaderDettagli.Alignment.Horizontal = Alignment.Center
                TestoCellaHeaderRowTableHeaderDettagli.Style = StyleTitoliVerySmall
                If Language.ContainsKey("gumm_sconti") Then
                    TestoCellaHeaderRowTableHeaderDettagli.AddContent(Language("gumm_sconti").ToUpper)
                Else
                    TestoCellaHeaderRowTableHeaderDettagli.AddContent("gumm_sconti")
                End If
            End If

            'RIGA TOTALE
            CellaHeaderRowTableHeaderDettagli = RowTableHeaderDettagli.AddCell
            CellaHeaderRowTableHeaderDettagli.Background.Brush = BrushBianca
            CellaHeaderRowTableHeaderDettagli.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaHeaderRowTableHeaderDettagli.Borders.Right = New Border(graphics.pens.black)
            CellaHeaderRowTableHeaderDettagli.Width = New RelativeWidth(10)
            If Not StampaColonnaSconti Then
                CellaHeaderRowTableHeaderDettagli.Width = New RelativeWidth(10 + LarghezzaColSconti)
            End If
            CellaHeaderRowTableHeaderDettagli.Paddings.Vertical = 3
            CellaHeaderRowTableHeaderDettagli.Paddings.Horizontal = 3
            CellaHeaderRowTableHeaderDettagli.Alignment.Vertical = Alignment.Bottom
            TestoCellaHeaderRowTableHeaderDettagli = CellaHeaderRowTableHeaderDettagli.AddText
            TestoCellaHeaderRowTableHeaderDettagli.Alignment.Horizontal = Alignment.Center
            TestoCellaHeaderRowTableHeaderDettagli.Style = StyleTitoliVerySmall2
            If Language.ContainsKey("gumm_importonetto") Then
                TestoCellaHeaderRowTableHeaderDettagli.AddContent(Language("gumm_importonetto").ToUpper)
            Else
                TestoCellaHeaderRowTableHeaderDettagli.AddContent("gumm_importonetto")
            End If

            'RIGA IVA
            CellaHeaderRowTableHeaderDettagli = RowTableHeaderDettagli.AddCell
            CellaHeaderRowTableHeaderDettagli.Background.Brush = BrushBianca
            CellaHeaderRowTableHeaderDettagli.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellaHeaderRowTableHeaderDettagli.Borders.Right = New Border(graphics.pens.black)
            CellaHeaderRowTableHeaderDettagli.Width = New RelativeWidth(5)
            CellaHeaderRowTableHeaderDettagli.Paddings.Vertical = 3
            CellaHeaderRowTableHeaderDettagli.Paddings.Horizontal = 3
            CellaHeaderRowTableHeaderDettagli.Alignment.Vertical = Alignment.Bottom
            TestoCellaHeaderRowTableHeaderDettagli = CellaHeaderRowTableHeaderDettagli.AddText
            TestoCellaHeaderRowTableHeaderDettagli.Alignment.Horizontal = Alignment.Center
            TestoCellaHeaderRowTableHeaderDettagli.Style = StyleTitoliVerySmall2
            If Language.ContainsKey("gumm_iva") Then
                TestoCellaHeaderRowTableHeaderDettagli.AddContent(Language("gumm_iva").ToUpper)
            Else
                TestoCellaHeaderRowTableHeaderDettagli.AddContent("gumm_iva")
            End If
            'DEFINISCO la testa della tabella
            HeaderTableRigheDoc.Repeat = True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the invoice lines with all their secondary rows. Any exception stops the remaining
    ''' rows, and what was already added stays in the table.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByRef ElencoImponibili As Hashtable, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        Try
            ' Local helpers created with the same Login: products for descriptions and price
            ' rules, quality control for picks and lots, and DDT rows for the lot lookups.
            Dim FP As New PWKernel.FunzioniProdotti(Login)
            Dim FCQ As New PWKernel.FunzioniControlloQualita(Login)
            Dim FDDTV As New PWKernel.FunzioniDDTVendita(Login)
            ' The italic 9-point style is used for unit, quantity, price, discounts, totals and
            ' VAT. The plain 9-point style is used for descriptions and notes, and the 7-point
            ' style for lot rows.
            Dim StyleCorpoSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 9, Graphics.FontStyle.Italic), graphics.brushes.black)
            Dim StyleCorpoSmall2 As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 9), graphics.brushes.black)
            Dim StyleFooterSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 7), graphics.brushes.black)

            'Aggiunto Stile per riportare le righe sotto gli articoli proforma
            Dim StyleCorpoStandard As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 10), Graphics.Brushes.Black)
            Dim StyleCorpoBoldItalic As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 10, Graphics.FontStyle.Italic), Graphics.Brushes.Black)
            ' Bold is set after construction, so the article code prints in bold italic.
            StyleCorpoBoldItalic.Font.Bold = True

            Dim RowTemp_DatiDoc_RigheDoc As Siberix.Report.Table.IRow
            Dim CellRowTemp_DatiDoc_RigheDoc As Siberix.Report.Table.ICell
            Dim TestoRowTemp_DatiDoc_RigheDoc As Siberix.Report.Text.IText

            Dim strTesto As String
            strTesto = ""

            'Riceve dati in testata tipo DDT.
            If (TestataFattura.NumeroDDTRiferimento & "").Trim <> "" Then

                ' Printed first, before the header notes and the lines, and only when
                ' NumeroDDTRiferimento is not blank.
                RowTemp_DatiDoc_RigheDoc = Table.AddRow
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall

                If Language.ContainsKey("gumm_riferimentiddt") Then
                    strTesto = Language("gumm_riferimentiddt")
                Else
                    strTesto = "gumm_riferimentiddt"
                End If

                ' The text so far reads "<label> <number> " with a trailing space, ready for the
                ' optional date part.
                strTesto = strTesto & " " & (TestataFattura.NumeroDDTRiferimento & "").Trim & " "

                ' The date part is added only for a positive value that Utility.IsDate accepts. It
                ' is then parsed as yyyyMMdd and shown as dd/MM/yyyy.
                If (TestataFattura.DataDDTRiferimento > 0) AndAlso Utility.IsDate((CStr(TestataFattura.DataDDTRiferimento) & "").Trim) Then

                    If Language.ContainsKey("gumm_del") Then
                        strTesto = strTesto & Language("gumm_del")
                    Else
                        strTesto = strTesto & "gumm_del"
                    End If

                    ' Parsed with an invariant DateTimeFormatInfo from the trimmed text of the
                    ' integer.
                    strTesto = strTesto & " " & Date.ParseExact((CStr(TestataFattura.DataDDTRiferimento) & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If

                TestoRowTemp_DatiDoc_RigheDoc.AddContent(strTesto)

                ' The remaining cells are empty and only keep the column grid: 4, 16, 14, the
                ' optional discount, the total and 5.
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                If StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                If Not StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                End If
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
            End If

            'Ricevo le note in testata
            Dim Listanote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, 1, 1)
            ' Listanote is read once and scanned twice: header notes here and end notes after the
            ' lines.
            For Each Ogg As PWKernel.FunzioniCommenti.Nota In Listanote
                ' The FATTURA flag must be exactly the lowercase text "true".
                If (Ogg.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (Ogg.CampiCodice("FATTURA") & "").Trim = "true" Then

                    RowTemp_DatiDoc_RigheDoc = Table.AddRow
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                    CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall2
                    ' The note is added as plain content, while line notes further down use rich
                    ' content.
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(Ogg.Nota)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                    If StampaColonnaSconti Then
                        CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                        CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                    End If

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                    If Not StampaColonnaSconti Then
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                    End If
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                End If
            Next

            ' State carried across the lines. The last DDT key, reference text and reference date
            ' decide when a new heading row is printed.
            Dim CodiceTemporaneo As String = ""
            Dim RigaProdotto As PWKernel.FunzioniProdotti.Prodotto = Nothing
            Dim Riferimento As String = ""
            Dim DataRiferimento As Integer = 0
            Dim ChiaveDDTTemp As String = ""

            ' Lines are processed in the order RecuperaRigheFatturaVendita returns them. Headings
            ' depend on that order, because they print only when a value changes between
            ' consecutive lines.
            Dim Lista As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave)
            For Each Ogg As PWKernel.FunzioniFattureVendita.RigaFattura In Lista
                'gestisco il caso in cui la riga della fattura provenga da una DDT.
                'Verifico se il precedente DDT è uguale a quello della riga in elaborazione, se è diverso stampo i riferimenti al DDT
                If ChiaveDDTTemp <> Ogg.ChiaveDDT.ToString() Then
                    ' For example, lines from DDT 5, 5, 7, 5 print a DDT heading before the first,
                    ' third and fourth line, because only a change from the previous line is
                    ' detected.
                    ChiaveDDTTemp = Ogg.ChiaveDDT.ToString()
                    'verifico che esista un DDT e nel caso recupero i suoi estremi
                    If Int32.Parse(ChiaveDDTTemp) > 0 Then
                        ' A key of zero still updates ChiaveDDTTemp, so a DDT line that follows
                        ' lines without a DDT gets its heading again.
                        PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, ChiaveDDTTemp)
                    End If
                End If

                ' A reference heading is printed when the reference text or its date differs from
                ' the previous line. Both start as empty text and zero, so a first line with no
                ' reference and no date prints none.
                If Ogg.Riferimenti <> Riferimento OrElse Ogg.DataRiferimenti <> DataRiferimento Then
                    ' Reference heading for the group that starts with this line.
                    PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(Table, Ogg)
                End If

                ' Stored after the check above, so each line is compared with the one just
                ' printed.
                Riferimento = Ogg.Riferimenti
                DataRiferimento = Ogg.DataRiferimenti
                ' Reset for every line so that a non-product line never takes the description of
                ' the previous product.
                RigaProdotto = Nothing
                CodiceTemporaneo = ""

                Dim StrQtaProdotto As Decimal = 0
                Select Case Ogg.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        ' The product record is loaded for every Prodotto line. It supplies the
                        ' translated descriptions, the product type that decides price decimals,
                        ' and the drawing edition.
                        RigaProdotto = FP.PrelevaProdotto(DBData, Ogg.Prodotto, True, True)
                        'controllo se vi sono descrizioni in lingua associate al prodotto
                        If Not RigaProdotto.DescrizioniInLingua Is Nothing AndAlso RigaProdotto.DescrizioniInLingua.Count > 0 Then
                            ' The first matching entry wins. When the customer has a language, an
                            ' entry in that language (compared without case) of type DescPred1 or
                            ' Principale matches. When the customer has none, an EN entry for
                            ' nations other than 82, or an IT entry for 82, also matches; these
                            ' are compared with case.
                            For Each DescrizioneProdotto As PWKernel.FunzioniProdotti.DescrizioneProdotto In RigaProdotto.DescrizioniInLingua
                                'Controllo se la riga del documento è stata scritta nella lingua dell'intestatario originale
                                'In tal caso impostiamo come descrizione del prodotto quella tradotta presente nel file
                                'di dotazione del prodotto
                                If DescrizioneProdotto.Lingua.ToLower = Intestatario.Lingua.ToLower AndAlso (DescrizioneProdotto.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.DescPred1 OrElse DescrizioneProdotto.TipoDescrizione = PWKernel.FunzioniProdotti.TipoDesc.Principale) Then
                                    'Prelevo la descrizione della prima riga che ho inserito nella lingua dell'intestatario originale
                                    'come descrizione prodotto al posto di quella di default
                                    CodiceTemporaneo = DescrizioneProdotto.Valore
                                    Exit For
                                End If
                                'Se l'intestatario non ha lingua assegnata cerco la EN per l'estero, la IT per l'Italia
                                If Intestatario.Lingua = "" Then
                                    If Intestatario.Nazione <> 82 Then
                                        If DescrizioneProdotto.Lingua = "EN" Then
                                            CodiceTemporaneo = DescrizioneProdotto.Valore
                                            Exit For
                                        End If
                                    Else
                                        If DescrizioneProdotto.Lingua = "IT" Then
                                            CodiceTemporaneo = DescrizioneProdotto.Valore
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If

                    ' RigaOC lines take the description stored on the line; no product is loaded
                    ' for them.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOC
                        CodiceTemporaneo = Ogg.DescrizioneProdotto

                    ' These three types also use the line's stored description.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDDT, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoVario
                        CodiceTemporaneo = Ogg.DescrizioneProdotto
                End Select

                'Cerco la descrizione del prodotto nella lingua dell'intestatario originale.
                'Se non viene trovata scrivo quella di default.
                If (CodiceTemporaneo & "").Trim = "" Then CodiceTemporaneo = Ogg.DescrizioneProdotto
                ' The article code is put in front of the text: code "A100" with description
                ' "Valve" gives "A100 Valve". For Prodotto and RigaOC lines the code is also
                ' printed alone in the first cell.
                CodiceTemporaneo = Ogg.Prodotto & " " & CodiceTemporaneo

                'nuova riga
                RowTemp_DatiDoc_RigheDoc = Table.AddRow

                '-- DEFINISCO IL COMPORTAMENTO NELLA STAMPA SULLA BASE DEL TIPO DI RIGA
                Select Case Ogg.TipoRiga
                    ' Product and order lines split the 45-wide description column into 15 for the
                    ' code and 30 for the text. DDT, comment and sundry lines use one 45-wide
                    ' cell. Either way the sum must stay 45 so the borders line up with the column
                    ' header.
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOC
                        'Definisco una cella per contenere il codice dell'articolo
                        CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                        ' The code cell has only a left border and the description cell's right
                        ' border closes both, so together they fill the 45-wide column.
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(15)
                        CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                        CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                        TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                        TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                        ' The code stands alone in bold italic, set apart from the plain
                        ' description beside it.
                        TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoBoldItalic
                        TestoRowTemp_DatiDoc_RigheDoc.AddContent(Ogg.Prodotto)

                        'Definisco una cella per contenere il codice e la descrizione dell'articolo
                        CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(30)
                        'gestione raggruppamento
                        CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                        CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                        TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                        TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                        TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall2
                        ' CodiceTemporaneo already starts with the code, so these lines show the
                        ' code twice: alone in the first cell and again in front of the text.
                        TestoRowTemp_DatiDoc_RigheDoc.AddContent(CodiceTemporaneo)
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDDT, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoVario
                        'Definisco una cella per contenere il codice e la descrizione dell'articolo
                        CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                        'gestione raggruppamento
                        CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                        CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                        CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                        TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                        TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                        TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall2
                        ' A single 45-wide cell with both side borders holds the code and the text
                        ' together.
                        TestoRowTemp_DatiDoc_RigheDoc.AddContent(CodiceTemporaneo)
                End Select

                'definisco la cella per la unita di misura di riga
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                ' Unit of measure and quantity are printed only for Prodotto and ProdottoVario
                ' lines. The cells are always added to keep the column layout.
                If Ogg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse Ogg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoVario Then
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Center
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall
                    ' UnitaMisura is printed as stored on the line.
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(Ogg.UnitaMisura)
                End If

                'definisco la cella per la quantità di riga
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                If Ogg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse Ogg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoVario Then
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Right
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall
                    ' The quantity uses NumeroDecimaliQuantita; 3 with two decimals prints 3.00,
                    ' with separators from the current culture.
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(Ogg.Quantita.ToString("N" & NumeroDecimaliQuantita))
                End If

                'definisco la cella per il prezzo di riga
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                ' Comment lines leave the price cell empty but still occupy it.
                If Not Ogg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Right
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall
                    ' The configured NumeroDecimaliValori applies only to lines whose product type
                    ' is not "ST" and which are not ProdottoVario, RigaOC or RigaDDT. Every other
                    ' priced line always shows the price with two decimals.
                    If (RigaProdotto.TipoProdotto <> "ST" AndAlso Ogg.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoVario AndAlso Ogg.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOC) AndAlso Not Ogg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDDT Then
                        ' With NumeroDecimaliValori 4, a price of 1.5 prints as 1.5000 on an
                        ' ordinary product line, but as 1.50 on an ST product or on a
                        ' ProdottoVario, RigaOC or RigaDDT line.
                        TestoRowTemp_DatiDoc_RigheDoc.AddContent(Ogg.Prezzo.ToString("N" & NumeroDecimaliValori))
                    Else
                        TestoRowTemp_DatiDoc_RigheDoc.AddContent(Ogg.Prezzo.ToString("N2"))
                    End If
                End If

                'Colonna Sconto
                If StampaColonnaSconti Then
                    ' The discount cell exists only when the column is shown, and it lists the
                    ' non-zero values among Sconto1 to Sconto3.
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                    CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Right
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall
                    'riporto gli eventuali sconti
                    Dim Stringasconti As String = ""
                    ' Only non-zero discounts are listed, comma-separated, each with
                    ' NumeroDecimaliSconti decimals and a percent sign. With discounts of 10 and 5
                    ' and two decimals this gives "10.00%,5.00%".
                    If Ogg.Sconto1 <> 0 Then Stringasconti = Stringasconti & Ogg.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"

                    ' A comma is added only when the string already holds a value, so a lone
                    ' Sconto2 of 5 gives "5.00%" with no leading comma.
                    If Ogg.Sconto2 <> 0 Then Stringasconti = Stringasconti & If(Stringasconti = "", "", ",") & Ogg.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"

                    If Ogg.Sconto3 <> 0 Then Stringasconti = Stringasconti & If(Stringasconti = "", "", ",") & Ogg.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"

                    ' When all three discounts are zero an empty string is added and the cell
                    ' stays blank.
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(Stringasconti)
                End If

                'definisco la cella per il totale di riga
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                If Not StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                End If
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Right
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall
                ' Comment lines leave the total cell blank.
                If Not Ogg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento Then
                    ' When the causale has InvertiImportoImposta set, every line that is not a
                    ' comment prints a zero total instead of its value. The Omaggio check below is
                    ' then never reached, so a free line under such a causale also shows zero.
                    If ObjCausale.InvertiImportoImposta = True Then
                        ' Rounding zero gives zero, so the cell shows 0 with NumeroDecimaliTotali
                        ' decimals, for example 0.00.
                        TestoRowTemp_DatiDoc_RigheDoc.AddContent(Math.Round(0D, 2).ToString("N" & NumeroDecimaliTotali))
                    Else
                        ' A free line shows the "omaggio" word instead of an amount.
                        If Ogg.Omaggio Then
                            If Language.ContainsKey("omaggio") Then
                                ' Unlike most labels, the "omaggio" text is not upper-cased.
                                TestoRowTemp_DatiDoc_RigheDoc.AddContent(Language("omaggio"))
                            Else
                                TestoRowTemp_DatiDoc_RigheDoc.AddContent("omaggio")
                            End If
                        Else
                            ' VaTot is first rounded to two places and only then formatted with
                            ' NumeroDecimaliTotali. Math.Round without a mode rounds half to even,
                            ' so 2.345 prints as 2.34 and 2.355 as 2.36.
                            TestoRowTemp_DatiDoc_RigheDoc.AddContent(Math.Round(Ogg.VaTot, 2).ToString("N" & NumeroDecimaliTotali))
                        End If
                    End If
                End If

                'definisco la cella per l'IVA di riga
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                ' The VAT cell is the last, 5-wide column of the row.
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Right
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall
                Dim strIva As String = ""
                ' The VAT column shows the ESENZIONE value of the an_assogiva code when there is
                ' one, otherwise the raw code. A line with no code leaves the cell blank.
                If (Ogg.CodiceIva & "").Trim <> "" Then strIva = CStr(Utility.GetCodeValue(DBData, "an_assogiva", Ogg.CodiceIva, "CODICE", "ESENZIONE", True))

                ' When the lookup returns blank, the raw CodiceIva is printed instead. A blank
                ' code with a blank lookup leaves the cell empty.
                If (strIva & "").ToString.Trim <> "" Then
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(strIva)
                Else
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(Ogg.CodiceIva)
                End If

                ' Only Prodotto lines are checked for components.
                If Ogg.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    'Verifico se il prodotto è composto da un prodotto da esplodere
                    PDF_Body_DatiDoc_RigheDoc_Dati_EsplodiDistinta(DBData, Table, Ogg)
                End If

                'CONTROLLO GESTIONE DISEGNO
                If (RigaProdotto.EdizioneTavola & "").Trim <> "" Then
                    ' The drawing row follows the line and its component rows whenever the product
                    ' record has a non-blank EdizioneTavola.
                    strTesto = ""
                    RowTemp_DatiDoc_RigheDoc = Table.AddRow
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(15)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Left = 3
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Right = 3
                    CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent("")

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(30)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Left = 3
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Right = 3
                    CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall
                    If Language.ContainsKey("gumm_disegno") Then
                        TestoRowTemp_DatiDoc_RigheDoc.AddContent(Language("gumm_disegno"))
                    Else
                        TestoRowTemp_DatiDoc_RigheDoc.AddContent("gumm_disegno")
                    End If

                    ' The label and ": <edition>" are two AddContent calls on the same text, so
                    ' they print as one run, such as "<label>: <edition>".
                    strTesto = strTesto & ": " & RigaProdotto.EdizioneTavola
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(strTesto)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                    If StampaColonnaSconti Then
                        CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                        CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                    End If

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                    If Not StampaColonnaSconti Then
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                    End If
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                End If

                ' Lot rows are printed only for lines linked to a DDT row. The picks are read for
                ' that DDT row's key and warehouse.
                If Ogg.ChiaveRigaDDT > 0 Then
                    ' The DDT row is read without its notes; only its key and warehouse are used
                    ' below.
                    Dim RDDT As PWKernel.FunzioniDDTVendita.RigaDDT = FDDTV.RecuperaRigaDDTVendita(DBData, Ogg.ChiaveRigaDDT, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                    ' A DDT row that cannot be read throws. The catch at the end of this method
                    ' then ends the whole table body here, so later lines, end notes, down
                    ' payments and the exemption note are not printed.
                    If RDDT.Chiave <= 0 Then
                        ' The DDT row key is appended so the log names the row that could not be
                        ' read.
                        Throw New Exception("er_RecuperaRigaDDTVendita_" & Ogg.ChiaveRigaDDT)
                    End If

                    ' Each pick points to a lot header, so one DDT row can print several lot rows,
                    ' one per pick, in the order they are returned.
                    Dim Prelievi As ArrayList = FCQ.RecuperaPrelievi(DBData, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDDTVendita, RDDT.Chiave, RDDT.Magazzino, 0)
                    Dim DatoLotto As PWKernel.FunzioniControlloQualita.TestataLotto
                    DatoLotto = Nothing

                    ' With no picks, no lot rows are added for this line.
                    If Prelievi.Count > 0 Then
                        strTesto = ""
                        For Each row As PWKernel.FunzioniControlloQualita.Prelievo In Prelievi
                            'Recupero il LOTTO
                            DatoLotto = FCQ.RecuperaTestataLotto(DBData, row.ChiaveTestataLotto)
                            ' The same happens for a lot that cannot be read: one unresolved lot
                            ' stops everything after it in the line table.
                            If DatoLotto.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataLotto_" & row.ChiaveLottoPrelievo)
                            End If

                            'Inserisco nuova riga 
                            RowTemp_DatiDoc_RigheDoc = Table.AddRow
                            CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                            CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                            CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(15)
                            TestoRowTemp_DatiDoc_RigheDoc.AddContent("")

                            CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                            CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(30)
                            CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                            CellRowTemp_DatiDoc_RigheDoc.Paddings.Left = 3
                            CellRowTemp_DatiDoc_RigheDoc.Paddings.Right = 3
                            CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                            TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                            TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                            ' The lot text uses the 7-point style in the 30-wide cell.
                            TestoRowTemp_DatiDoc_RigheDoc.Style = StyleFooterSmall
                            If Language.ContainsKey("gumm_numlotto") Then
                                strTesto = Language("gumm_numlotto")
                            Else
                                ' The fallback labels here are the fixed words "lotto" and "data
                                ' lotto", not the key names used elsewhere.
                                strTesto = "lotto"
                            End If
                            ' The row reads "<lot label>: <external lot>   <date label>: <lot
                            ' date>". The lot date is printed as stored, without reformatting.
                            strTesto = strTesto & ": " & DatoLotto.LottoEsterno
                            strTesto = strTesto & "   "
                            If Language.ContainsKey("gumm_datalotto") Then
                                strTesto = strTesto & Language("gumm_datalotto")
                            Else
                                strTesto = strTesto & "data lotto"
                            End If
                            strTesto = strTesto & ": " & DatoLotto.DataLotto
                            TestoRowTemp_DatiDoc_RigheDoc.AddContent(strTesto)

                            CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                            CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                            CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

                            CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                            CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                            CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                            CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                            CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                            CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                            If StampaColonnaSconti Then
                                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                            End If

                            CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                            CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                            If Not StampaColonnaSconti Then
                                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                            End If
                            CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)

                            CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                            CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
                            CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                        Next
                    End If
                End If

                ' Every invoice line is closed by its detail notes and then a blank spacer row, in
                ' this order.
                PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(Table, Ogg)
                ' The spacer row is added after every invoice line, comment lines included.
                PDF_Body_DatiDoc_RigheDoc_Dati_RigaSpazio(Table)

            Next

            'Riporto note a fine articoli
            For Each Oggi As PWKernel.FunzioniCommenti.Nota In Listanote
                ' End notes reuse the list read before the lines. Only POSIZIONE "FONDO" with
                ' FATTURA exactly "true" is printed, after all lines.
                If (Oggi.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (Oggi.CampiCodice("FATTURA") & "").Trim = "true" Then

                    ' End-note rows use the same single 45-wide text cell and empty grid cells as
                    ' the header notes.
                    RowTemp_DatiDoc_RigheDoc = Table.AddRow
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                    CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall2
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(Oggi.Nota)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                    If StampaColonnaSconti Then
                        CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                        CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                    End If

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                    If Not StampaColonnaSconti Then
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                    End If

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
                End If
            Next

            'Inserisco pagamenti acconto
            Dim Query As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave

            'Creazione Tabella
            Dim Dt As New DataTable
            'Creazione Command
            Using Cmd As New Odbc.OdbcCommand(Query, DBData)
                'Creazione Adapter
                Using Adp As New Odbc.OdbcDataAdapter(Cmd)
                    'Compilazione Tabella
                    Adp.Fill(Dt)
                End Using
            End Using

            ' Each down payment gets one row. DATA must be a yyyyMMdd value and VALORE must parse
            ' as a number, otherwise ParseExact or Decimal.Parse throws and the rest of the table
            ' stops. The sentence is fixed Italian text and does not follow Language. The "N"
            ' format uses the current culture's default decimals, not NumeroDecimaliTotali.
            For Each RowAcconto In Dt.Rows

                'Inserisco riga acconto
                RowTemp_DatiDoc_RigheDoc = Table.AddRow
                ' For example, VALORE 150 on a culture with two default decimals gives "Già pagato
                ' con acconto in data <dd/MM/yyyy>  150.00".
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall2
                TestoRowTemp_DatiDoc_RigheDoc.AddContent("Già pagato con acconto in data " & Date.ParseExact(RowAcconto("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(RowAcconto("VALORE")).ToString("N"))

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)


                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                If StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                If Not StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
            Next


            Dim DichiarazioneEsenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione = Nothing
            ' A separate local FunzioniElementi instance is used for the declaration, not the
            ' class field.
            Dim FEl As New PWKernel.FunzioniElementi(Login)
            ' Only a positive EsenzioneIva loads a declaration; the -1 case does nothing here.
            If (TestataFattura.EsenzioneIva > 0) Then
                DichiarazioneEsenzione = FEl.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf (TestataFattura.EsenzioneIva = -1) Then
            End If

            ' The declaration note is printed only when a declaration with a positive code was
            ' loaded.
            If DichiarazioneEsenzione.Codice > 0 Then


                ' The declaration note is the last content row, after the end notes and the down
                ' payments.
                RowTemp_DatiDoc_RigheDoc = Table.AddRow
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleCorpoSmall2
                ' The declaration's Nota text is printed as plain content in the 45-wide column.
                TestoRowTemp_DatiDoc_RigheDoc.AddContent(DichiarazioneEsenzione.Nota)

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                If StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                If Not StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                End If
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
            End If


        Catch pEx As Exception
            ' Logged under the current user. Rows already added stay, and PDF_Body_Dati_RigheDoc
            ' still adds the filler, VAT and closing rows after this returns.
            Utility.LogRecord(pEx, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Reference heading for a group of lines: the reference text and, when DataRiferimenti is a
    ''' valid date, the "del" label and the date as dd/MM/yyyy. With empty reference text the row is
    ''' still printed, with empty text.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim StyleTitoliNeri As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Italic), graphics.brushes.black)
            ' Bold is set after construction, giving an 8-point bold italic heading style.
            StyleTitoliNeri.Font.Bold = True
            'nuova riga
            Dim Row_DatiDoc_RigheDoc As Siberix.Report.Table.IRow = Table.AddRow
            'definisco la cella per il codice del prodotto
            Dim Cella_DatiDoc_RigheDoc As Siberix.Report.Table.ICell = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
            Cella_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            ' A top padding of 8 separates a new reference group from the lines above it.
            Cella_DatiDoc_RigheDoc.Paddings.Top = 8
            Cella_DatiDoc_RigheDoc.Paddings.Bottom = 3

            Cella_DatiDoc_RigheDoc.Paddings.Horizontal = 3
            Cella_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
            Dim Testo_DatiDoc_RigheDoc As Siberix.Report.Text.IText = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri

            Dim stringa As String = ""
            ' The date is checked only when there is reference text. A date alone never prints,
            ' and the row then shows empty text.
            If (RigaFattura.Riferimenti & "").Trim <> "" Then
                stringa = stringa & RigaFattura.Riferimenti
                stringa = stringa & " "
                ' IsDate receives the integer DataRiferimenti. When it is rejected, the "del
                ' <date>" part is left out and the trailing space stays.
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    If Language.ContainsKey("gumm_del") Then
                        stringa = stringa & Language("gumm_del")
                    Else
                        stringa = stringa & "gumm_del"
                    End If

                    ' Here + joins the strings the same way & does, because every operand is a
                    ' String.
                    stringa = stringa + " " + Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If
            Testo_DatiDoc_RigheDoc.AddContent(stringa)

            'definisco la cella per la unita di misura di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(4)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            ' The remaining cells each hold a single space in the heading style.
            Testo_DatiDoc_RigheDoc.AddContent(" ")

            'definisco la cella per la quantità di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(16)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

            'definisco la cella per il prezzo di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(14)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

            'definisco la cella per gli sconti di riga
            If StampaColonnaSconti Then
                Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
                Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
                Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
                Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
                Testo_DatiDoc_RigheDoc.AddContent(" ")
            End If

            'definisco la cella per il totale di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
            If Not StampaColonnaSconti Then
                Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
            End If
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

            'definisco la cella per l'IVA di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Heading for the lines of one DDT: label, DDT number, "del" label and date. An unknown key
    ''' throws before any row is added. The fallback labels here are fixed words, not key names.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ChiaveDDT As Integer)
        Try
            ' A new DDT helper is created on each call, once per DDT heading.
            Dim FDDTV As New PWKernel.FunzioniDDTVendita(Login)
            Dim TestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita
            TestataDDT = Nothing
            TestataDDT = FDDTV.RecuperaTestataDDTVendita(DBData, ChiaveDDT)

            ' Checked before any cell is built, so an unknown DDT adds no row. The exception is
            ' logged here and the caller goes on with the line itself.
            If TestataDDT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita")
            End If

            Dim StyleTitoliNeri As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Italic), graphics.brushes.black)
            StyleTitoliNeri.Font.Bold = True
            'nuova riga
            Dim Row_DatiDoc_RigheDoc As Siberix.Report.Table.IRow = Table.AddRow
            'definisco la cella per il codice del prodotto
            Dim Cella_DatiDoc_RigheDoc As Siberix.Report.Table.ICell = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
            Cella_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            ' The same top padding of 8 as the reference heading separates DDT groups from the
            ' lines above.
            Cella_DatiDoc_RigheDoc.Paddings.Top = 8
            Cella_DatiDoc_RigheDoc.Paddings.Bottom = 3

            Cella_DatiDoc_RigheDoc.Paddings.Horizontal = 3
            Cella_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
            Dim Testo_DatiDoc_RigheDoc As Siberix.Report.Text.IText = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri

            Dim stringa As String = ""
            If Language.ContainsKey("gumm_riferimentiddt") Then
                stringa = Language("gumm_riferimentiddt")
            Else
                stringa = "Nostra DDT"
            End If
            ' With the extra " " added next, the text reads "<label>:  <number> <del> <date>",
            ' with two spaces after the colon.
            stringa = stringa & ": "

            stringa = stringa & " " & TestataDDT.NumeroDDT & " "

            If Language.ContainsKey("gumm_del") Then
                stringa = stringa & Language("gumm_del")
            Else
                stringa = stringa & "Del"
            End If

            ' DataDDT must be a valid yyyyMMdd value, or ParseExact throws.
            stringa = stringa & " " & Date.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")


            ' If DataDDT fails to parse, the row and its first cell already exist with empty text,
            ' and no other cells are added.
            Testo_DatiDoc_RigheDoc.AddContent(stringa)

            'definisco la cella per la unita di misura di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(4)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

            'definisco la cella per la quantità di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(16)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

            'definisco la cella per il prezzo di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(14)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

            'definisco la cella per gli sconti di riga
            If StampaColonnaSconti Then
                Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
                Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
                Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
                Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
                Testo_DatiDoc_RigheDoc.AddContent(" ")
            End If

            'definisco la cella per il totale di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
            If Not StampaColonnaSconti Then
                Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
            End If
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

            'definisco la cella per l'IVA di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Testo_DatiDoc_RigheDoc = Cella_DatiDoc_RigheDoc.AddText
            Testo_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
            Testo_DatiDoc_RigheDoc.Style = StyleTitoliNeri
            Testo_DatiDoc_RigheDoc.AddContent(" ")

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Blank row that keeps the column borders running between invoice lines.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaSpazio(ByRef Table As Siberix.Report.Table.ITable)
        Try

            'nuova riga
            Dim Row_DatiDoc_RigheDoc As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cella_DatiDoc_RigheDoc As Siberix.Report.Table.ICell

            'definisco la cella per il codice del prodotto
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            ' Widths and borders match every other body row, so the vertical lines run unbroken
            ' through the spacer.
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
            Cella_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Paddings.Horizontal = 3
            Cella_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
            Dim Testo_DatiDoc_RigheDoc As Siberix.Report.Text.IText = Cella_DatiDoc_RigheDoc.AddText
            ' A single space gives the row the height of one text line.
            Testo_DatiDoc_RigheDoc.AddRichContent(" ")

            'definisco la cella per la unita di misura di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

            'definisco la cella per la quantità di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

            'definisco la cella per il prezzo di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(14)
            ' The discount cell is added only when the column is shown, as in every body row.
            If StampaColonnaSconti Then
                Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
                Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
                Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
            End If
            'definisco la cella per il totale di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
            If Not StampaColonnaSconti Then
                Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
            End If

            'definisco la cella per l'IVA di riga
            Cella_DatiDoc_RigheDoc = Row_DatiDoc_RigheDoc.AddCell
            Cella_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
            Cella_DatiDoc_RigheDoc.Paddings.Vertical = 3
            Cella_DatiDoc_RigheDoc.Width = New RelativeWidth(5)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a line's notes marked for the invoice, indented by 8 in small italic. Notes are added
    ''' as rich content.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim StyleRifSmall2 As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 7, Graphics.FontStyle.Italic), graphics.brushes.black)

            Dim RowTemp_DatiDoc_RigheDoc As Siberix.Report.Table.IRow
            Dim CellRowTemp_DatiDoc_RigheDoc As Siberix.Report.Table.ICell
            Dim TestoRowTemp_DatiDoc_RigheDoc As Siberix.Report.Text.IText


            ' All three are reset here; each note row below assigns them again before use.
            RowTemp_DatiDoc_RigheDoc = Nothing
            CellRowTemp_DatiDoc_RigheDoc = Nothing
            TestoRowTemp_DatiDoc_RigheDoc = Nothing

            'Riporto le note della riga articolo marcate su fattura, escluse le note Luogo Utilizzo.


            For Each row As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' RIPORTASUFATTURA is compared without regard to case. Prefixing "0" turns an
                ' empty TIPONOTA into "0". The comparison with the enum value is numeric, so "03"
                ' equals 3. Notes of type LuogoUtilizzo are left out even when marked for the
                ' invoice.
                If (row.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & row.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.LuogoUtilizzo Then
                    'nuova riga
                    RowTemp_DatiDoc_RigheDoc = Table.AddRow
                    ' Each selected note gets its own row, in ListaNote order.
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Right = 3
                    ' A left padding of 8 instead of 3 indents the note under the line's
                    ' description.
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Left = 8
                    CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                    TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                    TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                    TestoRowTemp_DatiDoc_RigheDoc.Style = StyleRifSmall2
                    ' AddRichContent is used for the note text, while header and end notes use
                    ' AddContent.
                    TestoRowTemp_DatiDoc_RigheDoc.AddRichContent(row.Nota)


                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                    If StampaColonnaSconti Then
                        CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                        CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                        CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                    End If

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                    If Not StampaColonnaSconti Then
                        CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                    End If

                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)

                End If
            Next

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the components returned by RecuperaFigli for the line's product, date and customer.
    ''' The "compostoda" heading is printed only when there is at least one component.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        Try
            Dim StyleRifSmall2 As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 7, Graphics.FontStyle.Italic), graphics.brushes.black)

            Dim RowTemp_DatiDoc_RigheDoc As Siberix.Report.Table.IRow
            Dim CellRowTemp_DatiDoc_RigheDoc As Siberix.Report.Table.ICell
            Dim TestoRowTemp_DatiDoc_RigheDoc As Siberix.Report.Text.IText
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto

            RowTemp_DatiDoc_RigheDoc = Nothing
            CellRowTemp_DatiDoc_RigheDoc = Nothing
            TestoRowTemp_DatiDoc_RigheDoc = Nothing

            ' FDB provides the component list through RecuperaFigli.
            Dim FDB As New PWKernel.FunzioniDistintaBase(Login)

            Dim Ritorno As ArrayList
            Dim FP As New PWKernel.FunzioniProdotti(Login)
            ' The arguments are the line's product, the line's DataFattura and its customer code,
            ' followed by 1.
            Ritorno = FDB.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1)
            ' The heading row is added only when at least one component is returned; an empty list
            ' adds nothing.
            If Ritorno.Count > 0 Then
                RowTemp_DatiDoc_RigheDoc = Table.AddRow
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Right = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Left = 8
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleRifSmall2
                If Language.ContainsKey("compostoda") Then
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent(Language("compostoda"))
                Else
                    TestoRowTemp_DatiDoc_RigheDoc.AddContent("compostoda")
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                If StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                If Not StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
            End If

            ' One row per component, in the order RecuperaFigli returns them.
            For Each DBoggL As PWKernel.FunzioniDistintaBase.DistintaBase In Ritorno
                Dim StrCodice As String = ""
                ' Each component is loaded for its description and unit of measure.
                Prodotto = FP.PrelevaProdotto(DBData, DBoggL.Codice, True, True)
                ' Only the component's plain Descrizione is used; translated descriptions are not
                ' looked up as they are for the main lines.
                StrCodice = Prodotto.Descrizione
                RowTemp_DatiDoc_RigheDoc = Table.AddRow
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(45)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Left = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Right = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Left = 8
                CellRowTemp_DatiDoc_RigheDoc.Alignment.Vertical = Alignment.Bottom
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Left
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleRifSmall2
                ' The text reads "<component code> - <description>", indented by 8 like the notes.
                TestoRowTemp_DatiDoc_RigheDoc.AddContent(DBoggL.Codice.ToString & " - " & StrCodice)

                'Colonna unita di misura
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(4)
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                ' The unit is right-aligned here, while the main lines centre it.
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Right
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleRifSmall2
                TestoRowTemp_DatiDoc_RigheDoc.AddContent(Prodotto.UnitaMisura)

                'Colonna da rapportare alla quantità coefficiente * quantità
                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Horizontal = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(16)
                TestoRowTemp_DatiDoc_RigheDoc = CellRowTemp_DatiDoc_RigheDoc.AddText
                TestoRowTemp_DatiDoc_RigheDoc.Alignment.Horizontal = Alignment.Right
                TestoRowTemp_DatiDoc_RigheDoc.Style = StyleRifSmall2
                ' Component quantity is coefficient times invoiced quantity, with two decimals:
                ' 0.5 × 4 gives 2.00.
                TestoRowTemp_DatiDoc_RigheDoc.AddContent(Decimal.Parse(DBoggL.Coefficiente * RigaFattura.Quantita).ToString("N2"))


                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(14)

                If StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                    CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                    CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(LarghezzaColSconti)
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10)
                If Not StampaColonnaSconti Then
                    CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(10 + LarghezzaColSconti)
                End If

                CellRowTemp_DatiDoc_RigheDoc = RowTemp_DatiDoc_RigheDoc.AddCell
                CellRowTemp_DatiDoc_RigheDoc.Borders.Right = New Border(Graphics.Pens.Black)
                CellRowTemp_DatiDoc_RigheDoc.Paddings.Vertical = 3
                CellRowTemp_DatiDoc_RigheDoc.Width = New RelativeWidth(5)
            Next

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The divider is drawn where the line table breaks to a new page: a top border and the
    ''' continuation text, at a fixed height of 20.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Divider(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            ' 8-point plain style for the continuation text.
            Dim StyleNormal As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Graphics.Font(Carattere, 8), Graphics.Brushes.Black)
            'Imposto come rappresentare la suddivisione delle pagine
            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Divider.Height = New FixedHeight(20)
            Divider.Inner = True

            'inserisco una cella nel divider 
            Dim CellDivider As Siberix.Report.Table.ICell = Divider.AddCell
            'dichiaro una tabella
            Dim TableT As Siberix.Report.Table.ITable = CellDivider.AddTable
            ' Zero spacing and padding let the inner cell's top border sit on the divider's top
            ' edge.
            TableT.Spacings.All = 0
            TableT.Paddings.All = 0
            Dim RT As Siberix.Report.Table.IRow = TableT.AddRow
            'Nuova cella
            Dim CT As Siberix.Report.Table.ICell = RT.AddCell
            CT.Borders.Top = New Border(Graphics.Pens.Black)
            CT.Alignment.Vertical = Alignment.Bottom
            Dim TT As Siberix.Report.Text.IText = CT.AddText
            TT.Style = StyleNormal
            TT.Alignment = TextAlignment.Center
            ' Fixed Italian text, not taken from Language.
            TT.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Adds one row per key of ListaImponibili, showing the VAT code and its text. A code that
    ''' cannot be resolved throws and stops the remaining rows. Hashtable enumeration order is not
    ''' defined, so the rows do not follow code order.
    ''' </summary>
    Private Sub PDF_Body_DatiDoc_Footer(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByRef ListaImponibili As Hashtable)
        Try
            Dim StyleNormal As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Graphics.Font(Carattere, 8), Graphics.Brushes.Black)
            Dim Rowdatifooter As Siberix.Report.Table.IRow = Nothing, CellaTabellaDatiFooter As Siberix.Report.Table.ICell = Nothing
            Dim TestoCellaDatiFooter As Siberix.Report.Text.IText = Nothing

            ' With no list, no VAT-code rows are added.
            If Not ListaImponibili Is Nothing Then
                'inserisco la riga del codice di esenzione iva
                Dim FA As New PWKernel.FunzioniAnagrafiche(Login)
                ' Enumerating the Hashtable yields DictionaryEntry items; only the Key, a VAT
                ' code, is read.
                Dim Ogg As IEnumerator = ListaImponibili.GetEnumerator()
                Dim ObjAssoFiscale As New PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale
                'verifico i codici iva presenti in testata
                While Ogg.MoveNext()
                    ' Each key is converted with CStr and looked up afresh in the fiscal table.
                    ObjAssoFiscale = FA.RecuperaAssoggettamentoFiscale(DBData, CStr(Ogg.Current.Key))
                    If (ObjAssoFiscale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & Ogg.Current.Key)

                    Rowdatifooter = TablePrincipale.AddRow
                    CellaTabellaDatiFooter = Rowdatifooter.AddCell
                    ' The 45-wide description column is split into 15 for the code and 30 for its
                    ' text, as on product lines.
                    CellaTabellaDatiFooter.Width = New RelativeWidth(15)
                    CellaTabellaDatiFooter.Borders.Left = New Border(Graphics.Pens.Black)
                    CellaTabellaDatiFooter.Paddings.Vertical = 3
                    CellaTabellaDatiFooter.Paddings.Horizontal = 3
                    CellaTabellaDatiFooter.Alignment.Vertical = Alignment.Bottom

                    TestoCellaDatiFooter = CellaTabellaDatiFooter.AddText
                    TestoCellaDatiFooter.Alignment.Horizontal = Alignment.Left
                    TestoCellaDatiFooter.Style = StyleNormal
                    ' The code column shows ObjAssoFiscale.Codice as returned by the lookup.
                    TestoCellaDatiFooter.AddContent(ObjAssoFiscale.Codice)

                    CellaTabellaDatiFooter = Rowdatifooter.AddCell
                    CellaTabellaDatiFooter.Width = New RelativeWidth(30)
                    CellaTabellaDatiFooter.Borders.Right = New Border(Graphics.Pens.Black)
                    CellaTabellaDatiFooter.Paddings.Vertical = 3
                    CellaTabellaDatiFooter.Paddings.Horizontal = 3
                    CellaTabellaDatiFooter.Alignment.Vertical = Alignment.Bottom

                    TestoCellaDatiFooter = CellaTabellaDatiFooter.AddText
                    TestoCellaDatiFooter.Alignment.Horizontal = Alignment.Left
                    TestoCellaDatiFooter.Style = StyleNormal
                    'Attenzione controllo che ci sia già il testo sull'assoggettamento fiscale
                    If (ObjAssoFiscale.DescrizioneAggiuntiva & "").Trim <> "" Then
                        ' DescrizioneAggiuntiva wins over Descrizione; with both blank the text
                        ' cell stays empty.
                        TestoCellaDatiFooter.AddRichContent(ObjAssoFiscale.DescrizioneAggiuntiva)
                    ElseIf (ObjAssoFiscale.Descrizione & "").Trim <> "" Then
                        TestoCellaDatiFooter.AddRichContent(ObjAssoFiscale.Descrizione)
                    End If

                    CellaTabellaDatiFooter = Rowdatifooter.AddCell
                    CellaTabellaDatiFooter.Paddings.Vertical = 3
                    CellaTabellaDatiFooter.Borders.Right = New Border(Graphics.Pens.Black)
                    CellaTabellaDatiFooter.Width = New RelativeWidth(4)

                    CellaTabellaDatiFooter = Rowdatifooter.AddCell
                    CellaTabellaDatiFooter.Paddings.Vertical = 3
                    CellaTabellaDatiFooter.Borders.Right = New Border(Graphics.Pens.Black)
                    CellaTabellaDatiFooter.Width = New RelativeWidth(16)

                    CellaTabellaDatiFooter = Rowdatifooter.AddCell
                    CellaTabellaDatiFooter.Paddings.Vertical = 3
                    CellaTabellaDatiFooter.Borders.Right = New Border(Graphics.Pens.Black)
                    CellaTabellaDatiFooter.Width = New RelativeWidth(14)

                    If StampaColonnaSconti Then
                        CellaTabellaDatiFooter = Rowdatifooter.AddCell
                        CellaTabellaDatiFooter.Paddings.Vertical = 3
                        CellaTabellaDatiFooter.Borders.Right = New Border(Graphics.Pens.Black)
                        CellaTabellaDatiFooter.Width = New RelativeWidth(LarghezzaColSconti)
                    End If

                    CellaTabellaDatiFooter = Rowdatifooter.AddCell
                    CellaTabellaDatiFooter.Paddings.Vertical = 3
                    CellaTabellaDatiFooter.Width = New RelativeWidth(10)
                    If Not StampaColonnaSconti Then
                        CellaTabellaDatiFooter.Width = New RelativeWidth(10 + LarghezzaColSconti)
                    End If
                    CellaTabellaDatiFooter.Borders.Right = New Border(Graphics.Pens.Black)

                    CellaTabellaDatiFooter = Rowdatifooter.AddCell
                    CellaTabellaDatiFooter.Paddings.Vertical = 3
                    CellaTabellaDatiFooter.Width = New RelativeWidth(5)
                    CellaTabellaDatiFooter.Borders.Right = New Border(Graphics.Pens.Black)
                End While
            End If

        Catch Ex As Exception
            ' Logged only. VAT rows already added stay, and the caller still adds the closing row.
            Utility.LogRecord(Ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Footer tables follow the line table in a fixed order: weights and parcels, then VAT summary
    ''' and payment discount, then due dates and total.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ElencoImponibili As Hashtable, ByVal TotaleImportoEsente As Decimal)
        ' Each sub-builder catches and logs its own errors, so a failing weights table does not
        ' stop the VAT or total tables.
        Try
            Dim StyleNormal As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Graphics.Font(Carattere, 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim StyleSmall As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Graphics.Font(Carattere, 8), Graphics.Brushes.Black)

            'Tabella contenente pesi e colli
            PDF_Body_TabellaFooter_DatiVolumiPesi(DBData, Table)

            'inseriamo la tabella contenente gli imponibili ed imposte
            PDF_Body_TabellaFooter_DatiIVAeSconti(DBData, Table, ElencoImponibili)

            'inseriamo la tabella con scadenze e totale fattura
            PDF_Body_TabellaFooter_TotaliFattura(DBData, Table, ElencoImponibili, TotaleImportoEsente)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Three columns of 33: net weight, gross weight and parcels. Each value is printed only when
    ''' above zero.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_DatiVolumiPesi(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable)
        Try
            Dim StyleBasePuro As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 9, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleTitoliSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleCorpoSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8), graphics.brushes.black)
            Dim StyleCorpoVerySmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 5), graphics.brushes.black)
            'creo una riga
            Dim RowQuantità As Siberix.Report.Table.IRow = Table.AddRow
            ' Spacing of 5 above and below keeps this table apart from the line table and the VAT
            ' table.
            RowQuantità.Spacings.Top = 5
            RowQuantità.Spacings.Bottom = 5


            'creo una cella footer con all'interno i valori contenuti sotto forma di tabella
            Dim CellAliquote As Siberix.Report.Table.ICell = RowQuantità.AddCell
            CellAliquote.Width = New RelativeWidth(100)
            CellAliquote.Paddings.Vertical = 1
            CellAliquote.Paddings.Horizontal = 1
            CellAliquote.Alignment.Vertical = Alignment.Top

            ' Two rows, labels then values, in three 33-wide columns. Only the outer cells carry
            ' side borders, so the three columns read as one framed box.
            Dim TableQTA As Siberix.Report.Table.ITable = CellAliquote.AddTable
            Dim RowIntestaQTA As Siberix.Report.Table.IRow = TableQTA.AddRow
            'Peso Netto
            Dim CellIntestaQTA As Siberix.Report.Table.ICell = RowIntestaQTA.AddCell
            CellIntestaQTA.Borders.Top = New Border(Graphics.Pens.Black)
            CellIntestaQTA.Borders.Left = New Border(Graphics.Pens.Black)
            CellIntestaQTA.Paddings.Vertical = 2
            CellIntestaQTA.Paddings.Horizontal = 2
            CellIntestaQTA.Width = New RelativeWidth(33)
            Dim TestoIntestaQTA As Siberix.Report.Text.IText = CellIntestaQTA.AddText
            TestoIntestaQTA.Alignment.Horizontal = Alignment.Left
            TestoIntestaQTA.Style = StyleCorpoVerySmall

            If Language.ContainsKey("gumm_pesonetto") Then
                TestoIntestaQTA.AddContent(Language("gumm_pesonetto").ToUpper)
            Else
                TestoIntestaQTA.AddContent("gumm_pesonetto")
            End If

            'Peso Lordo
            CellIntestaQTA = RowIntestaQTA.AddCell
            CellIntestaQTA.Paddings.Vertical = 2
            CellIntestaQTA.Paddings.Horizontal = 2
            CellIntestaQTA.Width = New RelativeWidth(33)
            CellIntestaQTA.Borders.Top = New Border(Graphics.Pens.Black)
            TestoIntestaQTA = CellIntestaQTA.AddText
            TestoIntestaQTA.Alignment.Horizontal = Alignment.Left
            TestoIntestaQTA.Style = StyleCorpoVerySmall
            If Language.ContainsKey("gumm_pesolordo") Then
                TestoIntestaQTA.AddContent(Language("gumm_pesolordo").ToUpper)
            Else
                TestoIntestaQTA.AddContent("gumm_pesolordo")
            End If


            'Colli
            CellIntestaQTA = RowIntestaQTA.AddCell
            CellIntestaQTA.Paddings.Vertical = 2
            CellIntestaQTA.Paddings.Horizontal = 2
            CellIntestaQTA.Width = New RelativeWidth(33)
            CellIntestaQTA.Borders.Top = New Border(Graphics.Pens.Black)
            CellIntestaQTA.Borders.Right = New Border(Graphics.Pens.Black)
            TestoIntestaQTA = CellIntestaQTA.AddText
            TestoIntestaQTA.Alignment.Horizontal = Alignment.Left
            TestoIntestaQTA.Style = StyleCorpoVerySmall
            If Language.ContainsKey("gumm_colli") Then
                TestoIntestaQTA.AddContent(Language("gumm_colli").ToUpper)
            Else
                TestoIntestaQTA.AddContent("gumm_colli")
            End If

            'Riportiamo i valori delle quantita
            RowIntestaQTA = TableQTA.AddRow()
            CellIntestaQTA = RowIntestaQTA.AddCell
            CellIntestaQTA.Paddings.Vertical = 2
            CellIntestaQTA.Paddings.Horizontal = 2
            CellIntestaQTA.Width = New RelativeWidth(33)
            CellIntestaQTA.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellIntestaQTA.Borders.Left = New Border(Graphics.Pens.Black)
            TestoIntestaQTA = CellIntestaQTA.AddText
            TestoIntestaQTA.Alignment.Horizontal = Alignment.Left
            TestoIntestaQTA.Style = StyleCorpoSmall
            ' Weights use NumeroDecimaliQuantita with a KG suffix: 12.5 with two decimals prints
            ' "12.50 KG".
            If TestataFattura.PesoNetto > 0 Then TestoIntestaQTA.AddContent(TestataFattura.PesoNetto.ToString("N" & NumeroDecimaliQuantita) & " KG")

            CellIntestaQTA = RowIntestaQTA.AddCell
            CellIntestaQTA.Paddings.Vertical = 2
            CellIntestaQTA.Paddings.Horizontal = 2
            CellIntestaQTA.Width = New RelativeWidth(33)
            CellIntestaQTA.Borders.Bottom = New Border(Graphics.Pens.Black)
            TestoIntestaQTA = CellIntestaQTA.AddText
            TestoIntestaQTA.Alignment.Horizontal = Alignment.Left
            TestoIntestaQTA.Style = StyleCorpoSmall
            ' Gross weight follows the same rule and format as net weight.
            If TestataFattura.PesoLordo > 0 Then TestoIntestaQTA.AddContent(TestataFattura.PesoLordo.ToString("N" & NumeroDecimaliQuantita) & " KG")

            CellIntestaQTA = RowIntestaQTA.AddCell
            CellIntestaQTA.Paddings.Vertical = 2
            CellIntestaQTA.Paddings.Horizontal = 2
            CellIntestaQTA.Width = New RelativeWidth(33)
            CellIntestaQTA.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellIntestaQTA.Borders.Right = New Border(Graphics.Pens.Black)
            TestoIntestaQTA = CellIntestaQTA.AddText
            TestoIntestaQTA.Alignment.Horizontal = Alignment.Left
            TestoIntestaQTA.Style = StyleCorpoSmall
            ' Parcels also use the quantity decimals, so 3 prints as 3.00.
            If TestataFattura.Colli > 0 Then TestoIntestaQTA.AddContent(TestataFattura.Colli.ToString("N" & NumeroDecimaliQuantita))

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' VAT summary row: the 50-wide left cell holds the rate table, the middle 20 the payment
    ''' discount, the right 30 the taxable total.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_DatiIVAeSconti(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ElencoImponibili As Hashtable)
        Try
            'inseriamo i titoli dell'assoggettamento e dell'aliquota e lo sconto pagamento se esiste 
            Dim StyleNomeTotale As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 10, Graphics.FontStyle.Italic), graphics.brushes.black)
            Dim StyleColonneTesto As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 9, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleTitoliSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleCorpoSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8), graphics.brushes.black)
            Dim StyleCorpoVerySmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 5), graphics.brushes.black)

            'creo una riga
            Dim RowIva As Siberix.Report.Table.IRow = Table.AddRow
            RowIva.Spacings.Bottom = 5
            ' TotaleImponibile is TestataFattura.Totale converted with CDec. It is the only total
            ' declared here that gets printed.
            Dim TotaleImponibile As Decimal = CDec(TestataFattura.Totale), TotaleImposta As Decimal = 0
            Dim StrScontoPag As String = ""
            Dim TotImponibiliSconti As Decimal = 0, TotSconti As Decimal = 0, TotaleMerce As Decimal = 0
            Dim ObjIvaImponibileImposta As DescIvaImponibileImposto
            ObjIvaImponibileImposta = Nothing
            Dim strGenerica As String = ""
            'creo una cella footer con all'interno i valori contenuti sotto forma di tabella
            Dim CellAliquote As Siberix.Report.Table.ICell = RowIva.AddCell
            CellAliquote.Width = New RelativeWidth(100)
            CellAliquote.Paddings.Vertical = 1
            CellAliquote.Paddings.Horizontal = 1
            CellAliquote.Alignment.Vertical = Alignment.Middle

            ' Two rows at 50/20/30: titles first, then values.
            Dim TableIva As Siberix.Report.Table.ITable = CellAliquote.AddTable
            Dim RowIntestaIVASconti As Siberix.Report.Table.IRow = TableIva.AddRow
            'iva 1
            Dim CellIntestaIvaSconti As Siberix.Report.Table.ICell = RowIntestaIVASconti.AddCell
            CellIntestaIvaSconti.Paddings.Vertical = 2
            CellIntestaIvaSconti.Paddings.Horizontal = 2
            CellIntestaIvaSconti.Borders.Top = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Borders.Left = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Width = New RelativeWidth(50)
            ' The first call prints only the titles. The second call at 2665 prints the values in
            ' matching 25/15/60 columns.
            StampaCellaIva_SoloElencoAliquote(DBData, CellIntestaIvaSconti, TestataFattura, True)

            'Indica il Titolo SCONTO IN PERCENTUALE
            CellIntestaIvaSconti = RowIntestaIVASconti.AddCell
            CellIntestaIvaSconti.Paddings.Vertical = 2
            CellIntestaIvaSconti.Paddings.Horizontal = 2
            CellIntestaIvaSconti.Width = New RelativeWidth(20)
            CellIntestaIvaSconti.Borders.Left = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Borders.Top = New Border(Graphics.Pens.Black)
            Dim TestoIntestaIvaSconti As Siberix.Report.Text.IText = CellIntestaIvaSconti.AddText
            TestoIntestaIvaSconti.Alignment.Horizontal = Alignment.Left
            TestoIntestaIvaSconti.Style = StyleCorpoVerySmall
            If Language.ContainsKey("gumm_sconto") Then
                TestoIntestaIvaSconti.AddContent("% " & Language("gumm_sconto").ToUpper)
            Else
                TestoIntestaIvaSconti.AddContent("gumm_sconto")
            End If

            'Indica il Titolo TOT-IMPONIBILE
            CellIntestaIvaSconti = RowIntestaIVASconti.AddCell
            CellIntestaIvaSconti.Paddings.Vertical = 2
            CellIntestaIvaSconti.Paddings.Horizontal = 2
            CellIntestaIvaSconti.Width = New RelativeWidth(30)
            CellIntestaIvaSconti.Borders.Left = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Borders.Top = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Borders.Right = New Border(Graphics.Pens.Black)
            TestoIntestaIvaSconti = CellIntestaIvaSconti.AddText
            TestoIntestaIvaSconti.Alignment.Horizontal = Alignment.Left
            TestoIntestaIvaSconti.Style = StyleCorpoVerySmall
            If Language.ContainsKey("gumm_totaleimponibile") Then
                TestoIntestaIvaSconti.AddContent(Language("gumm_totaleimponibile").ToUpper)
            Else
                TestoIntestaIvaSconti.AddContent("gumm_totaleimponibile")
            End If

            'riporta sconto pagamento
            RowIntestaIVASconti = TableIva.AddRow
            CellIntestaIvaSconti = RowIntestaIVASconti.AddCell
            CellIntestaIvaSconti.Width = New RelativeWidth(50)
            CellIntestaIvaSconti.Borders.Left = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Borders.Bottom = New Border(Graphics.Pens.Black)
            ' This second call, with StampaSoloTitoli False, adds one value row per VAT entry into
            ' this cell's own nested table.
            StampaCellaIva_SoloElencoAliquote(DBData, CellIntestaIvaSconti, TestataFattura, False)

            CellIntestaIvaSconti = RowIntestaIVASconti.AddCell
            CellIntestaIvaSconti.Paddings.Vertical = 2
            CellIntestaIvaSconti.Paddings.Horizontal = 2
            CellIntestaIvaSconti.Width = New RelativeWidth(20)
            CellIntestaIvaSconti.Borders.Left = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Borders.Bottom = New Border(Graphics.Pens.Black)
            TestoIntestaIvaSconti = CellIntestaIvaSconti.AddText
            TestoIntestaIvaSconti.Alignment.Horizontal = Alignment.Left
            TestoIntestaIvaSconti.Style = StyleCorpoSmall
            ' Printed with the default ToString, not with the configured decimals.
            If TestataFattura.ScontoPagamento > 0 Then TestoIntestaIvaSconti.AddContent(TestataFattura.ScontoPagamento.ToString)

            CellIntestaIvaSconti = RowIntestaIVASconti.AddCell
            CellIntestaIvaSconti.Paddings.Vertical = 2
            CellIntestaIvaSconti.Paddings.Horizontal = 2
            CellIntestaIvaSconti.Width = New RelativeWidth(30)
            CellIntestaIvaSconti.Borders.Left = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Borders.Right = New Border(Graphics.Pens.Black)
            CellIntestaIvaSconti.Borders.Bottom = New Border(Graphics.Pens.Black)
            TestoIntestaIvaSconti = CellIntestaIvaSconti.AddText
            TestoIntestaIvaSconti.Alignment.Horizontal = Alignment.Left
            TestoIntestaIvaSconti.Style = StyleNomeTotale
            ' Printed only when positive, so a zero or negative Totale leaves the cell blank.
            If TotaleImponibile > 0 Then TestoIntestaIvaSconti.AddContent(TotaleImponibile.ToString("N" & NumeroDecimaliTotali))

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Due dates take the left 70 and the grand total the right 30.
    ''' </summary>
    Private Sub PDF_Body_TabellaFooter_TotaliFattura(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ElencoImponibili As Hashtable, ByVal TotaleImportoSconti As Decimal)
        Try

            'inseriamo scadenze e totale fattura
            Dim StyleNomeTotale As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 20, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleColonneTesto As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 12, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleTitoliSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleCorpoSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8), graphics.brushes.black)
            Dim StyleCorpoVerySmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 5), graphics.brushes.black)

            Dim StrGenerica As String = ""
            'creo una riga 
            Dim RowTot As Siberix.Report.Table.IRow = Table.AddRow
            ' Bottom spacing of 5 under the totals row.
            RowTot.Spacings.Bottom = 5

            'creo una cella footer con all'interno i valori contenuti sotto forma di tabella
            Dim CellaScadenze As Siberix.Report.Table.ICell = RowTot.AddCell
            ' 70 for the due-date area; the total box added later takes the remaining 30.
            CellaScadenze.Width = New RelativeWidth(70)
            CellaScadenze.Paddings.Vertical = 1
            CellaScadenze.Paddings.Horizontal = 1
            CellaScadenze.Alignment.Vertical = Alignment.Middle

            Dim TableScadenze As Siberix.Report.Table.ITable = CellaScadenze.AddTable
            Dim RowScadenze As Siberix.Report.Table.IRow = TableScadenze.AddRow
            ' The first row and cell are created empty; the label row follows.
            Dim CellScadenza As Siberix.Report.Table.ICell = RowScadenze.AddCell
            'Aggiungo Testo Scadenze
            Dim Testo As Siberix.Report.Text.IText = Nothing

            RowScadenze = TableScadenze.AddRow
            CellScadenza = RowScadenze.AddCell
            CellScadenza.Paddings.Vertical = 1
            CellScadenza.Paddings.Horizontal = 1
            ' Due dates use the left 50 of this nested table; the right 50 cell in each row stays
            ' empty.
            CellScadenza.Width = New RelativeWidth(50)
            CellScadenza.Borders.Top = New Border(Graphics.Pens.Black)
            CellScadenza.Borders.Left = New Border(Graphics.Pens.Black)
            CellScadenza.Borders.Right = New Border(Graphics.Pens.Black)
            Testo = CellScadenza.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCorpoVerySmall
            If Language.ContainsKey("gumm_scadenze") Then
                Testo.AddContent(Language("gumm_scadenze").ToUpper)
            Else
                Testo.AddContent("gumm_scadenze")
            End If

            CellScadenza = RowScadenze.AddCell
            CellScadenza.Paddings.Vertical = 1
            CellScadenza.Paddings.Horizontal = 1
            CellScadenza.Width = New RelativeWidth(50)
            Testo = CellScadenza.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCorpoVerySmall
            Testo.AddContent(" ")


            RowScadenze = TableScadenze.AddRow
            CellScadenza = RowScadenze.AddCell
            CellScadenza.Paddings.Vertical = 1
            CellScadenza.Paddings.Horizontal = 1
            CellScadenza.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellScadenza.Borders.Left = New Border(Graphics.Pens.Black)
            CellScadenza.Borders.Right = New Border(Graphics.Pens.Black)
            CellScadenza.Width = New RelativeWidth(50)
            Testo = CellScadenza.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCorpoSmall
            ' VB names ignore case, so strGenerica is the StrGenerica declared above.
            strGenerica = ""


            ' The currency symbol is read from an_Nazioni in the global database by CODICEVALUTA.
            ' An empty symbol is left out of every amount.
            Dim SimboloValuta As String = CStr(Utility.GetCodeValue(Login.DBGlobalString, "an_Nazioni", TestataFattura.Valuta, "CODICEVALUTA", "SIMBOLOVALUTA"))
            ' A DataScadenza that is not in yyyyMMdd form throws here. The method then ends in its
            ' Catch and the total box is never added.
            For Each riga As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita In FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' One line per due date, as "dd/MM/yyyy   <symbol> amount". The amount uses
                ' NumeroDecimaliTotali, so 1234.5 prints as 1,234.50 in an English culture.
                strGenerica = strGenerica & Date.ParseExact(riga.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   "
                ' The symbol is added only when it is not blank, followed by one space.
                If (SimboloValuta & "").Trim <> "" Then
                    strGenerica = strGenerica & SimboloValuta & " "
                End If

                ' Each entry ends with a newline, so the cell holds one due date per line.
                strGenerica = strGenerica & riga.Importo.ToString("N" & NumeroDecimaliTotali) & Environment.NewLine
            Next
            ' With no due dates the cell stays empty.
            If (strGenerica & "").Trim <> "" Then Testo.AddContent(strGenerica)

            CellScadenza = RowScadenze.AddCell
            CellScadenza.Paddings.Vertical = 1
            CellScadenza.Paddings.Horizontal = 1
            CellScadenza.Width = New RelativeWidth(50)
            Testo = CellScadenza.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCorpoSmall
            Testo.AddContent("")

            'Aggiungo cella con totali
            CellaScadenze = RowTot.AddCell
            CellaScadenze.Width = New RelativeWidth(30)
            ' A relative height of 100 lets the total box take the full height of the row.
            CellaScadenze.Height = New RelativeHeight(100)
            CellaScadenze.Paddings.Vertical = 1
            CellaScadenze.Paddings.Horizontal = 1
            CellaScadenze.Alignment.Vertical = Alignment.Middle

            TableScadenze = CellaScadenze.AddTable
            RowScadenze = TableScadenze.AddRow
            CellScadenza = RowScadenze.AddCell
            CellScadenza.Paddings.Vertical = 1
            CellScadenza.Paddings.Horizontal = 1
            CellScadenza.Width = New RelativeWidth(100)
            CellScadenza.Borders.Top = New Border(Graphics.Pens.Black)
            CellScadenza.Borders.Left = New Border(Graphics.Pens.Black)
            CellScadenza.Borders.Right = New Border(Graphics.Pens.Black)
            Testo = CellScadenza.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Alignment.Vertical = Alignment.Bottom
            Testo.Style = StyleColonneTesto
            If Language.ContainsKey("gumm_totale") Then
                Testo.AddContent(Language("gumm_totale").ToUpper)
            Else
                Testo.AddContent("gumm_totale")
            End If

            RowScadenze = TableScadenze.AddRow
            CellScadenza = RowScadenze.AddCell
            CellScadenza.Paddings.Vertical = 1
            CellScadenza.Paddings.Horizontal = 1
            CellScadenza.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellScadenza.Borders.Left = New Border(Graphics.Pens.Black)
            CellScadenza.Borders.Right = New Border(Graphics.Pens.Black)
            CellScadenza.Width = New RelativeWidth(100)
            Testo = CellScadenza.AddText
            Testo.Alignment.Horizontal = Alignment.Center
            Testo.Alignment.Vertical = Alignment.Bottom
            ' 20-point bold for the grand total, the largest style created in this class.
            Testo.Style = StyleNomeTotale
            ' Grand total = Totale + TotaleImposte − vaScontoPag, for example 1000 + 220 − 20 =
            ' 1,200.00. A zero total leaves the cell empty.
            If TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag <> 0 Then
                ' The symbol, when present, goes in front followed by one space, for example "€
                ' 1,200.00".
                Dim StrTot As String = ""
                If (SimboloValuta & "").Trim <> "" Then
                    StrTot = StrTot + SimboloValuta + " "
                End If
                ' The withholding TotRitenuta is not part of this total, unlike the total computed
                ' in StampaCellaTotale.
                StrTot = StrTot + (TestataFattura.Totale + TestataFattura.TotaleImposte - TestataFattura.vaScontoPag).ToString("N" & NumeroDecimaliTotali)
                Testo.AddContent(StrTot)
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints either the three titles or one row per VAT entry from RecuperaListaCoGeImposteFat,
    ''' keyed by the invoice in the TestataFattura field.
    ''' </summary>
    Private Sub StampaCellaIva_SoloElencoAliquote(ByRef Dbdata As OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, TestatatFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal StampaSoloTitoli As Boolean)
        Try
            Dim StyleTitoloVerySmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 9, Graphics.FontStyle.Italic), graphics.brushes.black)
            Dim StyleTitoliSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Italic), graphics.brushes.black)
            Dim StyleCorpoVerySmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 5), graphics.brushes.black)
            Dim StyleCorpoSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8), graphics.brushes.black)

            'Definisco la tabella contenente i dati dell'IVA in tutte le sue colonne titoli e dati
            Dim TableHeader As Siberix.Report.Table.ITable = Cell.AddTable
            Dim RowTHeader As Siberix.Report.Table.IRow = Nothing
            Dim CellTHeader As Siberix.Report.Table.ICell = Nothing
            Dim TestoCellTHeader As Siberix.Report.Text.IText = Nothing

            ' A row is always added first. In titles mode it receives the three title cells; in
            ' values mode it stays empty and the value rows follow it.
            RowTHeader = TableHeader.AddRow
            If StampaSoloTitoli Then
                'Dichiaro Titoli
                CellTHeader = RowTHeader.AddCell
                CellTHeader.Paddings.Horizontal = 2
                ' The widths 25/15/60 are the same in both modes, so the separate title and value
                ' tables line up column by column.
                CellTHeader.Width = New RelativeWidth(25)

                TestoCellTHeader = CellTHeader.AddText
                TestoCellTHeader.Alignment.Horizontal = Alignment.Left
                TestoCellTHeader.Style = StyleCorpoVerySmall
                If Language.ContainsKey("gumm_imponibile") Then
                    TestoCellTHeader.AddContent(Language("gumm_imponibile").ToUpper)
                Else
                    TestoCellTHeader.AddContent("gumm_imponibile")
                End If


                CellTHeader = RowTHeader.AddCell
                CellTHeader.Paddings.Horizontal = 2
                CellTHeader.Width = New RelativeWidth(15)

                TestoCellTHeader = CellTHeader.AddText
                TestoCellTHeader.Alignment.Horizontal = Alignment.Left
                TestoCellTHeader.Style = StyleCorpoVerySmall
                If Language.ContainsKey("gumm_iva") Then
                    ' The rate title gets a "% " prefix when the key exists; the fallback key name
                    ' has none.
                    TestoCellTHeader.AddContent("% " & Language("gumm_iva").ToUpper)
                Else
                    TestoCellTHeader.AddContent("gumm_iva")
                End If


                CellTHeader = RowTHeader.AddCell
                CellTHeader.Paddings.Horizontal = 2
                CellTHeader.Width = New RelativeWidth(60)

                TestoCellTHeader = CellTHeader.AddText
                TestoCellTHeader.Alignment.Horizontal = Alignment.Left
                TestoCellTHeader.Style = StyleCorpoVerySmall
                If Language.ContainsKey("gumm_imposta") Then
                    TestoCellTHeader.AddContent(Language("gumm_imposta").ToUpper)
                Else
                    TestoCellTHeader.AddContent("gumm_imposta")
                End If

            Else

                'Metto i valori sotto i rispettivi titoli
                Dim ListaIva As ArrayList = FunzioniFattureVendita.RecuperaListaCoGeImposteFat(Dbdata, TestataFattura.Chiave)

                ' A Nothing or empty list adds no value rows.
                If Not ListaIva Is Nothing AndAlso ListaIva.Count > 0 Then
                    Dim AI As New PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale
                    For Each Ogg As PWKernel.FunzioniFattureVendita.CoGeImposteFat In ListaIva
                        ' Uses the class field FunzioniAnagrafiche, while PDF_Body_DatiDoc_Footer
                        ' uses a local instance.
                        AI = FunzioniAnagrafiche.RecuperaAssoggettamentoFiscale(Dbdata, Ogg.CodIva)
                        ' A VAT code that cannot be resolved throws and ends the value rows here.
                        If (AI.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & Ogg.CodIva)
                        RowTHeader = TableHeader.AddRow
                        CellTHeader = RowTHeader.AddCell
                        CellTHeader.Paddings.Horizontal = 2
                        CellTHeader.Width = New RelativeWidth(25)

                        TestoCellTHeader = CellTHeader.AddText
                        TestoCellTHeader.Alignment.Horizontal = Alignment.Left
                        TestoCellTHeader.Style = StyleTitoliSmall
                        ' The taxable amount of each entry, with NumeroDecimaliTotali decimals.
                        TestoCellTHeader.AddContent(Ogg.Importo.ToString("N" & NumeroDecimaliTotali))

                        CellTHeader = RowTHeader.AddCell
                        CellTHeader.Paddings.Horizontal = 2
                        CellTHeader.Width = New RelativeWidth(15)

                        TestoCellTHeader = CellTHeader.AddText
                        TestoCellTHeader.Alignment.Horizontal = Alignment.Left
                        TestoCellTHeader.Style = StyleTitoliSmall
                        ' A zero rate shows the code in the rate column and the description in the
                        ' tax column. Otherwise the rate is shown with two decimals and the tax
                        ' amount.
                        If AI.Aliquota = 0 Then TestoCellTHeader.AddContent(AI.Codice & "") Else TestoCellTHeader.AddContent(AI.Aliquota.ToString("N2"))

                        CellTHeader = RowTHeader.AddCell
                        CellTHeader.Paddings.Horizontal = 2
                        CellTHeader.Width = New RelativeWidth(60)

                        TestoCellTHeader = CellTHeader.AddText
                        TestoCellTHeader.Alignment.Horizontal = Alignment.Left
                        TestoCellTHeader.Style = StyleTitoliSmall
                        ' The tax is converted with CStr, which gives no thousands separator and
                        ' no fixed number of decimals.
                        If AI.Aliquota = 0 Then TestoCellTHeader.AddContent(AI.Descrizione & "") Else TestoCellTHeader.AddContent(CStr(Ogg.Imposta))
                    Next
                End If
            End If

        Catch Ex As Exception
            ' Logged under the fixed user "PWNET" rather than Login.Utente.
            Utility.LogRecord(Ex, "PWNET")
        End Try
    End Sub


    ''' <summary>
    ''' Summary with four columns, 35/28/9/28: description, taxable amount, spacer, tax. A totals
    ''' row follows the entries.
    ''' </summary>
    Private Sub StampaCellaIva(ByRef Dbdata As OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal ListaIva As ArrayList)
        Try
            Dim StyleNomeTotaleSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 9, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleTitoliSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleCorpoSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8), graphics.brushes.black)
            'Definisco la tabella contenente i dati dell'IVA in tutte le sue colonne titoli e dati
            Dim TableIva As Siberix.Report.Table.ITable = Cell.AddTable
            Dim RowProIva As Siberix.Report.Table.IRow = TableIva.AddRow
            Dim CellProIva As Siberix.Report.Table.ICell = RowProIva.AddCell
            CellProIva.Paddings.Vertical = 1
            CellProIva.Paddings.Horizontal = 1
            CellProIva.Width = New RelativeWidth(35)

            Dim TestoProIva As Siberix.Report.Text.IText = CellProIva.AddText
            TestoProIva.Alignment.Horizontal = Alignment.Center
            TestoProIva.Style = StyleCorpoSmall
            ' Titles in this table are not upper-cased, unlike the box labels elsewhere.
            If Language.ContainsKey("gumm_iva") Then
                TestoProIva.AddContent(Language("gumm_iva"))
            Else
                TestoProIva.AddContent("gumm_iva")
            End If


            CellProIva = RowProIva.AddCell
            CellProIva.Paddings.Vertical = 1
            CellProIva.Paddings.Horizontal = 1
            CellProIva.Width = New RelativeWidth(28)

            TestoProIva = CellProIva.AddText
            TestoProIva.Alignment.Horizontal = Alignment.Left
            TestoProIva.Style = StyleCorpoSmall
            If Language.ContainsKey("gumm_imponibile") Then
                TestoProIva.AddContent(Language("gumm_imponibile"))
            Else
                TestoProIva.AddContent("gumm_imponibile")
            End If

            CellProIva = RowProIva.AddCell
            CellProIva.Paddings.Vertical = 1
            CellProIva.Paddings.Horizontal = 1
            CellProIva.Width = New RelativeWidth(9)
            TestoProIva = CellProIva.AddText
            TestoProIva.Alignment.Horizontal = Alignment.Left
            TestoProIva.Style = StyleCorpoSmall
            TestoProIva.AddContent(" ")


            CellProIva = RowProIva.AddCell
            CellProIva.Paddings.Vertical = 1
            CellProIva.Paddings.Horizontal = 1
            CellProIva.Width = New RelativeWidth(28)

            TestoProIva = CellProIva.AddText
            TestoProIva.Alignment.Horizontal = Alignment.Center
            TestoProIva.Style = StyleCorpoSmall
            If Language.ContainsKey("gumm_imposta") Then
                TestoProIva.AddContent(Language("gumm_imposta"))
            Else
                TestoProIva.AddContent("gumm_imposta")
            End If

            'Metto i valori sotto i rispettivi titoli
            Dim Contatore As Integer = 0, TotaleImponibile As Decimal = 0, TotaleImposta As Decimal = 0
            ' The For Each casts each element of ListaIva to DescIvaImponibileImposto. An element
            ' of another type throws and ends the table here.
            For Each Ogg As DescIvaImponibileImposto In ListaIva
                Contatore += 1
                RowProIva = TableIva.AddRow
                CellProIva = RowProIva.AddCell
                CellProIva.Paddings.Vertical = 1
                CellProIva.Paddings.Horizontal = 1
                CellProIva.Width = New RelativeWidth(35)
                TestoProIva = CellProIva.AddText
                TestoProIva.Alignment.Horizontal = Alignment.Left
                TestoProIva.Style = StyleCorpoSmall
                TestoProIva.AddContent(Ogg.Desc)

                CellProIva = RowProIva.AddCell
                CellProIva.Paddings.Vertical = 1
                CellProIva.Paddings.Horizontal = 1
                CellProIva.Width = New RelativeWidth(28)

                TestoProIva = CellProIva.AddText
                TestoProIva.Alignment.Horizontal = Alignment.Right
                TestoProIva.Style = StyleCorpoSmall
                ' Line amounts use the culture's default "N" decimals, while the totals row uses
                ' NumeroDecimaliTotali.
                TestoProIva.AddContent(Ogg.Imponibile.ToString("N"))
                ' Running total, printed in the closing row.
                TotaleImponibile += Ogg.Imponibile

                CellProIva = RowProIva.AddCell
                CellProIva.Paddings.Vertical = 1
                CellProIva.Paddings.Horizontal = 1
                CellProIva.Width = New RelativeWidth(9)
                TestoProIva = CellProIva.AddText
                TestoProIva.Alignment.Horizontal = Alignment.Left
                TestoProIva.Style = StyleCorpoSmall
                TestoProIva.AddContent(" ")

                CellProIva = RowProIva.AddCell
                CellProIva.Paddings.Vertical = 1
                CellProIva.Paddings.Horizontal = 1
                CellProIva.Width = New RelativeWidth(28)
                TestoProIva = CellProIva.AddText
                TestoProIva.Alignment.Horizontal = Alignment.Right
                TestoProIva.Style = StyleCorpoSmall
                TestoProIva.AddContent(Ogg.Imposta.ToString("N"))
                TotaleImposta += Ogg.Imposta
            Next

            ' Short lists are padded with blank rows. With 0 entries 4 blank rows are added, with
            ' 1 entry 3, with 2 entries 2, so fewer than three entries always give four body rows.
            ' From three entries on, nothing is added.
            If Contatore < 3 Then
                For i = Contatore To 3
                    'Aggiungere le ulteriori righe
                    RowProIva = TableIva.AddRow

                    CellProIva = RowProIva.AddCell
                    CellProIva.Paddings.Vertical = 1
                    CellProIva.Paddings.Horizontal = 1
                    ' Filler rows have one cell spanning the full width, holding a single space.
                    CellProIva.Width = New RelativeWidth(100)
                    TestoProIva = CellProIva.AddText
                    TestoProIva.Alignment.Horizontal = Alignment.Left
                    TestoProIva.Style = StyleCorpoSmall
                    TestoProIva.AddContent(" ")
                Next
            End If

            ' The closing row holds the label, the taxable total and the tax total; each amount
            ' has a top border as a summing line.
            RowProIva = TableIva.AddRow
            'Aggiungo gli importi
            CellProIva = RowProIva.AddCell
            CellProIva.Paddings.Vertical = 1
            CellProIva.Paddings.Horizontal = 1
            CellProIva.Width = New RelativeWidth(35)

            TestoProIva = CellProIva.AddText
            TestoProIva.Alignment.Horizontal = Alignment.Center
            TestoProIva.Style = StyleCorpoSmall
            If Language.ContainsKey("gumm_totale") Then
                TestoProIva.AddContent(Language("gumm_totale"))
            Else
                TestoProIva.AddContent("gumm_totale")
            End If

            CellProIva = RowProIva.AddCell
            CellProIva.Paddings.Vertical = 1
            CellProIva.Paddings.Horizontal = 1
            CellProIva.Width = New RelativeWidth(28)
            CellProIva.Borders.Top = New Border(Graphics.Pens.Black)
            TestoProIva = CellProIva.AddText
            TestoProIva.Alignment.Horizontal = Alignment.Right
            TestoProIva.Style = StyleCorpoSmall
            ' Sum of the Imponibile of every entry above.
            TestoProIva.AddContent(TotaleImponibile.ToString("N" & NumeroDecimaliTotali))

            CellProIva = RowProIva.AddCell
            CellProIva.Paddings.Vertical = 1
            CellProIva.Paddings.Horizontal = 1
            CellProIva.Width = New RelativeWidth(9)
            TestoProIva = CellProIva.AddText
            TestoProIva.Alignment.Horizontal = Alignment.Left
            TestoProIva.Style = StyleCorpoSmall
            TestoProIva.AddContent(" ")


            CellProIva = RowProIva.AddCell
            CellProIva.Paddings.Vertical = 1
            CellProIva.Paddings.Horizontal = 1
            CellProIva.Width = New RelativeWidth(28)
            CellProIva.Borders.Top = New Border(Graphics.Pens.Black)
            TestoProIva = CellProIva.AddText
            TestoProIva.Alignment.Horizontal = Alignment.Right
            TestoProIva.Style = StyleCorpoSmall
            ' Sum of every Imposta above.
            TestoProIva.AddContent(TotaleImposta.ToString("N" & NumeroDecimaliTotali))

        Catch Ex As Exception
            Utility.LogRecord(Ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Totals box: taxable amount, tax, withholding only when non-zero, payment discount, a spacer,
    ''' then the grand total.
    ''' </summary>
    Private Sub StampaCellaTotale(ByRef Dbdata As OdbcConnection, ByRef Cell As Siberix.Report.Table.ICell, ByVal TotaleImposta As Decimal)
        Try
            Dim StyleNomeTotale As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 9, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleTitoliSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8, Graphics.FontStyle.Bold), graphics.brushes.black)
            Dim StyleCorpoSmall As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 8), graphics.brushes.black)
            Dim StyleCorpoVerySmallBold As New Siberix.Report.Text.Style(New Graphics.Font(carattere, 9), graphics.brushes.black)

            ' The cell passed in is resized to 30 and framed on all sides. The values sit in a
            ' nested table with columns 40/15/45: label, currency and amount.
            Cell.Width = New RelativeWidth(30)
            Cell.Borders.All = New Border(Graphics.Pens.Black)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Alignment.Vertical = Alignment.Top
            Dim Tabella As Siberix.Report.Table.ITable = Cell.AddTable
            Dim Row As Siberix.Report.Table.IRow = Tabella.AddRow
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell
            Cella.Width = New RelativeWidth(40)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top

            Dim Testo As Siberix.Report.Text.IText = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCorpoVerySmallBold
            If Language.ContainsKey("gumm_totaleimponibile") Then
                Testo.AddContent(Language("gumm_totaleimponibile"))
            Else
                Testo.AddContent("gumm_totaleimponibile")
            End If
            ' The label and ": " are two pieces of the same text.
            Testo.AddContent(": ")

            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(15)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleCorpoVerySmallBold
            ' The currency column shows TestataFattura.Valuta as stored, not the symbol used in
            ' the due-date list.
            Testo.AddContent(TestataFattura.Valuta)

            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(45)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleCorpoVerySmallBold
            ' Fixed two decimals here, not NumeroDecimaliTotali.
            Testo.AddContent(Decimal.Parse(TestataFattura.Totale).ToString("N2"))

            Row = Tabella.AddRow
            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(40)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCorpoVerySmallBold
            If Language.ContainsKey("gumm_totaleimposta") Then
                Testo.AddContent(Language("gumm_totaleimposta"))
            Else
                Testo.AddContent("gumm_totaleimposta")
            End If
            Testo.AddContent(": ")

            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(15)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleCorpoVerySmallBold
            Testo.AddContent(TestataFattura.Valuta)

            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(45)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleCorpoVerySmallBold
            ' TotaleImposta comes from the parameter, not from TestataFattura.
            Testo.AddContent(Decimal.Parse(TotaleImposta).ToString("N2"))


            ' The withholding row is added only for a non-zero amount.
            If TestataFattura.TotRitenuta <> 0 Then
                ' Withholding row: label, currency and amount, the amount with two decimals.
                Row = Tabella.AddRow
                Cella = Row.AddCell
                Cella.Width = New RelativeWidth(40)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Top
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Left
                Testo.Style = StyleCorpoVerySmallBold
                If Language.ContainsKey("gumm_totaleritenute") Then
                    Testo.AddContent(Language("gumm_totaleritenute"))
                Else
                    Testo.AddContent("gumm_totaleritenute")
                End If
                Testo.AddContent(": ")

                Cella = Row.AddCell
                Cella.Width = New RelativeWidth(15)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Top
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = StyleCorpoVerySmallBold
                Testo.AddContent(TestataFattura.Valuta)

                Cella = Row.AddCell
                Cella.Width = New RelativeWidth(45)
                Cella.Paddings.Vertical = 1
                Cella.Paddings.Horizontal = 1
                Cella.Alignment.Vertical = Alignment.Top
                Testo = Cella.AddText
                Testo.Alignment.Horizontal = Alignment.Right
                Testo.Style = StyleCorpoVerySmallBold
                Testo.AddContent(TestataFattura.TotRitenuta.ToString("N2"))
            End If


            ' The payment-discount row is always added.
            Row = Tabella.AddRow
            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(40)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleCorpoVerySmallBold

            ' The payment-discount row is always added but filled only when the discount is
            ' non-zero, so the box keeps its height.
            If (TestataFattura.vaScontoPag <> 0) Then
                ' The label and currency are filled only for a non-zero discount.
                If Language.ContainsKey("gumm_scontopagamento") Then
                    Testo.AddContent(Language("gumm_scontopagamento"))
                Else
                    Testo.AddContent("gumm_scontopagamento")
                End If
                Testo.AddContent(": ")
            End If

            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(15)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleCorpoVerySmallBold
            If (TestataFattura.vaScontoPag <> 0) Then
                Testo.AddContent(TestataFattura.Valuta)
            End If

            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(45)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleCorpoVerySmallBold
            If (TestataFattura.vaScontoPag <> 0) Then
                ' The discount is shown as negative, for example "-20.00".
                Testo.AddContent("-" & Decimal.Parse(TestataFattura.vaScontoPag).ToString("N2"))
            End If

            ' A one-cell blank row separates the discount from the grand total.
            Row = Tabella.AddRow
            Cella = Row.AddCell
            Testo = Cella.AddText
            Testo.Style = StyleCorpoVerySmallBold
            Testo.AddContent(" ")

            Row = Tabella.AddRow
            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(40)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Left
            Testo.Style = StyleNomeTotale
            If Language.ContainsKey("gumm_totale") Then
                Testo.AddContent(Language("gumm_totale"))
            Else
                Testo.AddContent("gumm_totale")
            End If
            Testo.AddContent(": ")

            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(15)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleNomeTotale
            Testo.AddContent(TestataFattura.Valuta)

            Cella = Row.AddCell
            Cella.Width = New RelativeWidth(45)
            Cella.Paddings.Vertical = 1
            Cella.Paddings.Horizontal = 1
            Cella.Alignment.Vertical = Alignment.Top
            Testo = Cella.AddText
            Testo.Alignment.Horizontal = Alignment.Right
            Testo.Style = StyleNomeTotale
            ' Total = Totale + TotaleImposta − vaScontoPag − TotRitenuta, for example 1000 + 220 −
            ' 20 − 40 = 1,160.00.
            Testo.AddContent(Decimal.Parse(TestataFattura.Totale + TotaleImposta - TestataFattura.vaScontoPag - TestataFattura.TotRitenuta).ToString("N2"))

        Catch Ex As Exception
            Utility.LogRecord(Ex, "PWNET")
        End Try
    End Sub

#End Region

#End Region
End Class
