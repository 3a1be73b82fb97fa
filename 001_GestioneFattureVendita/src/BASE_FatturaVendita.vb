' Builds the PDF of one sales invoice or credit note and returns its encrypted file path.
' GeneraStampa opens the company and system ODBC connections, loads the invoice header and the
' customer it is issued to, picks the Italian or English label dictionary, and hands an empty
' Siberix report to PDF. PDF adds the page header, then the page footer, then a body container, in
' that order. The body is one nested table: a repeated document header, the invoice lines with
' their note, DDT and reference rows, advance payments, and a closing totals row. The Language
' field is filled by GeneraStampa and read by every label-printing builder, so those builders only
' work inside that call; failures in the body chain are rethrown and make GeneraStampa return an
' empty string, while most leaf builders log and carry on.
Imports TelnoVan.TelnoVan
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports System.IO
Imports Siberix.Graphics
Imports PWKernel

''' <summary>
''' Holds one login context and the kernel helpers built from it for the whole life of the instance.
''' Language is different: it is reassigned at the start of each GeneraStampa call, so concurrent
''' calls on the same instance would share and overwrite that field.
''' </summary>
Public Class Base_FatturaVendita
    ''' <summary>
    ''' Login supplies both connection strings, the user name written with every error log record,
    ''' and the context every kernel helper is built with.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper for building directory paths, loading dictionaries, code-to-description
    ''' lookups, date checks, file-name cleanup, path encryption and error logging.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Builders call ContainsKey before every lookup and fall back to a hard-coded Italian label,
    ''' so a missing key never throws. As a result, an English report can still show Italian text
    ''' for any key its dictionary lacks.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location handed to GetDictionary together with the language code and the "application"
    ''' section. It is stored as received from the constructor.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' Invoice functions: header, lines, notes, VAT summary and saved due dates are all read
    ''' through this instance, always with the open company connection passed in by the caller.
    ''' </summary>
    Private FunzioniFattureVendita As FunzioniFattureVendita
    ''' <summary>
    ''' FunzioniElementi reads customer records, single addresses and VAT exemption declarations.
    ''' FunzioniAnagrafiche reads the sales causale that drives the title wording and the amount
    ''' column.
    ''' </summary>
    Private FunzioniElementi As FunzioniElementi
    Private FunzioniAnagrafiche As FunzioniAnagrafiche

    ''' <summary>
    ''' All helpers are created with the same login, so they read the same company database. No
    ''' connection is opened here; connections exist only for the duration of a GeneraStampa call.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        Me.Login = LoginValue
        ' Utility is built from the same login, so paths, dictionaries and logs refer to the
        ' current user's context.
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)
        Me.IndirizzoDictionary = IndirizzoDictionaryValue

        'inizializzo le funzioni
        Me.FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Me.Login)
        Me.FunzioniElementi = New PWKernel.FunzioniElementi(Me.Login)
        Me.FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Me.Login)
    End Sub

    ''' <summary>
    ''' Returns the encrypted path of the generated PDF, or an empty string if anything fails. It
    ''' opens both connections, then loads and checks the invoice header and its holder; an empty
    ''' key or code raises an exception. It then chooses the dictionary, builds the file name, lays
    ''' out the report through PDF, publishes it and encrypts the path. Every exception ends in the
    ''' Catch, so callers see only the empty string plus the log record.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        Dim Report As Siberix.Report.Report
        Dim ReportSection As Siberix.Report.Section.ISection

        ' Both connections are created outside the Try so the Finally block can inspect and close
        ' them whichever step fails.
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim DBSys As New Odbc.OdbcConnection

        Try
            'apro il db dati
            DBAzienda.ConnectionString = Me.Login.DBAziendaString
            ' DBAzienda carries every invoice, customer, note, advance and lookup query. It is
            ' passed down to every body builder under the name DBData.
            DBAzienda.Open()

            DBSys.ConnectionString = Me.Login.DBString
            ' DBSys is used only by the page header builder called inside PDF; none of the body
            ' builders receive it.
            DBSys.Open()


            'recupero dati testata fattura
            Dim ObjTestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = Me.FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBAzienda, ChiaveFattura)
            ' A header whose Chiave is zero or less means the invoice key was not found. The
            ' message is an error key, and the Catch below turns it into an empty result.
            If ObjTestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            'recupero dati anagrafica intestatario
            Dim ObjIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, ObjTestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SoloSedeLegale, False, True, False, False, False)
            ' The holder (IntestatarioOriginale) decides the report language, the VAT number, the
            ' fiscal code and the shipping-address fallback. Only its registered office is loaded
            ' (SoloSedeLegale), so its Indirizzi list holds at most what that mode returns. An
            ' empty Codice aborts the print, with the customer code added to the message.
            If If(ObjIntestatario.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjTestataFattura.IntestatarioOriginale)

            'imposto la lingua utilizzata dal report
            If ObjIntestatario.Nazione = 0 OrElse ObjIntestatario.Nazione = 82 Then
                ' A Nazione of 0 or 82 selects the "it" dictionary; any other value selects "en".
                ' For example, a holder whose Nazione was never set (0) gets Italian labels.
                Language = Me.Utility.GetDictionary("it", Me.IndirizzoDictionary, "application")
            Else
                ' The "en" dictionary affects only labels that go through Language. Fixed texts
                ' such as the advance line, the continuation divider and the page counter stay in
                ' Italian.
                Language = Me.Utility.GetDictionary("en", Me.IndirizzoDictionary, "application")
            End If

            'definisco il nome del file
            Dim NomeStampa As String
            ' The name is built from four parts: FTV_, the trimmed invoice number cleaned by
            ' ValidateString for file-name use, an underscore, then the CStr text of the invoice
            ' date. It ends in .pdf, so printing the same invoice again produces the same name.
            NomeStampa = "FTV_" & Me.Utility.ValidateString(ObjTestataFattura.NumeroFattura.Trim, TelnoVan.TelnoVan.MatchType.NomeFile) & "_" & If(CStr(ObjTestataFattura.DataFattura), "").Trim & ".pdf"

            ' CreatePath returns the temporary directory for the GENERIC area, and the file name
            ' is concatenated directly onto that result.
            Dim PathAndFile As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectoryTemporanea, "GENERIC", "", "", 0, "") & NomeStampa

            'creo l'oggetto report
            Report = New Siberix.Report.Report

            'eseguo il report vero e proprio------------------------------------
            PDF(DBAzienda, DBSys, Report, ObjTestataFattura, ObjIntestatario)

            'genero doc
            Report.Publish(PathAndFile, FileFormat.PDF)

            'chiudo la connessione ai database
            DBAzienda.Close()
            ' Both connections are closed before the path is encrypted and returned. The Finally
            ' block closes only those still open when an exception left the Try early.
            DBSys.Close()

            'cripto il path e lo restituisco
            Return Me.Utility.CryptData(PathAndFile)
        Catch ex As Exception
            ' Any failure, including those rethrown from PDF, is logged with the current user and
            ' becomes an empty string. Callers must treat an empty result as a failed print, not
            ' as a path.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Runs after both the Return and the Catch. The state check skips connections already
            ' closed above or never opened because Open failed.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    'stampa pdf-----------------------------------------------------------------
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Order matters: the header and footer are added to the section before the body container,
        ' so the footer's space is reserved first. Each step logs its own errors; a failure in the
        ' body is passed on to the caller so that no incomplete PDF is published.
        Dim ReportSection As Siberix.Report.Section.ISection
        ' ContainerBase receives the whole invoice body. It is created only after the footer has
        ' been attached to the section.
        Dim ContainerBase As IContainer
        Try
            'header/footer pagina
            'ATTENZIONE =========================================================
            'per poter aggiornare il footer dopo la costruzione del report
            'è necessario:
            '- creare la sezione
            '- creare il footer e inserire una cella con l'altezza che si presume avere a fine report
            '- creare il numeratore pagine
            'durante la costruzione del report potrò aggiornare il footer solo nella sua
            'forma e non nella posizione
            'dimensione pagina
            ReportSection = Report.AddSection()
            ReportSection.PageSize = PageSizes.A4
            ReportSection.PageOrientation = PageOrientation.Portrait

            'inserisco la testata del report
            'logo azienda, intestazione, intestazione tabella, footer
            Dim ObjReport As PWKernel.Report = New PWKernel.Report(Me.Login)
            ' The page header (logo and company block) is produced by PWKernel.Report.LT_Header_V,
            ' the only place the system connection is used. It is added to the section before the
            ' footer and the body.
            ObjReport.LT_Header_V(ReportSection, DBSys)

            'inserisco il piede della pagina
            'totali fattura, spedizione, firma pagina, numerazione pagine, data e ora di stampa
            '(ATTENZIONE: definisco in testa perchè devo riservare spazio agli altri componenti della pagina)
            Call PDF_Footer(ReportSection, TestataFattura, Intestatario)

            'inserisco il corpo della pagina
            '- tabella dati fattura
            ContainerBase = ReportSection.AddContainer("ContainerDati")
            ' PDF_Body gets the company connection, the body container, the invoice header and the
            ' holder. Anything it rethrows reaches the Catch below and then GeneraStampa, so
            ' nothing is published.
            Call PDF_Body(DBData, ContainerBase, TestataFattura, Intestatario)

        Catch ex As Exception
            ' Logging here as well as in each callee means a single body failure produces one log
            ' record at every level it passes through, up to GeneraStampa.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    'header pagina--------------------------------------------------------------
    Private Sub PDF_Header(ByRef Section As Section.ISection)
        ' Builds a repeating 60-high page header. It holds an optional logo at (10,10) scaled to
        ' 200 by 70, the company name in 8-point bold at (245,12), an address block at (245,22)
        ' and a fiscal block at (470,30). Only the office labels come from the dictionary. Errors
        ' are logged and swallowed, so a failing image or font leaves a partial header instead of
        ' stopping the print.
        Try
            ' Two styles: 8-point bold Arial for the company name and 7-point plain Arial for the
            ' address and fiscal blocks.
            Dim StyleTestoAzienda As New Text.Style(New Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StyleTestoInfoAzienda As New Text.Style(New Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            'definisco l'header della pagina
            Dim ReportHeader As Section.IHeader = Section.AddHeader()
            ' Repeat prints the header on every page of the section, not only the first.
            ReportHeader.Repeat = True
            ReportHeader.Height = 60

            'recupero il logo aziendale---------------------------------------------
            Dim PathAndFile As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectoryImmaginiGenerico, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            ' The logo is looked up as LogoAzienda.png in the generic images directory. When the
            ' file is absent the header has no image, and the text blocks keep their fixed
            ' positions.
            If File.Exists(PathAndFile) Then
                Dim imgLogo As New Siberix.Graphics.Image(PathAndFile)
                Dim image As IImage = ReportHeader.AddImage(imgLogo, 10, 10)
                ' Fixed width and height force the logo to 200 by 70 whatever the image's own
                ' size, so its aspect ratio is not preserved.
                image.Width = New FixedWidth(200)
                image.Height = New FixedHeight(70)
            End If

            'intestazione azienda
            Dim Text As IText = ReportHeader.AddText(245, 12)
            Text.Style = StyleTestoAzienda
            Text.Alignment = TextAlignment.Left
            Text.AddContent("Esempio S.r.l. ad unico socio")

            Text = ReportHeader.AddText(245, 22)
            Text.Style = StyleTestoInfoAzienda
            Text.Alignment = TextAlignment.Left
            Dim Indirizzo As String = ""
            ' Every label in this block follows the same pattern: the dictionary value if the key
            ' exists, hard-coded Italian otherwise. The fixed address, phone and mail text after
            ' each label is never translated.
            If Me.Language.ContainsKey("htpdoc_sedelegale") Then
                Indirizzo &= Me.Language("htpdoc_sedelegale")
            Else
                Indirizzo &= "Sede Legale"
            End If
            Indirizzo &= ": Via Esempio, 1  00000  Città (XX)"
            Indirizzo &= System.Environment.NewLine
            If Me.Language.ContainsKey("htpdoc_sedeoperativa") Then
                Indirizzo &= Me.Language("htpdoc_sedeoperativa")
            Else
                Indirizzo &= "Sede Operativa"
            End If
            Indirizzo &= ": Via Esempio, 2  00000  Città (XX) "
            Indirizzo &= System.Environment.NewLine & "Tel. +39/00/0000000"
            Indirizzo &= System.Environment.NewLine
            If Me.Language.ContainsKey("lt_ufamministrazione") Then
                Indirizzo &= Me.Language("lt_ufamministrazione")
            Else
                Indirizzo &= "Uff. Amministrazione"
            End If
            Indirizzo &= ": amministrazione@esempio.example"
            Indirizzo &= System.Environment.NewLine
            ' The whole address block is one text element with Environment.NewLine between lines,
            ' so it grows downward as lines are added rather than being positioned line by line.
            Text.AddContent(Indirizzo)

            ' The fiscal block sits further right at x 470, slightly below the address start. Its
            ' content is fixed text and ignores the chosen language.
            Text = ReportHeader.AddText(470, 30)
            Text.Style = StyleTestoInfoAzienda
            Text.Alignment = TextAlignment.Left
            Dim InfoFiscali As String = "Cap. soc. i.v. euro 10.000,00"
            InfoFiscali &= System.Environment.NewLine & "R.E.A. nr. XX-000000"
            InfoFiscali &= System.Environment.NewLine & "C.F. / P.IVA 00000000000"
            Text.AddContent(InfoFiscali)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'footer pagina--------------------------------------------------------------
    Private Sub PDF_Footer(ByRef Section As Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Adds the repeating page footer: a light-gray rule across a 575-wide table at (10,0), an
        ' optional notice row, and the page counter. It reads the holder's Nazione and the invoice
        ' date but no dictionary entry. Errors are logged and swallowed, so the body is still
        ' drawn if the footer fails.
        Try
            'definisco lo stile del testo
            Dim StyleTesto As New Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            'definisco il footer della pagina
            Dim ReportFooter As Section.IFooter = Section.AddFooter()
            ' Height 20 is the space reserved at the bottom of every page. Both the notice row and
            ' the page counter are drawn inside it.
            ReportFooter.Repeat = True
            ReportFooter.Height = 20

            'aggiungo la tabella footer in modo da gestire correttamente il bordo
            Dim Table As Siberix.Report.Table.ITable = ReportFooter.AddTable(10, 0)
            ' The table exists to draw its top border as a rule across the page. Its width is
            ' fixed in units rather than relative to the section.
            Table.Width = New FixedWidth(575)
            Table.Borders.Top = New Border(Graphics.Pens.LightGray)

            'scrivo la frase "copia conforme non valida a fini fiscali" se necessario
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                ' This row is added only when the holder's Nazione is 82 and DataFattura, compared
                ' as a yyyyMMdd integer, is on or after the threshold in the condition. Any other
                ' invoice gets a footer with just the rule and the page counter.
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow
                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                Cell.Width = New RelativeWidth(80)
                Dim Text As Text.IText = Cell.AddText
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Middle
                Text.Style = StyleTesto
                ' The notice text is fixed and is not taken from the dictionary, so
                ' English-language reports print it unchanged.
                Text.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If


            'pagine
            Dim PageNumbering As New Section.PageNumbering
            ' {0} is replaced by the current page and {1} by the total pages of the section, so
            ' the second page of a three-page invoice reads "Pagina 2 di 3". The template is fixed
            ' Italian.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StyleTesto
            ' OffsetY 9 places the counter inside the 20-high footer area.
            PageNumbering.OffsetY = 9
            ' Continue False restarts the count in this section, and SkipFirst False numbers the
            ' first page too, so every page carries the counter.
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            'aggiungo le informazioni alle pagine
            Section.PageNumbering = PageNumbering


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina pdf-----------------------------------------------------------
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Container As IContainer, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Puts one full-width table in the body container and fills it in two stages.
        ' PDF_Body_Dati adds the row with the document header and the lines;
        ' PDF_Body_TabellaFooter then appends the totals row, so the totals always follow the last
        ' line. Only an exception rethrown by the first stage stops the print, because the totals
        ' stage logs its own errors and returns.
        Dim TablePrincipale As Table.ITable
        Dim ListaImponibili As Hashtable
        Dim RowPrincipale As Table.IRow
        Try
            'inietto la table con i dati del report
            TablePrincipale = Container.AddTable
            ' RelativeWidth 100 makes the table fill the container. Spacing of 20 at top, left and
            ' right and 5 at the bottom sets it apart from the page header and footer.
            TablePrincipale.Width = New RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            'inietto le varie sezioni dei dati fattura
            'dati fattura
            ListaImponibili = New Hashtable
            ' ListaImponibili is a fresh Hashtable for each print. The same instance is handed to
            ' both stages.
            Call PDF_Body_Dati(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)

            'footer della tabella
            Call PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ListaImponibili, Intestatario)

        Catch ex As Exception
            ' Rethrown so that PDF and GeneraStampa see the failure too, and no file is published.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    'corpo pagina - testata documento-------------------------------------------
    Private Sub PDF_Body_Dati(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Adds a single row and cell to the main table and builds an inner table inside it. Both
        ' the document header and the lines table are placed in that inner table, so the header's
        ' Repeat setting covers every page the lines span. The sales causale is loaded once here
        ' and passed to both builders: it decides the title wording and whether line amounts are
        ' zeroed.
        Dim RowPrincipale As Table.IRow

        Dim CellPrincipale As Table.ICell

        Dim TableDati As Table.ITable
        Dim RowDati As Table.IRow
        Dim CellDati As Table.ICell

        'oggetti
        Dim ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita

        Try
            'aggiungo una riga principale nella tabella
            RowPrincipale = TablePrincipale.AddRow

            'prima cella con dati fattura------------------------------
            CellPrincipale = RowPrincipale.AddCell

            'inserisco tabella interna
            TableDati = CellPrincipale.AddTable
            ' Zero spacing keeps the inner table flush with the outer cell, so its bordered grids
            ' align with the totals row added later to the outer table.
            TableDati.Spacings.All = 0

            'recupero la causale di fatura
            ObjCausale = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            ' If the causale is not found, this throws before the header and lines are drawn.
            ' The error is passed on, so the totals are not drawn and no PDF is published.
            If If(ObjCausale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)

            'mi occupo dell'intestazione del documento
            Call PDF_Body_Dati_Intestazione(DBData, TableDati, TestataFattura, Intestatario, ObjCausale)

            'mi occupo delle righe della tabelle documento
            Call PDF_Body_Dati_RigheDoc(DBData, TableDati, TestataFattura, ListaImponibili, Intestatario, ObjCausale)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    'corpo pagina - testata (intestazione documento)
    Private Sub PDF_Body_Dati_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        ' Builds the repeated document header inside the table passed as TablePrincipale, which is
        ' the inner table created by PDF_Body_Dati. The top row holds the title on the left and
        ' the billing and shipping boxes on the right. A second table then adds two
        ' caption-and-value grids: number, date, customer, causale, VAT number and fiscal code,
        ' then payment, delivery and shipping modes and weights. Codes become descriptions through
        ' Utility.GetCodeValue on the company connection. Errors are logged and swallowed, so a
        ' failure midway leaves a partial header and the lines still print.
        Dim TableDati As Table.ITable
        Dim RowDati As Table.IRow
        Dim CellDati As Table.ICell

        Dim TestoDati As Text.IText
        Dim StyleTestoTitolo As Text.Style
        Dim StyleTestoSottoTit As Text.Style
        Dim StyleTestoGenerico As Text.Style
        Dim StyleTestoNota As Text.Style
        Dim StyleTestoEtichetta As Text.Style
        Dim RiferimentiClie As String
        Dim Causale As String
        Dim PartitaIva As String
        Dim CodiceFiscale As String
        Try
            'definisco lo stile tipo
            StyleTestoTitolo = New Text.Style(New Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StyleTestoSottoTit = New Text.Style(New Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StyleTestoGenerico = New Text.Style(New Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StyleTestoNota = New Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            StyleTestoEtichetta = New Text.Style(New Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            'ATTENZIONE: aggiungendo l'header in questo modo, qualunque sia il numero di pagine generate da questo doc
            'verrà stampato l'header prima della testata della table (ossia dal terzo inserimento)---------------------
            Dim CellTestate As Table.ICell
            Dim TableTestate As Table.ITable
            Dim RowTestate As Table.IRow
            ' Everything goes into the table's header rather than a row. With Repeat set, the
            ' whole block is printed again at the top of each page the table continues on.
            Dim ReportHeader As Table.IHeader = TablePrincipale.Header()
            ReportHeader.Repeat = True

            'cella--------------------------------------------------------------
            CellTestate = ReportHeader.AddCell()
            'stampo i dati del cliente--------------------------------------
            TableDati = CellTestate.AddTable()

            '-------------------------------------------- testata tabella
            RowDati = TableDati.AddRow
            ' The first header row is split 40/60: the left cell holds the title, and the right
            ' cell holds the two address boxes.
            CellDati = RowDati.AddCell
            CellDati.Width = New RelativeWidth(40)
            'stampo info generiche documento
            TableTestate = CellDati.AddTable
            RowTestate = TableTestate.AddRow
            CellDati = RowTestate.AddCell
            CellDati.Width = New RelativeWidth(100)
            CellDati.Paddings.Top = 25
            CellDati.Paddings.Left = 3
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Alignment.Vertical = Alignment.Middle
            TestoDati.Style = StyleTestoTitolo
            ' Title choice: a causale of type NotaAccredito always gets the credit-note title,
            ' even when the invoice is flagged PreFattura. Otherwise, PreFattura selects the
            ' pro-forma title, and any other invoice gets the invoice title.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                If Me.Language.ContainsKey("htpdoc_notaaccredito") Then
                    TestoDati.AddContent(Me.Language("htpdoc_notaaccredito"))
                Else
                    TestoDati.AddContent("NOTA ACCREDITO")
                End If
            Else
                If TestataFattura.PreFattura Then
                    If Me.Language.ContainsKey("htpdoc_prefatturavendita") Then
                        TestoDati.AddContent(Me.Language("htpdoc_prefatturavendita"))
                    Else
                        TestoDati.AddContent("PREFATTURA VENDITA")
                    End If
                Else
                    If Me.Language.ContainsKey("htpdoc_fatturavendita") Then
                        TestoDati.AddContent(Me.Language("htpdoc_fatturavendita"))
                    Else
                        TestoDati.AddContent("FATTURA VENDITA")
                    End If
                End If
            End If

            'indirizzi
            'prima sezione: SEDE LEGALE CLIENTE FATTURAZIONE
            'mi recupero anche l'anagrafica
            Dim ObjAnagraficaClienteFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi
            ' The billing customer is loaded separately from the holder. If its Codice is empty,
            ' the exception jumps to this method's Catch, so the header stops after the title
            ' while the lines are still printed.
            ObjAnagraficaClienteFatturazione = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SoloSedeLegale, False, True, False, False, False)
            If If(ObjAnagraficaClienteFatturazione.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            'seconda sesione: SEDE DI SPEDIZIONE CLIENTE SPEDIZIONE (se differisce da clie_fat)
            'mi recupero anche l'anagrafica (la prendo solo nel caso in cui sia uno solo, altrimenti considero lo stesso indirizz odi fatturazione)
            Dim ObjAnagraficaClienteSpedizione = New PWKernel.FunzioniElementi.AnagraficaElementi
            ' RifClieSped can list several shipping customers separated by commas, and only a
            ' single entry is looked up. An empty value also splits into one empty entry and is
            ' looked up as well.
            If TestataFattura.RifClieSped.Split(",").Count = 1 Then
                ObjAnagraficaClienteSpedizione = Me.FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.RifClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SoloSedeLegale, False, True, False, False, False)
                ' Any lookup whose Codice comes back empty falls back to the billing customer.
                ' With two or more entries, such as "A,B", the object stays a new empty record,
                ' and the shipping box below uses the holder's first address instead.
                If If(ObjAnagraficaClienteSpedizione.Codice, "").Trim = "" Then ObjAnagraficaClienteSpedizione = ObjAnagraficaClienteFatturazione
            End If

            'dichiaro il numero di celle
            CellDati = RowDati.AddCell
            ' The right cell holds a two-column table, each column 50 wide: captions in the first
            ' row and address text in the second.
            CellDati.Width = New RelativeWidth(60)
            'dichiaro una seconda table
            TableTestate = CellDati.AddTable
            RowTestate = TableTestate.AddRow

            'cella dell'indirizzo clie fat
            CellDati = RowTestate.AddCell
            ' Box border pattern: the left cell draws left, right and top, and the right cell
            ' draws only right and top, so the shared edge is drawn once. The header grids below
            ' repeat this pattern.
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Borders.Left = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            CellDati.Width = New RelativeWidth(50)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_indirizzofatturazione") Then
                TestoDati.AddContent(Me.Language("htpdoc_indirizzofatturazione"))
            Else
                TestoDati.AddContent("indirizzo fatturazione")
            End If
            'cella dell'indirizzo clie sped
            CellDati = RowTestate.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(50)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_indirizzospedizione") Then
                TestoDati.AddContent(Me.Language("htpdoc_indirizzospedizione"))
            Else
                TestoDati.AddContent("indirizzo spedizione")
            End If

            'info aggiuntive indirizzi
            'clie fat
            RowTestate = TableTestate.AddRow
            CellDati = RowTestate.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(50)
            CellDati.Borders.Left = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota
            ' With an address key, the box shows the company name, street and number, postcode,
            ' locality and province, and the nation description looked up by code in an_nazioni.
            ' Without a key, only the company name is printed.
            If TestataFattura.IndirizzoClieFatt > 0 Then
                Dim ObjIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Me.FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFattura.IndirizzoClieFatt)
                Dim TestoIndirizzo As String
                TestoIndirizzo = ObjAnagraficaClienteFatturazione.RagioneSociale & System.Environment.NewLine
                TestoIndirizzo &= ObjIndirizzo.Via & ", " & ObjIndirizzo.Civico
                TestoIndirizzo &= System.Environment.NewLine & ObjIndirizzo.CAP & " " & ObjIndirizzo.Localita & " " & ObjIndirizzo.Provincia
                ' Concatenating an empty string and calling ToString turns a lookup that finds
                ' nothing into empty text instead of breaking the concatenation.
                TestoIndirizzo &= System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", ObjIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                TestoDati.AddContent(TestoIndirizzo)
            Else
                Dim TestoIndirizzo As String
                TestoIndirizzo = ObjAnagraficaClienteFatturazione.RagioneSociale
                TestoDati.AddContent(TestoIndirizzo)
            End If
            'clie sped
            CellDati = RowTestate.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(50)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota
            ' A specific shipping address is printed only for a single shipping customer that also
            ' has an address key. The address is read by key, and the name comes from the shipping
            ' customer resolved above, which may be the billing customer after the fallback.
            If TestataFattura.RifClieSped.Split(",").Count = 1 AndAlso TestataFattura.IndirizzoClieSped > 0 Then
                Dim ObjIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Me.FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoClieSped)
                Dim TestoIndirizzo As String
                TestoIndirizzo = ObjAnagraficaClienteSpedizione.RagioneSociale & System.Environment.NewLine
                TestoIndirizzo &= ObjIndirizzo.Via & ", " & ObjIndirizzo.Civico
                TestoIndirizzo &= System.Environment.NewLine & ObjIndirizzo.CAP & " " & ObjIndirizzo.Localita & " " & ObjIndirizzo.Provincia
                TestoIndirizzo &= System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", ObjIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                TestoDati.AddContent(TestoIndirizzo)
            ElseIf Intestatario.Indirizzi.Count > 0 Then
                ' Otherwise the holder's first address fills the box, with the holder's name.
                ' Index 0 is read only after Count has been checked.
                Dim ObjIndirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = Intestatario.Indirizzi(0)
                Dim TestoIndirizzo As String
                TestoIndirizzo = Intestatario.RagioneSociale & System.Environment.NewLine
                TestoIndirizzo &= ObjIndirizzo.Via & ", " & ObjIndirizzo.Civico
                TestoIndirizzo &= System.Environment.NewLine & ObjIndirizzo.CAP & " " & ObjIndirizzo.Localita & " " & ObjIndirizzo.Provincia
                TestoIndirizzo &= System.Environment.NewLine & (Utility.GetCodeValue(DBData, "an_nazioni", ObjIndirizzo.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & "").ToString
                TestoDati.AddContent(TestoIndirizzo)
            Else
                ' With no addresses at all, the box shows just the holder's company name followed
                ' by a line break.
                Dim TestoIndirizzo As String
                TestoIndirizzo = Intestatario.RagioneSociale & System.Environment.NewLine
                TestoDati.AddContent(TestoIndirizzo)
            End If

            'continuo a stampare le altre info documento
            TableDati = CellTestate.AddTable
            ' A second table under the first row carries the two grids. In each grid, the caption
            ' widths sum to 100: 15+15+15+25+15+15 for the document data and 23+22+25+15+15 for
            ' the payment data.
            RowDati = TableDati.AddRow
            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Left = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            ' Number and date captions switch between credit-note and invoice wording, using the
            ' same causale test as the title.
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                If Me.Language.ContainsKey("htpdoc_numeronota") Then
                    TestoDati.AddContent(Me.Language("htpdoc_numeronota"))
                Else
                    TestoDati.AddContent("NUMERO NOTA")
                End If
            Else
                If Me.Language.ContainsKey("htpdoc_numerofattura") Then
                    TestoDati.AddContent(Me.Language("htpdoc_numerofattura"))
                Else
                    TestoDati.AddContent("NUMERO FATTURA")
                End If
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If ObjCausale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                If Me.Language.ContainsKey("htpdoc_datanota") Then
                    TestoDati.AddContent(Me.Language("htpdoc_datanota"))
                Else
                    TestoDati.AddContent("DATA NOTA")
                End If
            Else
                If Me.Language.ContainsKey("htpdoc_datafattura") Then
                    TestoDati.AddContent(Me.Language("htpdoc_datafattura"))
                Else
                    TestoDati.AddContent("DATA FATTURA")
                End If
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_cliente") Then
                TestoDati.AddContent(Me.Language("htpdoc_cliente"))
            Else
                TestoDati.AddContent("CLIENTE")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(25) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_causale") Then
                TestoDati.AddContent(Me.Language("htpdoc_causale"))
            Else
                TestoDati.AddContent("CAUSALE")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_partitaiva") Then
                TestoDati.AddContent(Me.Language("htpdoc_partitaiva"))
            Else
                TestoDati.AddContent("P.IVA")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_codicefiscale") Then
                TestoDati.AddContent(Me.Language("htpdoc_codicefiscale"))
            Else
                TestoDati.AddContent("COD.FIS.")
            End If


            'info documento
            RowDati = TableDati.AddRow
            ' Value row of the first grid. Each cell repeats the width of the caption above it so
            ' values sit under their captions, and only the leftmost cell draws a left border.
            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Left = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoGenerico
            ' The invoice number is printed exactly as stored, untrimmed and without the file-name
            ' cleanup.
            TestoDati.AddContent(TestataFattura.NumeroFattura)

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoGenerico
            ' DataFattura is an integer in yyyyMMdd form. It is shown as dd/MM/yyyy only when
            ' Utility.IsDate accepts it; otherwise a single space keeps a line of text in the
            ' cell.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TestoDati.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TestoDati.AddContent(" ")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota
            ' The customer cell shows the holder's code, not its name.
            TestoDati.AddContent(TestataFattura.IntestatarioOriginale)

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(25) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota
            ' The causale description is looked up by code in an_causaliven. A blank code leaves
            ' the cell without text.
            If If(TestataFattura.Causale, "").Trim <> "" Then
                'mi occupo di recuperare la descrizione
                TestoDati.AddContent((Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota
            ' VAT number and fiscal code come from the holder, not from the billing customer. Both
            ' "" and "0" count as missing and print a single space.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                TestoDati.AddContent(Intestatario.PartitaIVA)
            Else
                TestoDati.AddContent(" ")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)

            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota

            If Intestatario.CodiceFiscale.ToString <> "" AndAlso Intestatario.CodiceFiscale.ToString <> "0" Then
                TestoDati.AddContent(Intestatario.CodiceFiscale)
            Else
                TestoDati.AddContent(" ")
            End If

            'condizioni pagamento
            RowDati = TableDati.AddRow
            ' Second grid: captions for payment, delivery and shipping modes, net weight and gross
            ' weight. It draws its own top border to close the grid above.
            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(23) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Left = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_modalitapagamento") Then
                TestoDati.AddContent(Me.Language("htpdoc_modalitapagamento"))
            Else
                TestoDati.AddContent("MODALITA' DI PAGAMENTO")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(22) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_modalitaconsegna") Then
                TestoDati.AddContent(Me.Language("htpdoc_modalitaconsegna"))
            Else
                TestoDati.AddContent("MODALITA CONSEGNA")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(25) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_modalitaspedizione") Then
                TestoDati.AddContent(Me.Language("htpdoc_modalitaspedizione"))
            Else
                TestoDati.AddContent("MODALITA SPEDIZIONE")
            End If


            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_pesonetto") Then
                TestoDati.AddContent(Me.Language("htpdoc_pesonetto"))
            Else
                TestoDati.AddContent("PESO NETTO")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Top = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoEtichetta
            If Me.Language.ContainsKey("htpdoc_pesolordo") Then
                TestoDati.AddContent(Me.Language("htpdoc_pesolordo"))
            Else
                TestoDati.AddContent("PESO LORDO")
            End If


            'valori pagamento
            RowDati = TableDati.AddRow
            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            ' Value row of the second grid. It is the only row that draws bottom borders, which
            ' close the whole header block.
            CellDati.Width = New RelativeWidth(23) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            CellDati.Borders.Left = New Border(Graphics.Pens.Black)

            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota
            ' Each mode code becomes its description through its own table: an_modpag, an_modcons
            ' or an_modsped. A blank code prints a single space.
            If If(TestataFattura.ModalitaPagamento, "").Trim <> "" Then
                TestoDati.AddContent((Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                TestoDati.AddContent(" ")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(22) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota
            If If(TestataFattura.ModalitaConsegna, "").Trim <> "" Then
                TestoDati.AddContent((Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                TestoDati.AddContent(" ")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(25) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StyleTestoNota
            If If(TestataFattura.ModalitaSpedizione, "").Trim <> "" Then
                TestoDati.AddContent((Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)
            Else
                TestoDati.AddContent(" ")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StyleTestoNota
            ' Weights print with two decimals and a KG suffix only when positive, so 0 leaves just
            ' a space.
            If TestataFattura.PesoNetto > 0 Then
                TestoDati.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")
            Else
                TestoDati.AddContent(" ")
            End If

            CellDati = RowDati.AddCell
            CellDati.Paddings.Vertical = 2
            CellDati.Paddings.Horizontal = 3
            CellDati.Width = New RelativeWidth(15) 'new fisso con i che sommati danno 100 
            CellDati.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDati.Borders.Right = New Border(Graphics.Pens.Black)
            TestoDati = CellDati.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StyleTestoNota
            If TestataFattura.PesoLordo > 0 Then
                ' Gross weight adds PesoPallet to PesoLordo, but only when PesoLordo itself is
                ' positive. PesoLordo 100 with PesoPallet 20 prints 120.00 KG (separators follow
                ' the culture), while PesoLordo 0 prints nothing even if a pallet weight exists.
                TestoDati.AddContent((TestataFattura.PesoLordo + TestataFattura.PesoPallet).ToString("N2") & " KG")
            Else
                TestoDati.AddContent(" ")
            End If


        Catch ex As Exception
            ' Swallowing here means a missing billing customer or a failed lookup does not stop
            ' PDF_Body_Dati from going on to the lines.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - dettaglio documento-----------------------------------------
    Private Sub PDF_Body_Dati_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        ' Adds a second row to the inner table and builds the lines table inside it: repeated
        ' captions, line rows with their extra rows, the divider, and a closing row. Every row in
        ' this table uses the same seven widths: 50, 5, 10, 10, 10, 10, 5, totalling 100. That
        ' keeps the vertical borders of captions, lines, notes, references, advances and closing
        ' row aligned, so any new row type must repeat those widths. Errors are logged and
        ' swallowed.
        Dim RowRighe As Table.IRow

        Dim CellRighe As Table.ICell

        Dim TableRighe As Table.ITable
        Dim RowDatiRiga As Table.IRow
        Dim CellDatiRiga As Table.ICell

        Dim TestoDati As Text.IText
        Try
            'aggiungo una riga principale nella tabella
            RowRighe = TablePrincipale.AddRow

            'prima cella con dati fattura------------------------------
            CellRighe = RowRighe.AddCell

            'inserisco tabella interna
            TableRighe = CellRighe.AddTable
            ' Vertical spacing 3 separates the lines table from the header grids above it, and the
            ' top border starts its outline.
            TableRighe.Spacings.Vertical = 3
            TableRighe.Borders.Top = New Border(Graphics.Pens.Black)

            'intestazione
            Call PDF_Body_Dati_RigheDoc_Header(TableRighe)

            'dati
            Call PDF_Body_DatiDoc_RigheDoc_Dati(DBData, TableRighe, TestataFattura, ListaImponibili, Intestatario, ObjCausale)

            'divider
            Call PDF_Body_Divider(TableRighe)

            'riga di chiusura
            RowDatiRiga = TableRighe.AddRow
            ' The closing row has no text. Its seven cells draw the bottom borders of all columns,
            ' so the lines table ends with a closed grid.
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(50)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            Dim GroupTotaliRow As IGroup = CellDatiRiga.AddGroup()
            ' A stretcher with Clearance 55 is the only content of this row and governs how much
            ' vertical space the empty bordered row takes after the last line.
            Dim Space As IStretcher = GroupTotaliRow.AddStretcher
            Space.Clearance = 55

            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(5)
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(5)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - dettaglio documento-----------------------------------------
    Private Sub PDF_Body_Dati_RigheDoc_Header(ByRef TablePrincipale As Table.ITable)
        ' Defines the repeated header of the lines table: one cell holding a zero-spacing table
        ' with seven captions on a colored background. Their widths are 50, 5, 10, 10, 10, 10, 5,
        ' matching the data rows. Only "um" is fixed text; the other captions come from the
        ' dictionary, with Italian fallbacks.
        Dim StileTesto As Text.Style
        Dim ColoreSfondo As Siberix.Graphics.SolidColorBrush
        Dim RowDatiRiga As Table.IRow
        Dim CellDatiRiga As Table.ICell
        Dim TestoDati As Text.IText
        Try
            'definisco lo stile del testo
            StileTesto = New Text.Style(New Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' One background brush built from explicit RGB components is shared by all seven
            ' caption cells.
            ColoreSfondo = New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(128, 191, 231))

            'si tratta di sfondo azzurro della testata!
            Dim RowHeader As Table.IHeader = TablePrincipale.Header

            Dim CellHeaderRiga As Siberix.Report.Table.ICell
            ' Repeat prints the captions again on each page the lines table continues on.
            RowHeader.Repeat = True
            'row contiene a sua volta table senza bordi
            CellHeaderRiga = RowHeader.AddCell
            Dim TableHeader = CellHeaderRiga.AddTable
            ' Zero spacing lets the caption borders meet the borders of the data rows below.
            TableHeader.Spacings.All = 0

            RowDatiRiga = TableHeader.AddRow
            ' Only this first caption cell draws a left border, as do the first cells of every
            ' data row.
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Background.Brush = ColoreSfondo
            CellDatiRiga.Width = New RelativeWidth(50)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StileTesto
            If Me.Language.ContainsKey("htpdoc_articolo") Then
                TestoDati.AddContent(Me.Language("htpdoc_articolo"))
            Else
                TestoDati.AddContent("articolo")
            End If

            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Background.Brush = ColoreSfondo
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(5)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileTesto
            TestoDati.AddContent("um")

            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Background.Brush = ColoreSfondo
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileTesto
            If Me.Language.ContainsKey("htpdoc_quantita") Then
                TestoDati.AddContent(Me.Language("htpdoc_quantita"))
            Else
                TestoDati.AddContent("quantità")
            End If

            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Background.Brush = ColoreSfondo
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileTesto
            If Me.Language.ContainsKey("htpdoc_prezzo") Then
                TestoDati.AddContent(Me.Language("htpdoc_prezzo"))
            Else
                TestoDati.AddContent("prezzo")
            End If

            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Background.Brush = ColoreSfondo
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileTesto
            If Me.Language.ContainsKey("htpdoc_sconti") Then
                TestoDati.AddContent(Me.Language("htpdoc_sconti"))
            Else
                TestoDati.AddContent("sconti")
            End If

            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Background.Brush = ColoreSfondo
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileTesto
            If Me.Language.ContainsKey("htpdoc_importonetto") Then
                TestoDati.AddContent(Me.Language("htpdoc_importonetto"))
            Else
                TestoDati.AddContent("importo netto")
            End If

            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Background.Brush = ColoreSfondo
            CellDatiRiga.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(5)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileTesto
            If Me.Language.ContainsKey("htpdoc_iva") Then
                TestoDati.AddContent(Me.Language("htpdoc_iva"))
            Else
                TestoDati.AddContent("iva")
            End If
            RowHeader.Repeat = True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - dati documento - riferimenti ddt
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal ChiaveDDT As Integer)
        ' Prints one bold italic row, "label: number del date", for the delivery note linked to
        ' the invoice lines that follow, plus six empty bordered cells that keep the seven-column
        ' grid. The lines loop calls it each time a new positive DDT key appears. The DDT header
        ' is read through a new FunzioniDDTVendita on the company connection.
        Try
            'tabelle
            Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Me.Login)

            'oggetti
            Dim ObjTestataDDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita = New PWKernel.FunzioniDDTVendita.TestataDDTVendita

            ObjTestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, ChiaveDDT)
            ' A key with no header throws before any row is added. The local Catch logs it, so a
            ' missing DDT produces no reference row and the lines continue.
            If ObjTestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita")

            'definisco gli stili
            Dim StileTestoNota As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Setting Bold on the italic font gives bold italic text for the reference.
            StileTestoNota.Font.Bold = True
            Dim RowDatiRiga As Table.IRow
            Dim CellDatiRiga As Table.ICell
            Dim TestoDati As Text.IText
            ' The first cell gets extra top padding of 8, so the reference stands apart from the
            ' line above it.
            RowDatiRiga = Table.AddRow
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(50)
            CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Paddings.Top = 8
            CellDatiRiga.Paddings.Bottom = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StileTestoNota
            Dim TestoNota As String = ""
            If Me.Language.ContainsKey("htpdoc_riferimentiddt") Then
                TestoNota = Me.Language("htpdoc_riferimentiddt")
            Else
                TestoNota = "Nostra DDT"
            End If
            ' The translated label, a colon, the DDT number and the translated "del" word are
            ' joined with spaces, in that order.
            TestoNota = TestoNota & ": "
            TestoNota = TestoNota & " " & ObjTestataDDT.NumeroDDT & " "
            If Me.Language.ContainsKey("htpdoc_del") Then
                TestoNota &= Me.Language("htpdoc_del")
            Else
                TestoNota &= "Del"
            End If
            ' DataDDT is parsed strictly as yyyyMMdd and printed as dd/MM/yyyy. It is not checked
            ' with IsDate first, unlike the header date.
            TestoNota &= " " & Date.ParseExact(ObjTestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            TestoDati.AddContent(TestoNota)

            'prima cella
            CellDatiRiga = RowDatiRiga.AddCell
            ' The remaining six cells carry empty text and right borders only, and repeat the
            ' caption widths.
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(5)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent(" ")

            'seconda cella
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

            'terza cella
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

            'quarta cella
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

            'cella importo
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

            'ultima colonna
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(5)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - dati documento - riferimenti (commerciale)
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(ByRef Table As Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        ' Prints an italic row, "Riferimenti: text del date", before a line whose reference or
        ' reference date differs from the previous line. It uses the same seven-column layout,
        ' with text only in the first cell. The label is translated, but the " del " connector is
        ' fixed text.
        Try
            'definisco gli stili
            Dim StileTestoNota As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim RowDatiRiga As Table.IRow
            Dim CellDatiRiga As Table.ICell
            Dim TestoDati As Text.IText
            RowDatiRiga = Table.AddRow
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(50)
            CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Paddings.Top = 8
            CellDatiRiga.Paddings.Bottom = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StileTestoNota
            Dim TestoNota As String = ""
            If Me.Language.ContainsKey("htpdoc_riferimenti") Then
                TestoNota = Me.Language("htpdoc_riferimenti")
            Else
                TestoNota = "Riferimenti"
            End If
            ' The label and colon are always written, whatever the reference holds.
            TestoNota = TestoNota & ": "
            ' With a blank Riferimenti, only "label: " is printed. This happens, for example, when
            ' a line with a reference is followed by one without.
            If If(RigaFattura.Riferimenti, "").Trim <> "" Then
                TestoNota &= RigaFattura.Riferimenti
                TestoNota &= " "
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    ' The date part appears only when Utility.IsDate accepts DataRiferimenti; it
                    ' is then parsed as yyyyMMdd and shown as dd/MM/yyyy.
                    TestoNota &= " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If
            TestoDati.AddContent(TestoNota)

            'prima cella
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(5)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent(" ")

            'seconda cella
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

            'terza cella
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

            'quarta cella
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

            'quinta cella
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(10)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

            'cella iva
            CellDatiRiga = RowDatiRiga.AddCell
            CellDatiRiga.Width = New RelativeWidth(5)
            CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
            CellDatiRiga.Paddings.Vertical = 3
            CellDatiRiga.Paddings.Horizontal = 3
            CellDatiRiga.Alignment.Vertical = Alignment.Near
            TestoDati = CellDatiRiga.AddText
            TestoDati.Alignment.Horizontal = Alignment.Right
            TestoDati.Style = StileTestoNota
            TestoDati.AddContent("")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - dati documento - Dati---------------------------------------
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal ObjCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita)
        'stili
        Dim StileTesto As Text.Style
        Dim StileDatiPiccoli As Text.Style
        'righe
        Dim RowDatiRiga As Table.IRow
        Dim CellDatiRiga As Table.ICell
        Dim TestoDati As Text.IText
        'oggetti
        Dim ObjProdotto As PWKernel.FunzioniProdotti.Prodotto

        ' Fills the lines table in four passes. First come header notes positioned TESTATA, then
        ' the invoice lines with their DDT, reference and note rows. Then come notes positioned
        ' FONDO, and finally one row per advance payment read from dt_fatven_acco. Every row uses
        ' the widths 50, 5, 10, 10, 10, 10, 5 with right borders, and its first cell also draws
        ' the left border. Errors are logged and swallowed, so a failure skips the remaining
        ' passes while the caller still adds the divider and closing row.
        Try
            ' FunzioniProdotti is built with the same login as the other helpers.
            Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Me.Login)

            'definisco lo stile del testo
            StileTesto = New Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            'prima di stampare le righe devo eventualmente vedere le note
            Dim ListaNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, TestataFattura.Chiave, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloPostNote, PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteInFattura)
            ' The note list is read once, as post notes meant for the invoice, and scanned twice:
            ' here for POSIZIONE TESTATA, and after the lines for POSIZIONE FONDO. In both scans a
            ' note also needs its FATTURA field to read "true" (trimmed, case-insensitive).
            For Each ObjNota As PWKernel.FunzioniCommenti.Nota In ListaNote
                'verifico se è la nota da stampare qui
                If (ObjNota.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (ObjNota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    'stampo la nota da stampare
                    RowDatiRiga = Table.AddRow
                    ' Note rows carry text only in the first cell; the other six cells exist for
                    ' the borders.
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Width = New RelativeWidth(50)
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Paddings.Horizontal = 3
                    CellDatiRiga.Alignment.Vertical = Alignment.Near
                    TestoDati = CellDatiRiga.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = StileTesto
                    TestoDati.AddContent(ObjNota.Nota)

                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(5)

                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)

                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Width = New RelativeWidth(5)
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                End If
            Next

            'scorro le righe del dettaglio
            Dim UltimaDescrizione As String = ""
            ' These trackers hold the previous line's DDT key (as text, in UltimaDescrizione), its
            ' reference and its reference date. A DDT or reference row is printed only when the
            ' value changes from one line to the next.
            Dim UltimoRifDistinta As String = ""
            Dim UltimoRiferimento As String = ""
            Dim UltimaDataRif As Integer = 0

            ' Lines are printed in the order the kernel returns them, each with all its notes
            ' attached (ModalitaRestituzioneNota.Tutte). Grouping under DDT and reference rows
            ' relies on that order.
            Dim ListaRighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, TestataFattura.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Tutte, "", "")
            For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                'stampo l'eventuale ddt, nel caso faccio anche il riferimento
                If UltimaDescrizione <> Riga.ChiaveDDT.ToString Then
                    ' The tracker is updated even for key 0. Keys 5, 0, 5 therefore print the DDT
                    ' reference twice, while 5, 5, 7 print it before the first and the third line.
                    UltimaDescrizione = Riga.ChiaveDDT.ToString
                    ' Zero means the line has no delivery note. The string key is converted
                    ' implicitly to the integer parameter of the DDT builder.
                    If Integer.Parse(UltimaDescrizione) > 0 Then
                        Call PDF_Body_DatiDoc_RigheDoc_Dati_RiferimentiDDT(DBData, Table, UltimaDescrizione)
                    End If
                End If

                'stampo il riferimento alla fattura (se cliccato)
                If Riga.Riferimenti <> UltimoRiferimento OrElse Riga.DataRiferimenti <> UltimaDataRif Then
                    'se il riferimento è cambiato stampo gli estremi
                    Call PDF_Body_DatiDoc_RigheDoc_Dati_Riferimenti(Table, Riga)
                End If
                ' Trackers are updated after the comparison. Starting from "" and 0, the first
                ' line gets a reference row only if it has a non-empty reference or a non-zero
                ' reference date.
                UltimoRiferimento = Riga.Riferimenti
                UltimaDataRif = Riga.DataRiferimenti

                'dichiaro la riga
                RowDatiRiga = Table.AddRow
                'dichiaro il numero di celle
                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Width = New RelativeWidth(50)
                CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Paddings.Top = 5
                CellDatiRiga.Paddings.Horizontal = 3
                CellDatiRiga.Alignment.Vertical = Alignment.Near
                TestoDati = CellDatiRiga.AddText
                TestoDati.Alignment.Horizontal = Alignment.Left
                TestoDati.Style = StileTesto
                ' Description cell: DatiAperti and Prodotto lines show "code - description", while
                ' Commento, Omaggio and TestoDistinta show the description alone. Any other type
                ' leaves the cell without text.
                Select Case Riga.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.DatiAperti, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                        TestoDati.AddContent(Riga.Prodotto & " - " & Riga.DescrizioneProdotto)
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Commento, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio, TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoDistinta
                        TestoDati.AddContent(Riga.DescrizioneProdotto)
                End Select

                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Width = New RelativeWidth(5)
                CellDatiRiga.Paddings.Top = 5
                CellDatiRiga.Paddings.Horizontal = 3
                CellDatiRiga.Alignment.Vertical = Alignment.Near
                ' The unit of measure is printed only for DatiAperti and Omaggio lines. The cell
                ' itself is created for every line, so the grid stays intact.
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DatiAperti OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                    TestoDati = CellDatiRiga.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Center
                    TestoDati.Style = StileTesto
                    TestoDati.AddContent(Riga.UnitaMisura)
                End If

                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Width = New RelativeWidth(10)
                CellDatiRiga.Paddings.Top = 5
                CellDatiRiga.Paddings.Horizontal = 3
                CellDatiRiga.Alignment.Vertical = Alignment.Near
                ' Quantity, with two decimals, is printed for every type except TestoDistinta,
                ' comment lines included.
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoDistinta Then
                    TestoDati = CellDatiRiga.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Right
                    TestoDati.Style = StileTesto
                    TestoDati.AddContent(Riga.Quantita.ToString("N2"))
                End If

                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Width = New RelativeWidth(10)
                CellDatiRiga.Paddings.Top = 5
                CellDatiRiga.Paddings.Horizontal = 3
                CellDatiRiga.Alignment.Vertical = Alignment.Near
                TestoDati = CellDatiRiga.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = StileTesto
                ' Price uses five decimals, so 1.5 prints as 1.50000 with the culture's
                ' separators.
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoDistinta Then TestoDati.AddContent(Riga.Prezzo.ToString("N5"))

                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Width = New RelativeWidth(10)
                CellDatiRiga.Paddings.Top = 5
                CellDatiRiga.Paddings.Horizontal = 3
                CellDatiRiga.Alignment.Vertical = Alignment.Near
                TestoDati = CellDatiRiga.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = StileTesto
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoDistinta Then
                    Dim TestoSconto As String = ""
                    ' Only non-zero discounts are listed, joined by commas. Sconto1 10, Sconto2 0
                    ' and Sconto3 5 give two percentages, 10 then 5, each in the culture's N
                    ' format followed by %.
                    If Riga.Sconto1 <> 0 Then TestoSconto &= Riga.Sconto1.ToString("N") & "%"
                    If Riga.Sconto2 <> 0 Then TestoSconto &= If(TestoSconto = "", "", ",") & Riga.Sconto2.ToString("N") & "%"
                    If Riga.Sconto3 <> 0 Then TestoSconto &= If(TestoSconto = "", "", ",") & Riga.Sconto3.ToString("N") & "%"
                    TestoDati.AddContent(TestoSconto)
                End If

                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Width = New RelativeWidth(10)
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Paddings.Top = 5
                CellDatiRiga.Paddings.Horizontal = 3
                CellDatiRiga.Alignment.Vertical = Alignment.Near
                TestoDati = CellDatiRiga.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = StileTesto
                'gestione note di variazione fiscale
                If ObjCausale.InvertiImportoImposta Then
                    ' When the causale has InvertiImportoImposta set, every line's net amount
                    ' prints as zero in N format instead of VaTot, whatever the line type.
                    TestoDati.AddContent(Math.Round(0, 2).ToString("N"))
                Else
                    ' Otherwise VaTot is rounded to two decimals before formatting; TestoDistinta
                    ' lines leave the cell empty.
                    If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoDistinta Then TestoDati.AddContent(Math.Round(Riga.VaTot, 2).ToString("N"))
                End If

                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Width = New RelativeWidth(5)
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Paddings.Top = 5
                CellDatiRiga.Paddings.Horizontal = 3
                CellDatiRiga.Alignment.Vertical = Alignment.Near
                TestoDati = CellDatiRiga.AddText
                TestoDati.Alignment.Horizontal = Alignment.Center
                TestoDati.Style = StileTesto
                ' The VAT code is shown as a raw code; descriptions appear only in the totals VAT
                ' block. Right after the row, the line's own notes are added below it.
                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TestoDistinta Then TestoDati.AddContent(Riga.CodiceIva)

                'verifico se ci sono note da riportare sotto la riga
                Call PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(DBData, Table, Riga)
            Next

            'scorro le note dopo le righe
            Dim PrimaNota As Boolean = True
            ' Second scan of the same note list, this time for POSIZIONE FONDO. PrimaNota gives
            ' only the first of these notes a 50-unit top padding, which separates the closing
            ' notes from the last line.
            For Each ObjNota As PWKernel.FunzioniCommenti.Nota In ListaNote
                'verifico se è la nota da stampare qui
                If (ObjNota.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (ObjNota.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    'stampo la nota da stampare
                    RowDatiRiga = Table.AddRow
                    ' KeepSolid keeps each closing note row in one piece instead of splitting it
                    ' across a page break.
                    RowDatiRiga.KeepSolid = True
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Width = New RelativeWidth(50)
                    CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    If PrimaNota Then
                        CellDatiRiga.Paddings.Top = 50
                        CellDatiRiga.Paddings.Bottom = 3
                        PrimaNota = False
                    Else
                        CellDatiRiga.Paddings.Vertical = 3
                    End If
                    CellDatiRiga.Paddings.Horizontal = 3
                    CellDatiRiga.Alignment.Vertical = Alignment.Near
                    TestoDati = CellDatiRiga.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = StileTesto
                    TestoDati.AddContent(ObjNota.Nota)

                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(5)

                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Paddings.Vertical = 3
                    CellDatiRiga.Width = New RelativeWidth(5)
                End If
            Next


            'verifico la presenza di acconti pagati (devo stamparli)
            'apro un datareader per leggere la tabella degli acconti
            Dim SqlStringAccLetti As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
            ' Advances are read directly with a parameterized query on the invoice key. ODBC
            ' placeholders are positional, so the parameter name is only a label.
            Dim OdbcComandoAccLetti = New Odbc.OdbcCommand(SqlStringAccLetti, DBData)
            ' The same table is summed again in the totals block, where the advances reduce the
            ' recalculated installments.
            OdbcComandoAccLetti.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
            Dim OdbcDataAdapterAccLetti = New Odbc.OdbcDataAdapter(OdbcComandoAccLetti)
            Dim DataTableAccLetti As New DataTable
            OdbcDataAdapterAccLetti.Fill(DataTableAccLetti)
            ' One row per advance. DATA is parsed as yyyyMMdd and VALORE as a decimal; a value
            ' that does not parse throws and ends this pass.
            For Each Row In DataTableAccLetti.Rows
                RowDatiRiga = Table.AddRow
                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Width = New RelativeWidth(50)
                CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Paddings.Vertical = 3
                CellDatiRiga.Paddings.Horizontal = 3
                CellDatiRiga.Alignment.Vertical = Alignment.Near
                TestoDati = CellDatiRiga.AddText
                TestoDati.Alignment.Horizontal = Alignment.Left
                TestoDati.Style = StileTesto
                ' The advance text is fixed Italian and ignores the dictionary. The amount uses
                ' the N format, with no currency code.
                TestoDati.AddContent("Già pagato con acconto in data " & Date.ParseExact(Row("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Row("VALORE")).ToString("N"))

                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Paddings.Vertical = 3
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Width = New RelativeWidth(5)
                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Paddings.Vertical = 3
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Width = New RelativeWidth(10)
                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Paddings.Vertical = 3
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Width = New RelativeWidth(10)
                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Paddings.Vertical = 3
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Width = New RelativeWidth(10)
                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Paddings.Vertical = 3
                CellDatiRiga.Width = New RelativeWidth(10)
                CellDatiRiga = RowDatiRiga.AddCell
                CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                CellDatiRiga.Paddings.Vertical = 3
                CellDatiRiga.Width = New RelativeWidth(5)
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - dati documento - Dati - riga dettagliata
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_RigaDettagliata(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura)
        ' Appends, under one invoice line, a row for each of its notes whose RIPORTASUFATTURA
        ' field reads "true", skipping notes of type NotaCommesse. The note text sits in the first
        ' cell in 7-point italic, indented 8, and the six other cells only repeat the column
        ' borders.
        Dim StileCell As Text.Style
        Try
            'stile
            StileCell = New Text.Style(New Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim TestoDati As Siberix.Report.Text.IText
            Dim RowDatiRiga As Siberix.Report.Table.IRow
            Dim CellDatiRiga As Siberix.Report.Table.ICell

            'verifico se ci sono delle note "riporta su fattura"
            For Each ObjNota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote
                ' TIPONOTA is prefixed with "0", so an empty value becomes "0". The comparison
                ' with the enum value then converts the text to a number; for example, "3" becomes
                ' "03", which compares as 3.
                If (ObjNota.CampiCodice("RIPORTASUFATTURA") & "").ToString.Trim.ToLower = "true" AndAlso ("0" & ObjNota.CampiCodice("TIPONOTA")).Trim <> PWKernel.FunzioniCommenti.TipoNota.NotaCommesse Then
                    RowDatiRiga = Table.AddRow
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Width = New RelativeWidth(50)
                    CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Paddings.Right = 3
                    ' Left padding 8, larger than the 3 used by line rows, indents line notes
                    ' under their line.
                    CellDatiRiga.Paddings.Left = 8
                    CellDatiRiga.Alignment.Vertical = Alignment.Near
                    TestoDati = CellDatiRiga.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = StileCell
                    ' AddRichContent interprets markup in the note text, unlike the plain
                    ' AddContent used for the TESTATA and FONDO notes.
                    TestoDati.AddRichContent(ObjNota.Nota)

                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(5)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(5)
                End If
            Next


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - dati documento - Dati - tariffa doganale
    Private Sub PDF_Body_DatiDoc_RigheDoc_Dati_TariffaDogonale(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi, ByVal Prodotto As PWKernel.FunzioniProdotti.Prodotto, ByVal Referenza As PWKernel.FunzioniProdotti.ReferenzaProdotto)
        ' Applies only when the holder's Nazione is not 82 and the line is of type DatiAperti. It
        ' then adds a row with the customs tariff under the line. The reference's tariff is used
        ' when the reference has a positive key and a non-blank tariff; otherwise the product's
        ' tariff is used; otherwise nothing is added. The row keeps the seven-column layout, with
        ' text only in the first cell.
        Dim StileCell As Text.Style
        Try
            'per i clienti esteri stampo la tariffa doganale sotto la riga
            If Intestatario.Nazione <> 82 AndAlso RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DatiAperti Then
                'stile
                StileCell = New Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
                Dim RowDatiRiga As Siberix.Report.Table.IRow
                Dim CellDatiRiga As Siberix.Report.Table.ICell
                Dim TestoDati As Siberix.Report.Text.IText

                'prima verifico la reference, poi il prodotto
                If Referenza.Chiave > 0 AndAlso If(Referenza.TariffaDoganale, "").Trim <> "" Then
                    ' Left padding 10 indents the tariff slightly more than line notes.
                    RowDatiRiga = Table.AddRow
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Width = New RelativeWidth(50)
                    CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Paddings.Right = 3
                    CellDatiRiga.Paddings.Left = 10
                    CellDatiRiga.Alignment.Vertical = Alignment.Near
                    TestoDati = CellDatiRiga.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = StileCell
                    TestoDati.AddContent("customs tariff: " & Referenza.TariffaDoganale)

                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(5)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(5)
                ElseIf If(Prodotto.TariffaDoganale, "").Trim <> "" Then
                    RowDatiRiga = Table.AddRow
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Width = New RelativeWidth(50)
                    CellDatiRiga.Borders.Left = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Paddings.Right = 3
                    CellDatiRiga.Paddings.Left = 10
                    CellDatiRiga.Alignment.Vertical = Alignment.Near
                    TestoDati = CellDatiRiga.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = StileCell
                    TestoDati.AddContent("customs tariff " & Prodotto.TariffaDoganale)

                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(5)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(10)
                    CellDatiRiga = RowDatiRiga.AddCell
                    CellDatiRiga.Borders.Right = New Border(Graphics.Pens.Black)
                    CellDatiRiga.Width = New RelativeWidth(5)
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'stampa in pdf - corpo pagina---------------------------------------------
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Table.ITable)
        ' Defines the divider of the lines table: a zero-spacing inner table with a top rule and a
        ' centered, fixed Italian text announcing that the table continues on the next page.
        Dim StileTesto As Text.Style
        Dim RowDati As Table.IRow
        Dim CellDati As Table.ICell
        Dim TestoDati As Text.IText
        Dim TableDiplay As Table.ITable
        Dim RowTableDisplay As Table.IRow
        Dim CellTableDisplay As Table.ICell

        Try
            'definisco lo stile del testo
            StileTesto = New Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' The divider belongs to the table and is placed by the report engine, so it appears
            ' only where the table flows onto another page.
            Dim Divider As Table.IDivider = TablePrincipale.Divider()
            Divider.Inner = True
            CellDati = Divider.AddCell()
            TableDiplay = CellDati.AddTable()
            TableDiplay.Spacings.All = 0
            TableDiplay.Paddings.All = 0
            RowTableDisplay = TableDiplay.AddRow()
            CellTableDisplay = RowTableDisplay.AddCell()
            CellTableDisplay.Borders.Top = New Border(Graphics.Pens.Black)
            CellTableDisplay.Alignment.Vertical = Alignment.Near
            TestoDati = CellTableDisplay.AddText()
            TestoDati.Style = StileTesto
            TestoDati.Alignment = TextAlignment.Center
            ' This text does not use the dictionary, so English reports show it in Italian.
            TestoDati.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - footer tabella
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Delegates the totals row to PDF_Body_TabellaFooter_TotaleFattura. Anything that escapes
        ' that call is logged here without rethrowing, so the report is still published.
        Dim StileDatiBold As Text.Style
        Dim StileDati As Text.Style
        Try
            'definisco lo stile del testo
            StileDatiBold = New Text.Style(New Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileDati = New Text.Style(New Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)

            'creo la tabella che conterrà il footer della fattura
            Call PDF_Body_TabellaFooter_TotaleFattura(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'corpo pagina - footer tabella - totale fattura
    Private Sub PDF_Body_TabellaFooter_TotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Appends the totals row to the outer table with four blocks by relative width: VAT
        ' summary 45, installments 30, total caption 10 and total amount 15 (100 in all). VAT rows
        ' come from the stored VAT summary of the invoice. Installments come from saved due dates,
        ' or, when none are saved, from a fresh calculation reduced by advances. Errors are logged
        ' and swallowed, leaving whatever blocks were already added.
        Dim StileDatiTot As Text.Style
        Dim StileDatiTot2 As Text.Style
        Dim StileDatiImposteHeader As Text.Style
        Dim StileDatiRata As Text.Style
        Dim RowTotale As Table.IRow
        Dim CellTotale As Table.ICell
        Dim TestoDati As Text.IText

        Try
            'definisco lo stile del testo
            StileDatiTot = New Text.Style(New Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileDatiTot2 = New Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            StileDatiImposteHeader = New Text.Style(New Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            StileDatiRata = New Text.Style(New Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            'iniziamo secondo blocco
            RowTotale = Table.AddRow
            RowTotale.Height = New FixedHeight(50)

            'creo la colonna degli imponibili e iva
            CellTotale = RowTotale.AddCell
            ' First block: the VAT summary, bordered on top, left and bottom. The next block's
            ' left border closes it on the right.
            CellTotale.Width = New RelativeWidth(45)
            CellTotale.Borders.Top = New Border(Graphics.Pens.Black)
            CellTotale.Borders.Left = New Border(Graphics.Pens.Black)
            CellTotale.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            ' Far vertical alignment anchors each inner table to the bottom of its cell, so short
            ' lists rest on the bottom border.
            CellTotale.Alignment.Vertical = Alignment.Far
            Dim TableTotale As Siberix.Report.Table.ITable
            Dim RowTableTotale As Siberix.Report.Table.IRow
            Dim CellTableTotale As Siberix.Report.Table.ICell
            TableTotale = CellTotale.AddTable
            RowTableTotale = TableTotale.AddRow
            'prima riga - header
            CellTableTotale = RowTableTotale.AddCell
            CellTableTotale.Paddings.Vertical = 1
            CellTableTotale.Paddings.Horizontal = 1
            ' The caption row is split 50/25/25, while the value rows below are 50/25/5/20. The
            ' tax caption therefore spans the spacer cell plus the tax cell.
            CellTableTotale.Width = New RelativeWidth(50)
            TestoDati = CellTableTotale.AddText
            TestoDati.Style = StileDatiImposteHeader
            If Me.Language.ContainsKey("htpdoc_iva") Then
                TestoDati.AddContent(Me.Language("htpdoc_iva"))
            Else
                TestoDati.AddContent("iva")
            End If
            CellTableTotale = RowTableTotale.AddCell
            CellTableTotale.Paddings.Vertical = 1
            CellTableTotale.Paddings.Horizontal = 1
            CellTableTotale.Width = New RelativeWidth(25)
            TestoDati = CellTableTotale.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileDatiImposteHeader
            If Me.Language.ContainsKey("htpdoc_imponibile") Then
                TestoDati.AddContent(Me.Language("htpdoc_imponibile"))
            Else
                TestoDati.AddContent("imponibile")
            End If
            CellTableTotale = RowTableTotale.AddCell
            CellTableTotale.Paddings.Vertical = 1
            CellTableTotale.Paddings.Horizontal = 1
            CellTableTotale.Width = New RelativeWidth(25)
            TestoDati = CellTableTotale.AddText
            TestoDati.Alignment.Horizontal = Alignment.Center
            TestoDati.Style = StileDatiImposteHeader
            If Me.Language.ContainsKey("htpdoc_imposta") Then
                TestoDati.AddContent(Me.Language("htpdoc_imposta"))
            Else
                TestoDati.AddContent("imposta")
            End If

            ' NumeroImposte counts the VAT rows written; it is used below to pad the block with
            ' blank rows.
            Dim NumeroImposte As Integer = 0

            'altre note dichiarando il tipo esenzione iva
            Dim ElencoIVA As ArrayList = Me.FunzioniFattureVendita.RecuperaListaCoGeImposteFat(DBData, TestataFattura.Chiave)
            ' RecuperaListaCoGeImposteFat returns the VAT summary entries of the invoice. Nothing
            ' or an empty list writes no VAT rows and leaves all the space to padding.
            If Not ElencoIVA Is Nothing AndAlso ElencoIVA.Count > 0 Then
                For Each ImpostaIVA As PWKernel.FunzioniFattureVendita.CoGeImposteFat In ElencoIVA
                    NumeroImposte += 1
                    'scrivo la riga
                    RowTableTotale = TableTotale.AddRow
                    'cella con descrizione e aliquota iva
                    CellTableTotale = RowTableTotale.AddCell
                    CellTableTotale.Paddings.Vertical = 1
                    CellTableTotale.Paddings.Horizontal = 1
                    CellTableTotale.Width = New RelativeWidth(50) 'new fisso con i che sommati danno 100 
                    TestoDati = CellTableTotale.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = StileDatiTot2
                    ' DESCRIZIONEAGGIUNTIVA of the VAT code in an_assogiva decides the layout.
                    ' When present, the cell shows "code - extra text", a rich-content line break,
                    ' then the standard DESCRIZIONE. Otherwise it shows one plain line, "code -
                    ' description".
                    Dim DescrizioneIva As String = Utility.GetCodeValue(DBData, "an_assogiva", ImpostaIVA.CodIva, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""
                    If If(DescrizioneIva, "").Trim <> "" Then
                        TestoDati.AddRichContent(ImpostaIVA.CodIva & " - " & DescrizioneIva & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", ImpostaIVA.CodIva, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        TestoDati.AddContent(ImpostaIVA.CodIva & " - " & Utility.GetCodeValue(DBData, "an_assogiva", ImpostaIVA.CodIva, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    End If
                    'cella totale imponibile
                    CellTableTotale = RowTableTotale.AddCell
                    CellTableTotale.Paddings.Vertical = 1
                    CellTableTotale.Paddings.Horizontal = 1
                    CellTableTotale.Width = New RelativeWidth(25) 'new fisso con i che sommati danno 100 
                    TestoDati = CellTableTotale.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Right
                    TestoDati.Style = StileDatiTot2
                    ' Taxable amount and tax both use the N format, with separators following the
                    ' culture.
                    TestoDati.AddContent(ImpostaIVA.Importo.ToString("N"))
                    'cella spaziatura
                    CellTableTotale = RowTableTotale.AddCell
                    CellTableTotale.Paddings.Vertical = 1
                    CellTableTotale.Paddings.Horizontal = 1
                    ' The 5-wide spacer holds a single space, so the tax amount lines up under the
                    ' right part of its 25-wide caption.
                    CellTableTotale.Width = New RelativeWidth(5) 'new fisso con i che sommati danno 100 
                    TestoDati = CellTableTotale.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = StileDatiTot2
                    TestoDati.AddContent(" ")
                    'cella con imposta
                    CellTableTotale = RowTableTotale.AddCell
                    CellTableTotale.Paddings.Vertical = 1
                    CellTableTotale.Paddings.Horizontal = 1
                    CellTableTotale.Width = New RelativeWidth(20) 'new fisso con i che sommati danno 100 
                    TestoDati = CellTableTotale.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Right
                    TestoDati.Style = StileDatiTot2
                    TestoDati.AddContent(ImpostaIVA.Imposta.ToString("N"))
                Next
            End If

            'ripristino le dimensioni della tabella - faccio in modo che abbia sempre 3 righe come gli altri dati che sono a sinistra
            If NumeroImposte < 3 Then
                ' The padding loop runs from NumeroImposte to 3 inclusive. With one VAT row it
                ' adds three blank full-width rows (i = 1, 2, 3), with none it adds four, with two
                ' it adds two, and with three or more it adds none.
                For i = NumeroImposte To 3
                    RowTableTotale = TableTotale.AddRow
                    'cella con descrizione e aliquota iva
                    CellTableTotale = RowTableTotale.AddCell
                    CellTableTotale.Paddings.Vertical = 1
                    CellTableTotale.Paddings.Horizontal = 1
                    CellTableTotale.Width = New RelativeWidth(100) 'new fisso con i che sommati danno 100 
                    TestoDati = CellTableTotale.AddText
                    TestoDati.Alignment.Horizontal = Alignment.Left
                    TestoDati.Style = StileDatiTot2
                    TestoDati.AddContent(" ")
                Next
            End If

            'verifico se il documento include una frase di esenzione
            Dim TipoEsenzione As PWKernel.FunzioniElementi.DichiarazioneEsenzione
            ' A positive EsenzioneIva key loads the exemption declaration. When its Codice is
            ' positive, its Nota is printed as a full-width row under the VAT rows.
            If TestataFattura.EsenzioneIva > 0 Then
                TipoEsenzione = Me.FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIva)
            ElseIf TestataFattura.EsenzioneIva = -1 Then
            End If
            'scrivo la frase
            If TipoEsenzione.Codice > 0 Then
                'scrivo la riga
                RowTableTotale = TableTotale.AddRow
                'cella con descrizione e aliquota iva
                CellTableTotale = RowTableTotale.AddCell
                CellTableTotale.Paddings.Vertical = 1
                CellTableTotale.Paddings.Horizontal = 1
                CellTableTotale.Width = New RelativeWidth(100)
                TestoDati = CellTableTotale.AddText
                TestoDati.Alignment.Horizontal = Alignment.Left
                TestoDati.Style = StileDatiTot2
                TestoDati.AddContent(TipoEsenzione.Nota)
            End If

            '2. riquadro ALTRE INFO
            CellTotale = RowTotale.AddCell
            ' Second block: the installment list, with a small caption and then up to three rows
            ' of two columns, each column 50 wide.
            CellTotale.Width = New RelativeWidth(30)
            CellTotale.Borders.Top = New Border(Graphics.Pens.Black)
            CellTotale.Borders.Left = New Border(Graphics.Pens.Black)
            CellTotale.Borders.Bottom = New Border(Graphics.Pens.Black)
            CellTotale.Paddings.Vertical = 1
            CellTotale.Paddings.Horizontal = 1
            CellTotale.Alignment.Vertical = Alignment.Far
            TableTotale = CellTotale.AddTable
            RowTableTotale = TableTotale.AddRow
            Dim ListaRate As ArrayList
            CellTableTotale = RowTableTotale.AddCell
            CellTableTotale.Paddings.Vertical = 1
            CellTableTotale.Paddings.Horizontal = 1
            CellTableTotale.Width = New RelativeWidth(100)
            TestoDati = CellTableTotale.AddText
            TestoDati.Alignment.Horizontal = Alignment.Left
            TestoDati.Style = StileDatiImposteHeader
            ' The caption uses the htpdoc_scadenze key, with the Italian word as fallback.
            If Me.Language.ContainsKey("htpdoc_scadenze") Then
                TestoDati.AddContent(Me.Language("htpdoc_scadenze"))
            Else
                TestoDati.AddContent("scadenze")
            End If
            Dim FunzioniModalitaPagamento As New PWKernel.FunzioniModalitaPagamento(Me.Login)

            'verifico se c'è un acconto da scalare
            Dim NumeroRata As Integer = 1
            Dim TotaleAccontoLetto As Decimal = 0
            ' With a non-positive invoice key, the installment block keeps only its caption.
            If TestataFattura.Chiave > 0 Then
                Dim SqlText As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA = ?"
                Dim Command = New Odbc.OdbcCommand(SqlText, DBData)
                Command.Parameters.AddWithValue("@CHIAVEFATTURA", TestataFattura.Chiave)
                ' SUM returns DBNull when the invoice has no advances, which leaves
                ' TotaleAccontoLetto at 0. Otherwise the result is converted implicitly to
                ' Decimal.
                Dim Result = Command.ExecuteScalar
                TotaleAccontoLetto = 0
                If Result IsNot DBNull.Value Then TotaleAccontoLetto = Result


                'in primo luogo recupero l'elenco delle scadenze salvate a database
                ListaRate = FunzioniFattureVendita.RecuperaListaScadenzeFattura(DBData, TestataFattura.Chiave)
                ' Saved due dates take precedence: when any exist, they are printed as stored,
                ' with Importo as the amount. The schedule is recalculated only when none are
                ' saved.
                If Not ListaRate Is Nothing AndAlso ListaRate.Count > 0 Then
                    'scrivo le prime due scadenze
                    If ListaRate.Count >= 1 Then
                        ' Layout: row k shows installment k in the left column and installment k+3
                        ' in the right column, or a blank cell. With 5 installments the rows read
                        ' (1,4), (2,5), (3,blank), and installments after the sixth are not
                        ' printed.
                        RowTableTotale = TableTotale.AddRow
                        CellTableTotale = RowTableTotale.AddCell
                        CellTableTotale.Paddings.Vertical = 1
                        CellTableTotale.Paddings.Horizontal = 1
                        CellTableTotale.Width = New RelativeWidth(50)
                        TestoDati = CellTableTotale.AddText
                        TestoDati.Alignment.Horizontal = Alignment.Left
                        TestoDati.Style = StileDatiRata
                        ' Each installment prints its due date, parsed as yyyyMMdd and shown as
                        ' dd/MM/yyyy, then three spaces and the amount in N format.
                        Dim PO As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ListaRate.Item(0)
                        TestoDati.AddContent(Date.ParseExact(PO.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & PO.Importo.ToString("N"))
                        'scrivo la seconda scadenza
                        If ListaRate.Count >= 4 Then
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            Dim PO1 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ListaRate.Item(3)
                            TestoDati.AddContent(Date.ParseExact(PO1.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & PO1.Importo.ToString("N"))
                        Else
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            TestoDati.AddContent(" ")
                        End If
                    End If
                    ' The second row pairs installment 2 with installment 5 and is added only when
                    ' at least two installments exist.
                    If ListaRate.Count >= 2 Then
                        RowTableTotale = TableTotale.AddRow
                        CellTableTotale = RowTableTotale.AddCell
                        CellTableTotale.Paddings.Vertical = 1
                        CellTableTotale.Paddings.Horizontal = 1
                        CellTableTotale.Width = New RelativeWidth(50)
                        TestoDati = CellTableTotale.AddText
                        TestoDati.Alignment.Horizontal = Alignment.Left
                        TestoDati.Style = StileDatiRata
                        Dim PO As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ListaRate.Item(1)
                        TestoDati.AddContent(Date.ParseExact(PO.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & PO.Importo.ToString("N"))
                        'scrivo la seconda scadenza
                        If ListaRate.Count >= 5 Then
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            Dim PO1 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ListaRate.Item(4)
                            TestoDati.AddContent(Date.ParseExact(PO1.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & PO1.Importo.ToString("N"))
                        Else
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            TestoDati.AddContent(" ")
                        End If
                    End If
                    ' The third row pairs installment 3 with installment 6 and is added only when
                    ' at least three installments exist.
                    If ListaRate.Count >= 3 Then
                        RowTableTotale = TableTotale.AddRow
                        CellTableTotale = RowTableTotale.AddCell
                        CellTableTotale.Paddings.Vertical = 1
                        CellTableTotale.Paddings.Horizontal = 1
                        CellTableTotale.Width = New RelativeWidth(50)
                        TestoDati = CellTableTotale.AddText
                        TestoDati.Alignment.Horizontal = Alignment.Left
                        TestoDati.Style = StileDatiRata
                        Dim PO As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ListaRate.Item(2)
                        TestoDati.AddContent(Date.ParseExact(PO.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & PO.Importo.ToString("N"))
                        'scrivo la seconda scadenza
                        If ListaRate.Count >= 6 Then
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            Dim PO1 As PWKernel.FunzioniFattureVendita.ScadenzaFatturaVendita = ListaRate.Item(5)
                            TestoDati.AddContent(Date.ParseExact(PO1.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & PO1.Importo.ToString("N"))
                        Else
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            TestoDati.AddContent(" ")
                        End If
                    End If
                Else
                    ' The recalculated schedule starts from the invoice date and payment mode. It
                    ' uses Totale reduced by the advances summed above, the tax total, and the
                    ' holder's financial attributes. For example, Totale 1000 with advances of 200
                    ' gives the schedule a taxable base of 800.
                    ListaRate = FunzioniModalitaPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - TotaleAccontoLetto, TestataFattura.TotaleImposte, Intestatario.AttributiFinanziari, 0, 0)
                    ' The same three-row, two-column layout and six-installment limit as the saved
                    ' schedule apply here.
                    If Not ListaRate Is Nothing AndAlso ListaRate.Count > 0 Then
                        'scrivo le prime due scadenze
                        If ListaRate.Count >= 1 Then
                            RowTableTotale = TableTotale.AddRow
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            Dim PO As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaRate.Item(0)
                            ' For recalculated installments the printed amount is ValoreRata plus
                            ' ValoreIva, whereas saved ones print Importo directly.
                            TestoDati.AddContent(Date.ParseExact(PO.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (PO.ValoreRata + PO.ValoreIva).ToString("N"))
                            'scrivo la seconda scadenza
                            If ListaRate.Count >= 4 Then
                                CellTableTotale = RowTableTotale.AddCell
                                CellTableTotale.Paddings.Vertical = 1
                                CellTableTotale.Paddings.Horizontal = 1
                                CellTableTotale.Width = New RelativeWidth(50)
                                TestoDati = CellTableTotale.AddText
                                TestoDati.Alignment.Horizontal = Alignment.Left
                                TestoDati.Style = StileDatiRata
                                Dim PO1 As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaRate.Item(3)
                                TestoDati.AddContent(Date.ParseExact(PO1.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (PO1.ValoreRata + PO1.ValoreIva).ToString("N"))
                            Else
                                CellTableTotale = RowTableTotale.AddCell
                                CellTableTotale.Paddings.Vertical = 1
                                CellTableTotale.Paddings.Horizontal = 1
                                CellTableTotale.Width = New RelativeWidth(50)
                                TestoDati = CellTableTotale.AddText
                                TestoDati.Alignment.Horizontal = Alignment.Left
                                TestoDati.Style = StileDatiRata
                                TestoDati.AddContent(" ")
                            End If
                        End If
                        If ListaRate.Count >= 2 Then
                            RowTableTotale = TableTotale.AddRow
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            Dim PO As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaRate.Item(1)
                            TestoDati.AddContent(Date.ParseExact(PO.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (PO.ValoreRata + PO.ValoreIva).ToString("N"))
                            'scrivo la seconda scadenza
                            If ListaRate.Count >= 5 Then
                                CellTableTotale = RowTableTotale.AddCell
                                CellTableTotale.Paddings.Vertical = 1
                                CellTableTotale.Paddings.Horizontal = 1
                                CellTableTotale.Width = New RelativeWidth(50)
                                TestoDati = CellTableTotale.AddText
                                TestoDati.Alignment.Horizontal = Alignment.Left
                                TestoDati.Style = StileDatiRata
                                Dim PO1 As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaRate.Item(4)
                                TestoDati.AddContent(Date.ParseExact(PO1.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (PO1.ValoreRata + PO1.ValoreIva).ToString("N"))
                            Else
                                CellTableTotale = RowTableTotale.AddCell
                                CellTableTotale.Paddings.Vertical = 1
                                CellTableTotale.Paddings.Horizontal = 1
                                CellTableTotale.Width = New RelativeWidth(50)
                                TestoDati = CellTableTotale.AddText
                                TestoDati.Alignment.Horizontal = Alignment.Left
                                TestoDati.Style = StileDatiRata
                                TestoDati.AddContent(" ")
                            End If
                        End If
                        If ListaRate.Count >= 3 Then
                            RowTableTotale = TableTotale.AddRow
                            CellTableTotale = RowTableTotale.AddCell
                            CellTableTotale.Paddings.Vertical = 1
                            CellTableTotale.Paddings.Horizontal = 1
                            CellTableTotale.Width = New RelativeWidth(50)
                            TestoDati = CellTableTotale.AddText
                            TestoDati.Alignment.Horizontal = Alignment.Left
                            TestoDati.Style = StileDatiRata
                            Dim PO As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaRate.Item(2)
                            TestoDati.AddContent(Date.ParseExact(PO.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (PO.ValoreRata + PO.ValoreIva).ToString("N"))
                            'scrivo la seconda scadenza
                            If ListaRate.Count >= 6 Then
                                CellTableTotale = RowTableTotale.AddCell
                                CellTableTotale.Paddings.Vertical = 1
                                CellTableTotale.Paddings.Horizontal = 1
                                CellTableTotale.Width = New RelativeWidth(50)
                                TestoDati = CellTableTotale.AddText
                                TestoDati.Alignment.Horizontal = Alignment.Left
                                TestoDati.Style = StileDatiRata
                                Dim PO1 As PWKernel.FunzioniModalitaPagamento.Scadenza = ListaRate.Item(5)
                                TestoDati.AddContent(Date.ParseExact(PO1.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (PO1.ValoreRata + PO1.ValoreIva).ToString("N"))
                            Else
                                CellTableTotale = RowTableTotale.AddCell
                                CellTableTotale.Paddings.Vertical = 1
                                CellTableTotale.Paddings.Horizontal = 1
                                CellTableTotale.Width = New RelativeWidth(50)
                                TestoDati = CellTableTotale.AddText
                                TestoDati.Alignment.Horizontal = Alignment.Left
                                TestoDati.Style = StileDatiRata
                                TestoDati.AddContent(" ")
                            End If
                        End If
                    End If
                End If
            End If

            '3. riquadro totali fattura
            If TestataFattura.Chiave > 0 Then
                ' With a positive invoice key, the last two blocks show the total caption and the
                ' amount. The caption key here is "totale", without the htpdoc_ prefix used
                ' elsewhere.
                CellTotale = RowTotale.AddCell
                CellTotale.Width = New RelativeWidth(10)
                CellTotale.Borders.Top = New Border(Graphics.Pens.Black)
                CellTotale.Borders.Left = New Border(Graphics.Pens.Black)
                CellTotale.Borders.Bottom = New Border(Graphics.Pens.Black)
                CellTotale.Paddings.Vertical = 3
                CellTotale.Paddings.Horizontal = 3
                CellTotale.Alignment.Vertical = Alignment.Far
                TestoDati = CellTotale.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = StileDatiTot
                If Me.Language.ContainsKey("totale") Then
                    TestoDati.AddContent(Me.Language("totale"))
                Else
                    TestoDati.AddContent("totale")
                End If
                TestoDati.AddContent(": ")
                CellTotale = RowTotale.AddCell
                CellTotale.Width = New RelativeWidth(15)
                CellTotale.Borders.Top = New Border(Graphics.Pens.Black)
                CellTotale.Borders.Right = New Border(Graphics.Pens.Black)
                CellTotale.Borders.Bottom = New Border(Graphics.Pens.Black)
                CellTotale.Paddings.Vertical = 3
                CellTotale.Paddings.Horizontal = 3
                CellTotale.Alignment.Vertical = Alignment.Far
                TestoDati = CellTotale.AddText
                TestoDati.Alignment.Horizontal = Alignment.Center
                TestoDati.Style = StileDatiTot2
                ' The printed total is Totale + TotaleImposte with two decimals, prefixed by the
                ' currency code. Advances are not subtracted here, even though they reduce the
                ' recalculated installments. For example, 1000 plus 220 prints the currency code
                ' followed by 1,220.00 or 1.220,00, depending on culture.
                TestoDati.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TestataFattura.TotaleImposte).ToString("N2"))
            Else
                '3. riquadro totali fattura
                CellTotale = RowTotale.AddCell
                ' Without a key, both blocks are still drawn, each holding a single space, so the
                ' row keeps its four bordered blocks and total widths of 100.
                CellTotale.Width = New RelativeWidth(10)
                CellTotale.Borders.Top = New Border(Graphics.Pens.Black)
                CellTotale.Borders.Left = New Border(Graphics.Pens.Black)
                CellTotale.Borders.Bottom = New Border(Graphics.Pens.Black)
                CellTotale.Paddings.Vertical = 3
                CellTotale.Paddings.Horizontal = 3
                CellTotale.Alignment.Vertical = Alignment.Far
                TestoDati = CellTotale.AddText
                TestoDati.Alignment.Horizontal = Alignment.Right
                TestoDati.Style = StileDatiTot
                TestoDati.AddContent(" ")
                CellTotale = RowTotale.AddCell
                CellTotale.Width = New RelativeWidth(15)
                CellTotale.Borders.Top = New Border(Graphics.Pens.Black)
                CellTotale.Borders.Right = New Border(Graphics.Pens.Black)
                CellTotale.Borders.Bottom = New Border(Graphics.Pens.Black)
                CellTotale.Paddings.Vertical = 3
                CellTotale.Paddings.Horizontal = 3
                CellTotale.Alignment.Vertical = Alignment.Far
                TestoDati = CellTotale.AddText
                TestoDati.Alignment.Horizontal = Alignment.Center
                TestoDati.Style = StileDatiTot2
                TestoDati.AddContent(" ")
            End If

        Catch ex As Exception
            ' Swallowed like the other leaf builders: a failure here leaves a partial totals row,
            ' and the report is still published.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
