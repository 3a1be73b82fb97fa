' Builds a pro-forma invoice, or a credit note when the causale says so, as an A4 PDF with the
' Siberix report library, and returns the encrypted path of the published file. GeneraStampa opens
' the company and system ODBC connections, loads the invoice head and its holder, and loads the
' Italian or English label dictionary; PDF then lays out the page header, the page-number footer
' and a container for the body. PDF_Body nests one outer table: its repeating header is the
' invoice heading, its middle row is the line-items grid, and the rows appended last close it with
' VAT totals, due dates, total and bank. The VAT hashtable is filled while the lines are drawn and
' is read afterwards by the footer rows. Each layout method catches and logs its own exceptions,
' so a failure drops only that part of the layout.
Imports System.Data.Odbc
Imports Siberix
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Graphics

''' <summary>
''' Keeps the login, the helper objects and the Language dictionary as instance state. GeneraStampa
''' replaces Language on every call, and all layout methods read it during that call, so two prints
''' on the same instance must not run at the same time.
''' </summary>
Public Class Jalvevio_FatturaProforma
#Region " Definizione delle variabili "
    ''' <summary>
    ''' Login data given to the constructor. It supplies both connection strings, the company code
    ''' used to filter bank lookups and the user name written with every logged exception.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from Login in the constructor. This class uses it to load the label dictionary,
    ''' build the output folder path, encrypt the returned path, check dates, look up values in code
    ''' tables and log exceptions.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Label dictionary read with keys such as jalvevio_cliente. Reading a key that is missing
    ''' through the indexer throws; the Catch of the calling method logs it, and the rest of that
    ''' method's layout is skipped.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Location passed to GetDictionary each time the language dictionary is loaded.
    ''' </summary>
    Dim IndirizzoDictionary As String
    ''' <summary>
    ''' Created once in the constructor. It reads the invoice head, the lines, the head notes and
    ''' the stored due dates, and gives the discounted price of each line from the company database.
    ''' </summary>
    Dim FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    ''' <summary>
    ''' Created in the constructor. It loads the holder's master record with its main address, and a
    ''' shipping address by its key.
    ''' </summary>
    Dim FunzioniElementi As PWKernel.FunzioniElementi

    ''' <summary>
    ''' Decimal counts set by the constructor. Each one is 2 unless the parameter list supplies a
    ''' value that is not blank for its key.
    ''' </summary>
    Dim NumeroDecimaliValori As Integer
    Dim NumeroDecimaliQuantita As Integer
    Dim NumeroDecimaliSconti As Integer
    ''' <summary>
    ''' Set to 2 by the constructor, with no parameter that overrides it.
    ''' </summary>
    Dim NumeroDecimaliTotali As Integer
#End Region

#Region " Funzione principale "
    '---------------------------------------------------------------------------------------------
    ' FUNZIONE GeneraStampa
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : genera la stampa di una fattura proforma tramite SRW e restituisce il path 
    '                 del file
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) ChiaveFattura : chiave della fattura proforma della quale fare la stampa
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : il path (criptato) del documento creato
    '---------------------------------------------------------------------------------------------
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Company database connection. The invoice data, the lines, the prepayments and every
        ' code-table lookup of the body go through it.
        Dim DBData As New Odbc.OdbcConnection
        ' System database connection. In this class it is used only by the page header routine.
        Dim DBsys As New Odbc.OdbcConnection

        ' Any exception here is logged and turned into an empty return value. Failures inside the
        ' layout methods are logged where they happen and do not reach this Catch, so publishing
        ' still goes ahead with whatever had been laid out by then.
        Try
            ' Apro le connessioni
            DBData.ConnectionString = Login.DBAziendaString
            ' The company connection is opened first. If it fails, DBsys is never opened, and the
            ' Finally closes only connections that are not already closed.
            DBData.Open()
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            ' Prelevo i dati della testata della fattura (le uniche informazioni necessarie al momento)
            Dim Testata As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, ChiaveFattura)
            ' A head key of zero or less means the invoice was not found. The throw sends control
            ' to the Catch, so the caller gets an empty string and no file is published.
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma")
            End If

            ' Legge la lingua che dev'essere utilizzata per le stampe
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Testata.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaIndirizzoPrincipale, True, True, False, False, False)  'Eliminato False, True al posto di Nothing per modifiche lingua con vedere prodotti
            ' Concatenating with "" turns a Nothing code into an empty string, so both a missing
            ' holder and a blank code end the print here.
            If (Intestatario.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' Nation 0 or 82 loads the "it" dictionary and any other nation loads the "en" one.
            ' For example, a holder with Nazione 82 gets Italian labels and one with Nazione 5
            ' gets English labels. Language has to be set here, before PDF, because every layout
            ' method reads it.
            If Intestatario.Nazione = 0 OrElse Intestatario.Nazione = 82 Then
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            End If

            ' Costruisce il nome del file 
            Dim NomeFile As String = "FTP_" & Testata.NumeroFattura.Replace("/", "_") & "_" & Testata.DataFattura & ".pdf"
            ' The file name is FTP_, then the invoice number with every slash replaced by an
            ' underscore, an underscore, the raw DataFattura text and .pdf. An invoice numbered
            ' A/7 gives FTP_A_7_ followed by the date text and .pdf. The name is appended to the
            ' generic folder path returned by CreatePath, so the same number and date always lead
            ' to the same path.
            Dim PathFilePDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaGenerica, "GENERIC", "", "", 0, "") & NomeFile

            ' Carico la classe per la creazione del report
            Dim ClassReport As New Siberix.Report.Report

            ' Richiama la funziona per generare i documenti in PDF
            PDF(DBData, DBsys, ClassReport, Testata, Intestatario)

            ' Crea il documento
            ClassReport.Publish(PathFilePDF, FileFormat.PDF)

            ' Closed explicitly on success. The Finally repeats the state check, so the error path
            ' also releases both connections.
            DBData.Close()
            DBsys.Close()

            ' The caller receives the path encrypted by CryptData, not the plain path. An empty
            ' string is the only failure signal.
            Return Utility.CryptData(PathFilePDF)
        Catch e As Exception
            ' The exception is logged with the current user and is not rethrown.
            Utility.LogRecord(e, Login.Utente)
            Return ""
        Finally
            ' Runs on both the success and the error path; only connections that are not already
            ' closed are closed here.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try
    End Function

    '---------------------------------------------------------------------------------------------
    ' FUNZIONE PDF
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : preleva le informazioni sulla stampa delle Fatture Proforma e genera il pdf
    '                 chiamando le varie funzioni.
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) DBData : connessione al DB aziendale
    '       2) DBsys : connessione al DB di sistema
    '       3) Report : contiene il documento che dovrà essere generato 
    '       4) TestataFattura : contiene le informazioni sulla testata della fattura
    '       5) Intestatario : contiene l'anagrafica dell'intestatario di destinazione (cliente o fornitore)
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF(ByRef DBData As OdbcConnection, _
                    ByRef DBsys As OdbcConnection, _
                    ByRef Report As Siberix.Report.Report, _
                    ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                    ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        ' Any exception in these steps is logged and not rethrown, so GeneraStampa still publishes
        ' the report in whatever state it was left.
        Try
            ' Creo ed impostro la pagina A4
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            ' One A4 portrait section holds the whole document. The header, the footer and the
            ' body container are all attached to it.
            Section.PageSize = Siberix.Report.PageSizes.A4
            ' The orientation is set together with the page size, so that the relative widths used
            ' later are measured on the portrait page width.
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait

            ' Chiamo per le ditte della serie 1, per la testata, cosi' come ho l'header personalizzato
            Dim RepLocal As New PWKernel.Report(Login)
            ' A shared report helper built from Login draws the page header. It is the only code
            ' in this class that uses the system connection.
            RepLocal.Jalvevio_Header_V(Section, DBsys)

            ' creo il footer della pagina (che verrà utilizzato solo nello spazio libero, quindi senza correzioni a destra)
            PDF_Footer(Section)

            ' Per non risentire del footer in termini di posizione, aggiungo un container al documento
            ' e riduco l'area di stampa "principale" (in cui scrivo i dati), dove non sono compresi ne header ne footer
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")

            ' Genero il corpo del documento 
            PDF_Body(DBData, Container, TestataFattura, Intestatario)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region " Funzioni per la creazione del documento (header e footer)"
    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Footer
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : inserisce il numero di pagina nel footer del documento
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) Section : rappresenta la sezione/pagina nel documento
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Footer(ByRef Section As ISection)
        ' Exceptions are logged and not rethrown; in that case the document is produced without
        ' page numbering.
        Try
            ' Imposto lo stile del font per l'inserimento della numerazione delle pagine
            Dim StileNumPag As Siberix.Report.Text.Style = _
                                                New Siberix.Report.Text.Style(New Graphics.Font("Arial", 8), _
                                                                      Siberix.Graphics.Brushes.Black)

            ' Imposto il footer del documento 
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            ' Repeat makes the footer band, 10 units high, appear on every page of the section.
            Footer.Repeat = True
            Footer.Height = 10

            ' Imposto il numero della pagina 
            Dim NumPag As PageNumbering = New PageNumbering
            ' The library fills the two placeholders when it numbers the pages. The text is fixed
            ' Italian and is not taken from Language, so English prints show it too.
            NumPag.Template = "Pagina {0} di {1}"
            NumPag.Style = StileNumPag
            ' OffsetY -3 moves the number slightly up inside the band. SkipFirst False keeps the
            ' numbering on the first page as well.
            NumPag.OffsetY = -3
            NumPag.Continue = False
            NumPag.SkipFirst = False
            ' The numbering is assigned to the section, not to the footer object, so it applies to
            ' every page of this section.
            Section.PageNumbering = NumPag
        Catch Ex As Exception
            ' Only logged; the rest of the document is still built.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region " Funzioni per la creazione del documento (contenuto principale)"
    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Body
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : genera la tabella principale che verrà poi utilizzata per contenere le sotto-
    '                 tabelle con il contenuto del documento
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) DBData : connessione al DB aziendale
    '       2) Container : contenitore in cui inserire la tabella
    '       3) TestataFattura : contiene le informazioni sulla testata 
    '       4) Intestatario : contiene l'anagrafica dell'intestatario 
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, _
                         ByVal Container As Siberix.Report.IContainer, _
                         ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                         ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        ' A failure here is logged and leaves the container with whatever tables and rows had
        ' already been added.
        Try
            ' Riduco l'area di stampa "principale", dove non sono compresi ne header ne footer
            ' (in maniera tale che, quando ci scriva dentro, rispetto al punto di stampa tracciato,
            ' non si vada mai a sovrapporre su di essi)
            'creo la tabella principale dove inserirò divisore/header/dati/footer della tabella
            Dim Table As Siberix.Report.Table.ITable = Container.AddTable
            ' The outer table takes the full container width. Spacings of 20 at the top and sides,
            ' and 5 at the bottom, keep it clear of the page header and the margins.
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5

            ' Inserisco una hashtable per il calcolo degli imponibili per le diverse aliquote
            Dim ElencoImponibili As New Hashtable

            'creo la riga che conterrà il contenuto della tabella
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            'creo solo la cella perchè in quella andrò a inserirci una tabella
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            'creo la tabella principale con all'interno i dati della tabella
            Dim ContentTable As Siberix.Report.Table.ITable = Cell.AddTable()
            ' Zero spacing keeps the heading and the single line-items row flush inside the outer
            ' cell. The three calls below must keep their order: PDF_Body_RigheDoc fills
            ' ElencoImponibili and PDF_Body_TabellaFooter reads it afterwards. The footer rows go
            ' to the outer Table, not to ContentTable, so they come after the whole nested
            ' content.
            ContentTable.Spacings.All = 0
            ' Recupero le informazioni della tabella relative all'Intestazione
            PDF_Body_Intestazione(DBData, ContentTable, TestataFattura, Intestatario)

            ' Recupero le informazioni della tabella relative alle Righe del documento
            PDF_Body_RigheDoc(DBData, ContentTable, TestataFattura, ElencoImponibili)

            ' Recupero le informazioni della tabella presenti nel Footer (che andranno a seguire per chiudere la tabella)
            PDF_Body_TabellaFooter(DBData, Table, TestataFattura, ElencoImponibili, Intestatario)

        Catch Ex As Exception
            ' Only logged; tables added before the failure stay in the container.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Body_Intestazione
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : effettua la stampa nella tabella principale delle informazioni presenti
    '                 nell'intestazione della fattura (ovvero le descrittive, nella parte in alto)
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) DBData : connessione al DB aziendale
    '       2) TablePrincipale : tabella a cui imposto l'header con le informazioni da stampare
    '       3) TestataFattura : contiene le informazioni sulla testata 
    '       4) Intestatario : contiene l'anagrafica dell'intestatario 
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Body_Intestazione(ByRef DBData As OdbcConnection, _
                                      ByRef TablePrincipale As Siberix.Report.Table.ITable, _
                                      ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                                      ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)

        ' A failure at any step is logged and stops the heading at that point. The parts not yet
        ' built are simply absent from the printed heading, and the line items still follow.
        Try
            ' Costruisco gli stili che andrò ad utilizzare 
            Dim StileTesto9Grass As Siberix.Report.Text.Style = _
                                                                New Siberix.Report.Text.Style(New Graphics.Font("Arial", 9, FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' Costruisco gli stili che andrò ad utilizzare 
            Dim StileTesto8Grass As Siberix.Report.Text.Style = _
                                                                New Siberix.Report.Text.Style(New Graphics.Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' Despite its name, this style is regular 8-point Arial. Every value cell of the
            ' heading uses it, while the labels use the 5-point style.
            Dim StileTestoNormaleBold As Siberix.Report.Text.Style = _
                                                                    New Siberix.Report.Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Costruisco gli stili che andrò ad utilizzare 
            Dim StileTesto5Grass As Siberix.Report.Text.Style = _
                                                                New Siberix.Report.Text.Style(New Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)


            ' Ricavo l'oggetto HEADER della tabella
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat on ContentTable's header reprints the whole heading, parts 1 to 4, at the top
            ' of every page the line items run onto.
            Header.Repeat = True
            ' Ottengo la cella dell'header
            Dim Cell As Siberix.Report.Table.ICell = Header.AddCell

            ' The TIPOCAUSALE of the invoice's causale decides the title. The value N prints the
            ' fixed text NOTA ACCREDITO, and any other value prints the pro-forma title. Appending
            ' "" turns a missing lookup result into an empty string, which then counts as "not N".
            Dim TipoFattura As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""

            ' Parts 1 and 2 share the first row of this table: a 40-wide cell with the title,
            ' number and date, and a 60-wide cell with the holder and shipping addresses.
            Dim TableHeader As Siberix.Report.Table.ITable = Cell.AddTable

            ' 1)  Stampo la prima parte descrittiva (ovvero il NUMERO FATTURA, DATA FATTURA e TIPO DOCUMENTO)
            Dim Row As Siberix.Report.Table.IRow = TableHeader.AddRow
            Dim CellHead As Siberix.Report.Table.ICell = Row.AddCell
            ' The 40 set here and the 60 set on the second cell further down split the first
            ' heading row across the full width.
            CellHead.Width = New Siberix.Report.RelativeWidth(40)
            ' Bottom alignment lines up the title and number box with the bottom of the taller
            ' address block beside it.
            CellHead.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            ' This inner table holds three rows: the title row, a label row and a value row. The
            ' variable is reused later for the address block.
            Dim TableDati1 As Siberix.Report.Table.ITable = CellHead.AddTable

            ' Riga Principale (riquadrata) contiene scritto solo FATTURA PROFORMA
            Dim RowIntestatario As Siberix.Report.Table.IRow = TableDati1.AddRow
            ' The title row has no borders; the boxed number and date cells start in the next row.
            CellHead = RowIntestatario.AddCell
            CellHead.Width = New Siberix.Report.RelativeWidth(100)
            CellHead.Paddings.Left = 3

            ' TribioCell is reused for every text run below. Each new cell replaces it before any
            ' content is added.
            Dim TribioCell As Siberix.Report.Text.IText = CellHead.AddText
            TribioCell.Spacings.Bottom = 3
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto9Grass

            ' Inserisco il testo 
            If TipoFattura = "N" Then
                TribioCell.AddContent("NOTA ACCREDITO")
            Else
                ' Only the pro-forma title checks ContainsKey. When the key is absent, the fixed
                ' Italian title is printed instead of throwing.
                If Language.ContainsKey("jalvevio_fatturaproforma") Then
                    TribioCell.AddContent(Language("jalvevio_fatturaproforma"))
                Else
                    TribioCell.AddContent("FATTURA PROFORMA")
                End If
            End If

            ' Riga con DESCRITTIVI
            RowIntestatario = TableDati1.AddRow
            ' Label row of the number and date box: two cells, each 50 wide, with a top border.
            ' The left cell is boxed on both sides, so its lines continue into the value row
            ' below.
            CellHead = RowIntestatario.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            ' The labels from here on use the indexer directly. A dictionary without one of these
            ' keys throws, and the rest of the heading is skipped.
            TribioCell.AddContent(Language("jalvevio_numerofattura"))

            CellHead = RowIntestatario.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_datafattura"))

            ' Riga con DATI
            RowIntestatario = TableDati1.AddRow

            CellHead = RowIntestatario.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' The invoice number is printed as stored, slashes included, unlike the file name
            ' where slashes become underscores.
            TribioCell.AddContent(TestataFattura.NumeroFattura)

            CellHead = RowIntestatario.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' DataFattura is stored as yyyyMMdd text and is printed as dd/MM/yyyy. When IsDate
            ' rejects it, a single space is written so the cell still gets a text run.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TribioCell.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TribioCell.AddContent(" ")
            End If

            ' 2) Stampo la seconda parte descrittiva (ovvero l'intestatario) e si sposta a seguito della testata
            CellHead = Row.AddCell
            ' This cell holds part 2, the billing block and the shipping block, in a new inner
            ' table.
            CellHead.Width = New Siberix.Report.RelativeWidth(60)

            TableDati1 = CellHead.AddTable

            ' Riga Principale (INTESTAZIONE e indirizzo SPEDIZIONE)
            RowIntestatario = TableDati1.AddRow
            ' Label row of the address block: holder on the left and shipping address on the
            ' right, each 50 wide, with borders so the block reads as one box.
            CellHead = RowIntestatario.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_intestatario"))

            CellHead = RowIntestatario.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("htpdoc_indirizzospedizione"))

            ' Riga con DATI (ovvero INTESTAZIONE e indirizzo SPEDIZIONE)
            RowIntestatario = TableDati1.AddRow

            ' Value row: the billing block on the left has borders on both sides, while the
            ' shipping block on the right has only a right border, so the line between them comes
            ' from the left cell.
            CellHead = RowIntestatario.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 5
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' Takes the first entry of the holder's address list, which GeneraStampa loaded in the
            ' main-address mode.
            Dim AnaIntestatarioPrimaRiga As PWKernel.FunzioniElementi.AnagraficaIndirizzo
            If Intestatario.Indirizzi.Count > 0 Then
                AnaIntestatarioPrimaRiga = Intestatario.Indirizzi(0)
            End If

            ' The billing block has four lines: the company name; street, a comma and the civic
            ' number; postcode, locality and province separated by spaces; and the nation
            ' description. Every part except the last ends with a line break.
            Dim RagioneSociale As String = Intestatario.RagioneSociale & Environment.NewLine

            RagioneSociale &= AnaIntestatarioPrimaRiga.Via & ", " & AnaIntestatarioPrimaRiga.Civico
            RagioneSociale &= Environment.NewLine
            RagioneSociale &= AnaIntestatarioPrimaRiga.CAP & " " & AnaIntestatarioPrimaRiga.Localita & " " & AnaIntestatarioPrimaRiga.Provincia
            RagioneSociale &= Environment.NewLine
            ' The nation code is looked up by CODICE in an_nazioni and its DESCRIZIONE is printed.
            ' Appending "" guards against a Nothing result.
            RagioneSociale &= Utility.GetCodeValue(DBData, "an_nazioni", AnaIntestatarioPrimaRiga.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

            ' RagioneSociale is kept in a variable because the shipping cell reuses it when no
            ' alternative address applies.
            TribioCell.AddContent(RagioneSociale)

            ' Aggiuntivo 22/04/2016
            CellHead = RowIntestatario.AddCell
            ' Right cell of the value row. It receives either the alternative shipping address or
            ' a copy of the billing block.
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 5
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold

            ' An alternative address is used only when IndirizzoAlternativo is not blank and is
            ' greater than zero. It is then loaded by key and printed in the same four-line layout
            ' as the billing block.
            If Not (TestataFattura.IndirizzoAlternativo & "").Trim = "" AndAlso TestataFattura.IndirizzoAlternativo > 0 Then
                ' Carica l'indirizzo di spedizione
                Dim Spedizione As PWKernel.FunzioniElementi.AnagraficaIndirizzo = _
                    FunzioniElementi.PrelevaAnagraficaIndirizzo(CInt(TestataFattura.IndirizzoAlternativo))

                ' The shipping block keeps the holder's company name and replaces only the address
                ' lines.
                Dim RagioneSocialeDaStampare As String = Intestatario.RagioneSociale & Environment.NewLine

                RagioneSocialeDaStampare &= Spedizione.Via & ", " & Spedizione.Civico
                RagioneSocialeDaStampare &= Environment.NewLine
                RagioneSocialeDaStampare &= Spedizione.CAP & " " & Spedizione.Localita & " " & Spedizione.Provincia
                RagioneSocialeDaStampare &= Environment.NewLine
                RagioneSocialeDaStampare &= Utility.GetCodeValue(DBData, "an_nazioni", Spedizione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                ' When the alternative address is used, the shipping column shows it instead of
                ' the billing address.
                TribioCell.AddContent(RagioneSocialeDaStampare)
            Else
                ' Aggiuntivo 22/04/2016 Stampa con l'indirizzo associato in interattivo, se non c'è un indirizzo stampato nella causale
                TribioCell.AddContent(RagioneSociale)
            End If

            ' 3) Stampo la terza parte descrittiva A SINISTRA in cui si riporta la causale, CLIENTE e modalita di pagamento
            'e a DESTRA in cui c'è il vettore, modalita di consegna e spedizione
            TableHeader = Cell.AddTable

            ' Riga Principale (ovvero le diciture)
            Row = TableHeader.AddRow
            ' Part 3 is a second table in the same header cell, so it stacks below parts 1 and 2.
            ' Its label row uses widths 20/20/60 for client, causale and payment method.
            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(20)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            ' Labels use 5-point Arial and values use the 8-point regular style. This pairing of a
            ' label row and a value row repeats through parts 3 and 4.
            TribioCell.AddContent(Language("jalvevio_cliente"))

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(20)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_causale"))

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(60)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_modalitapagamento"))

            ' Riga con DESCRITTIVI
            Row = TableHeader.AddRow
            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(20)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' The client cell shows the raw holder code as stored on the head, not the holder's
            ' name.
            TribioCell.AddContent(TestataFattura.IntestatarioOriginale)

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(20)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' The causale code is looked up in an_causaliven and its DESCRIZIONE is printed. A
            ' blank code leaves the cell without text, while the payment cell below prints a space
            ' in that case.
            If Not (TestataFattura.Causale & "").Trim = "" Then
                TribioCell.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(60)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' The payment method is looked up in an_modpag and its DESCRIZIONE is printed; a blank
            ' code prints a single space.
            If Not (TestataFattura.ModalitaPagamento & "").Trim = "" Then
                TribioCell.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                TribioCell.AddContent(" ")
            End If


            ' 4) Stampo l'ennesima parte descrittiva con i nuovi campi inseriti sull'head
            Row = TableHeader.AddRow

            ' Part 4 adds a label row and a value row with widths 40/30/30 for carrier, delivery
            ' method and shipping method.
            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(40)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_vettore"))


            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(30)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_modalitaconsegna"))

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(30)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_modalitaspedizione"))

            Row = TableHeader.AddRow

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(40)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' The carrier code is looked up in an_enti and its RAGIONE is printed. This test
            ' compares the value with "" directly, without trimming or the Nothing guard used by
            ' the neighbouring cells.
            If Not TestataFattura.Vettore = "" Then
                TribioCell.AddContent(Utility.GetCodeValue(DBData, "an_enti", TestataFattura.Vettore, "CODICE", "RAGIONE", True, Nothing, "", -1) & "")
            Else
                TribioCell.AddContent(" ")
            End If

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(30)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' Delivery and shipping methods are looked up in an_modcons and an_modsped; a blank
            ' code prints a single space.
            If Not (TestataFattura.ModalitaConsegna & "").Trim = "" Then
                TribioCell.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                TribioCell.AddContent(" ")
            End If

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(30)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            If Not (TestataFattura.ModalitaSpedizione & "").Trim = "" Then
                TribioCell.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            Else
                TribioCell.AddContent(" ")
            End If

            ' Last label row, with widths 10/10/50/15/15: weight, packages, outward appearance,
            ' VAT number and tax code.
            Row = TableHeader.AddRow
            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(10)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_peso"))

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(10)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_colli"))

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_aspettoesteriore"))

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(15)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_partitaiva"))

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(15)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTesto5Grass
            TribioCell.AddContent(Language("jalvevio_codicefiscale"))

            ' Value row for the labels above. The bottom borders on these cells close the heading
            ' box.
            Row = TableHeader.AddRow

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(10)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TribioCell.Style = StileTestoNormaleBold
            ' For a numeric field, comparing with Nothing means comparing with zero, so a zero net
            ' weight leaves the cell empty. Otherwise the weight prints with two decimals and a KG
            ' suffix; for example 12.5 prints as 12.50 KG.
            If Not TestataFattura.PesoNetto = Nothing Then TribioCell.AddContent(TestataFattura.PesoNetto.ToString("N2") & " KG")

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(10)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TribioCell.Style = StileTestoNormaleBold
            ' Colli is parsed with the current culture and always printed with two decimals, so 3
            ' becomes 3.00. A value that cannot be parsed throws, and the rest of the heading is
            ' skipped.
            TribioCell.AddContent(Decimal.Parse(TestataFattura.Colli).ToString("N2"))

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoNormaleBold
            ' Up to two appearance codes are looked up in an_aspbeni and their DESCRIZIONE is
            ' printed. The line break between them is always added, even when one or both codes
            ' are blank.
            If Not (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim = "" Then
                TribioCell.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If
            TribioCell.AddContent(Environment.NewLine)
            If Not (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim = "" Then
                TribioCell.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
            End If

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(15)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TribioCell.Style = StileTestoNormaleBold
            ' A VAT number of "" or "0" counts as absent and prints a single space.
            If Not Intestatario.PartitaIVA.ToString = "" AndAlso Not Intestatario.PartitaIVA.ToString = "0" Then
                TribioCell.AddContent(Intestatario.PartitaIVA)
            Else
                TribioCell.AddContent(" ")
            End If

            CellHead = Row.AddCell
            CellHead.Paddings.Vertical = 2
            CellHead.Paddings.Horizontal = 3
            CellHead.Width = New Siberix.Report.RelativeWidth(15)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TribioCell = CellHead.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TribioCell.Style = StileTestoNormaleBold
            ' The tax code follows the same rule: "" or "0" prints a single space.
            If Not Intestatario.CodiceFiscale.ToString = "" AndAlso Not Intestatario.CodiceFiscale.ToString = "0" Then
                TribioCell.AddContent(Intestatario.CodiceFiscale)
            Else
                TribioCell.AddContent(" ")
            End If


        Catch Ex As Exception
            ' Logged only; everything added to the heading before the failure stays.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Body_RigheDoc
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : effettua la stampa nella tabella principale delle righe 
    '                 (con le varie tipologie)
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) DBData : connessione al DB aziendale
    '       2) TablePrincipale : tabella a cui appartiene l'header
    '       3) TestataFattura : contiene le informazioni sulla testata 
    '       4) ListaImponibili  : lista dei codici delle diverse aliquote con i relativi imponibili
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Body_RigheDoc(ByRef DBData As OdbcConnection, _
                                  ByVal TablePrincipale As Siberix.Report.Table.ITable, _
                                  ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                                  ByRef ListaImponibili As Hashtable)

        ' Logged on failure; rows already added to TableRighe remain in the document.
        Try
            ' Inizializzo la riga che accoglierà la tabella delle Righe della fattura 
            Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow

            ' TableRighe sits in the single cell of a new ContentTable row, below the heading. It
            ' receives, in this order, the column titles, the data rows, the divider and the
            ' closing row.
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            ' Rappresenta la vera e propria tabella secondaria in cui inserirò le righe del documento
            ' (e che va a mettersi al CENTRO dell'altra principale, cosi' come gli strati di una torta a 3 piani)
            Dim TableRighe As Siberix.Report.Table.ITable = Cell.AddTable

            ' Inserisco lo spazio tra riga e testata (che è inserita nella tabella principale)
            TableRighe.Spacings.Vertical = 3
            ' Do un bordo alla tabella secondaria 
            TableRighe.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' Stampo l'header della tabella secondaria (ovviamente impostando che si ripeta a ogni pagina)
            PDF_Body_RigheDoc_Header(TableRighe)

            ' Stampo i dati all'interno della tabella secondaria 
            PDF_Body_RigheDoc_Dati(DBData, TableRighe, TestataFattura, ListaImponibili)

            ' Stampo il divisore che andrà a dividere la seconda tabella dalla terza (e quindi taglia in 2)
            PDF_Body_Divider(TableRighe, TestataFattura)

            ' Divisore denominato "Relativo alla DESTRA (vuoto e con sole righe)", e impostato direttamente senza funzioni comuni
            ' in quanto considerato un caso limite
            Dim RowVuoto As Siberix.Report.Table.IRow = TableRighe.AddRow
            ' This closing row repeats the grid's seven column widths, 50, 5, 10, 10, 10, 10 and
            ' 5, which sum to 100. With their right and bottom borders, the column lines run on to
            ' one line under the last item.
            Dim CellVuoto As Siberix.Report.Table.ICell = RowVuoto.AddCell
            CellVuoto.Width = New Siberix.Report.RelativeWidth(50)
            CellVuoto.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The only content of this row is a group holding a stretcher with Clearance 70. That
            ' stretcher, not any text, gives this otherwise empty row its height.
            Dim GroupVuoto As Siberix.Report.IGroup = CellVuoto.AddGroup
            Dim StretcherVuoto As Siberix.Report.IStretcher = GroupVuoto.AddStretcher
            StretcherVuoto.Clearance = 70

            ' Divisore Colonne VUOTO tra Quantita e Um
            CellVuoto = RowVuoto.AddCell()
            CellVuoto.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Width = New Siberix.Report.RelativeWidth(5)

            ' Divisore Colonne VUOTO tra Um e Prezzo
            CellVuoto = RowVuoto.AddCell
            CellVuoto.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Width = New Siberix.Report.RelativeWidth(10)

            ' Divisore Colonne VUOTO tra Prezzo e Sconti
            CellVuoto = RowVuoto.AddCell
            CellVuoto.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Width = New Siberix.Report.RelativeWidth(10)

            ' Divisore Colonne VUOTO tra Sconti e Importo Netto
            CellVuoto = RowVuoto.AddCell
            CellVuoto.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Width = New Siberix.Report.RelativeWidth(10)

            ' Divisore Colonne VUOTO tra Importo Netto e Iva
            CellVuoto = RowVuoto.AddCell
            CellVuoto.Width = New Siberix.Report.RelativeWidth(10)
            CellVuoto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' Colonna a destra, mancante 
            CellVuoto = RowVuoto.AddCell
            ' The last cell uses the same width of 5 as the IVA column, so the closing row ends in
            ' line with the grid's right edge.
            CellVuoto.Width = New Siberix.Report.RelativeWidth(5)
            CellVuoto.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellVuoto.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Body_RigheDoc_Header
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : stampa il nome dell'header della tabella principale delle righe 
    '                 (che andrà e mettersi al CENTRO dell'altra principale, cosi' come gli strati di una torta a 3 piani)
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) TablePrincipale : tabella a cui appartiene l'header
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)

        ' The style and the background brush are local to this method. A failure is logged and
        ' leaves the grid without its column titles.
        Try
            ' Costruisco gli stili che andrò ad utilizzare 
            Dim StileTesto8GrassBis As Siberix.Report.Text.Style = _
            New Siberix.Report.Text.Style(New Graphics.Font("Arial", 8, FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            ' Creo il colore di sfondo per l'Header della tabella secondaria 
            Dim Sfondo As New SolidColorBrush(New Color(170, 221, 187))

            ' Ricavo l'oggetto HEADER della tabella principale
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat makes the column titles reappear at the top of the grid on every page it
            ' spans. The same flag is set again at the end of the method.
            Header.Repeat = True
            ' Ottengo la cella dell'header
            Dim Cell As Siberix.Report.Table.ICell = Header.AddCell

            ' Definisco una nuova tabella che mi permetta di inserire vari dati nell'header della prima tabella (rappresentata dai dati della fatture)
            Dim TableHeader As Siberix.Report.Table.ITable = Cell.AddTable
            ' Zero spacing keeps the title cells aligned with the data cells, which use the same
            ' widths: 50, 5, 10, 10, 10, 10 and 5.
            TableHeader.Spacings.All = 0

            ' Imposto la riga che ricopre tutta la larghezza con:
            Dim Row As Siberix.Report.Table.IRow = TableHeader.AddRow

            ' la descrizione del prodotto
            Dim CellHead As Siberix.Report.Table.ICell = Row.AddCell
            ' Every title cell gets the same light green brush and a bottom border. Only this
            ' first cell also has a left border; the others rely on the right border of the cell
            ' before them.
            CellHead.Background.Brush = Sfondo
            CellHead.Width = New Siberix.Report.RelativeWidth(50)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Paddings.Vertical = 3
            CellHead.Paddings.Horizontal = 3
            CellHead.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim RowHead As Siberix.Report.Text.IText = CellHead.AddText
            RowHead.Alignment.Horizontal = Siberix.Report.Alignment.Left
            RowHead.Style = StileTesto8GrassBis
            RowHead.AddContent(Language("jalvevio_articolo"))

            ' l'unita di misura
            CellHead = Row.AddCell
            CellHead.Background.Brush = Sfondo
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Width = New Siberix.Report.RelativeWidth(5)
            CellHead.Paddings.Vertical = 3
            CellHead.Paddings.Horizontal = 3
            CellHead.Alignment.Vertical = Siberix.Report.Alignment.Middle
            RowHead = CellHead.AddText
            RowHead.Alignment.Horizontal = Siberix.Report.Alignment.Center
            RowHead.Style = StileTesto8GrassBis
            ' The unit title is the fixed string "um" and is not taken from Language, unlike the
            ' other titles.
            RowHead.AddContent("um")

            ' la quantita
            CellHead = Row.AddCell
            CellHead.Background.Brush = Sfondo
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Width = New Siberix.Report.RelativeWidth(10)
            CellHead.Paddings.Vertical = 3
            CellHead.Paddings.Horizontal = 3
            CellHead.Alignment.Vertical = Siberix.Report.Alignment.Middle
            RowHead = CellHead.AddText
            RowHead.Alignment.Horizontal = Siberix.Report.Alignment.Center
            RowHead.Style = StileTesto8GrassBis
            RowHead.AddContent(Language("jalvevio_quantordine"))

            ' il prezzo
            CellHead = Row.AddCell
            CellHead.Background.Brush = Sfondo
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Width = New Siberix.Report.RelativeWidth(10)
            CellHead.Paddings.Vertical = 3
            CellHead.Paddings.Horizontal = 3
            CellHead.Alignment.Vertical = Siberix.Report.Alignment.Middle
            RowHead = CellHead.AddText
            RowHead.Alignment.Horizontal = Siberix.Report.Alignment.Center
            RowHead.Style = StileTesto8GrassBis
            RowHead.AddContent(Language("jalvevio_prezzo"))

            ' lo sconto
            CellHead = Row.AddCell
            CellHead.Background.Brush = Sfondo
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Width = New Siberix.Report.RelativeWidth(10)
            CellHead.Paddings.Vertical = 3
            CellHead.Paddings.Horizontal = 3
            CellHead.Alignment.Vertical = Siberix.Report.Alignment.Middle
            RowHead = CellHead.AddText
            RowHead.Alignment.Horizontal = Siberix.Report.Alignment.Center
            RowHead.Style = StileTesto8GrassBis
            RowHead.AddContent(Language("jalvevio_sconti"))

            ' l'importo netto
            CellHead = Row.AddCell
            CellHead.Background.Brush = Sfondo
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Width = New Siberix.Report.RelativeWidth(10)
            CellHead.Paddings.Vertical = 3
            CellHead.Paddings.Horizontal = 3
            CellHead.Alignment.Vertical = Siberix.Report.Alignment.Middle
            RowHead = CellHead.AddText
            RowHead.Alignment.Horizontal = Siberix.Report.Alignment.Center
            RowHead.Style = StileTesto8GrassBis
            RowHead.AddContent(Language("jalvevio_importonetto"))

            ' l'iva
            CellHead = Row.AddCell
            CellHead.Background.Brush = Sfondo
            CellHead.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellHead.Width = New Siberix.Report.RelativeWidth(5)
            CellHead.Paddings.Vertical = 3
            CellHead.Paddings.Horizontal = 3
            CellHead.Alignment.Vertical = Siberix.Report.Alignment.Middle
            RowHead = CellHead.AddText
            RowHead.Alignment.Horizontal = Siberix.Report.Alignment.Center
            RowHead.Style = StileTesto8GrassBis
            RowHead.AddContent(Language("jalvevio_iva"))

            Header.Repeat = True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Body_RigheDoc_Dati
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : genera i dati all'interno della tabella secondaria, suddivisi per tipologia 
    '                 (righe, commenti e sconti) 
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) DBData : connessione al DB aziendale
    '       2) Table : tabella a cui appartiene l'header
    '       3) TestataFattura : contiene le informazioni sulla testata 
    '       4) ElencoImponibili  : lista dei codici delle diverse aliquote con i relativi imponibili
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As OdbcConnection, _
                                       ByRef Table As Siberix.Report.Table.ITable, _
                                       ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                                       ByRef ElencoImponibili As Hashtable)

        ' Appends rows to the same grid in this order: head notes marked TESTATA, then each
        ' invoice line with its kit components and notes, then head notes marked FONDO, then
        ' prepayment lines, then the exemption declaration. A failure is logged, and the sections
        ' after it are left out.
        Try
            Dim FunzProd As New PWKernel.FunzioniProdotti(Login)

            ' Named StileTesto7 but built at 8 points. All plain line text in this method uses it.
            Dim StileTesto7 As Siberix.Report.Text.Style = _
                    New Siberix.Report.Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Carico prima tutte le NOTE in TESTATA per la fattura e da qui verifico se trascriverle e quali trascrivere
            ' Si considera, per il momento, che nelle note di testa con FATTURA a TRUE vengono stampate a prescindere
            Dim NoteTesta As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, _
                                                                                          PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.CODICI, _
                                                                                          PWKernel.FunzioniCommenti.NoteDaRecuperare.Generica)

            ' Inizializzo la riga che accoglierà le varie tipologie di riga 
            Dim Row As Siberix.Report.Table.IRow
            ' Inserisco la cella
            Dim Cell As Siberix.Report.Table.ICell
            Dim CellText As Siberix.Report.Text.IText

            ' Stampo le note di testata se il campo FATTURA è a "TRUE" e se la POSIZIONE è nell'HEAD ('TESTATA') 
            For Each NotaTesta As PWKernel.FunzioniCommenti.Nota In NoteTesta

                ' A head note is printed here only if POSIZIONE trims to TESTATA and FATTURA trims
                ' to the lowercase string true. Any other text, such as True, is skipped. The same
                ' list is scanned again after the lines for FONDO notes.
                If (NotaTesta.CampiCodice.Item("POSIZIONE") & "").Trim = "TESTATA" AndAlso _
                    (NotaTesta.CampiCodice.Item("FATTURA") & "").Trim = "true" Then

                    ' The note text fills the 50-wide description cell, left-aligned in the line
                    ' style, so it reads like a description line without code, quantity or price.
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    CellText = Cell.AddText
                    CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    CellText.Style = StileTesto7
                    CellText.AddContent(NotaTesta.Nota)

                    ' The six empty cells after the text carry right borders with widths 5, 10,
                    ' 10, 10, 10 and 5, so the grid's column lines stay continuous through the
                    ' note row.
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                End If
            Next

            ' Carico tutte le RIGHE appartenenti alla FATTURA
            Dim ListaRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave, _
                                                                                    "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NODEFAULT, "")

            ' Ciclo le RIGHE e le stampo sul documento
            For Each Riga As PWKernel.FunzioniFattureProforma.RigaFatturaProforma In ListaRighe
                '-------------------------------------------------------------------------
                ' Area di stampa della RIGA 
                '-------------------------------------------------------------------------

                ' Prima RIGA, descrizione prodotto e UM (rappresenta l'inserimento della tipologia riga)
                Row = Table.AddRow
                ' Every line first gets a description cell. Its text depends on TipoRiga, and a
                ' type not listed in the Select gets an empty text run.
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileTesto7

                ' Costruisco la descrizione
                Select Case Riga.TipoRiga

                    ' Normal product lines and phantom components print the product code and the
                    ' description joined by " - ".
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Normale, _
                         TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_ComponenteFantasma

                        CellText.AddContent(Riga.Prodotto & " - " & Riga.DescrizioneProdotto)
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Commento, _
                            TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Sconto, _
                            TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_DescrizioneAvanzamento
                        ' Comments, discounts and progress descriptions print only
                        ' DescrizioneProdotto, without the code.
                        CellText.AddContent(Riga.DescrizioneProdotto)

                End Select

                '----------------------------
                ' RIGA UM
                Cell = Row.AddCell

                ' The unit cell is always added with its border, so the column stays aligned even
                ' when it remains empty.
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' Unit and quantity are printed only for normal and progress-description lines;
                ' all other types keep an empty bordered cell.
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Normale OrElse _
                   Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_DescrizioneAvanzamento Then

                    ' UM
                    CellText = Cell.AddText
                    CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    CellText.Style = StileTesto7
                    CellText.AddContent(Riga.UnitaMisura)
                End If

                '----------------------------
                ' RIGA Quantita

                ' Costruzione della Quantita
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Normale OrElse _
                   Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_DescrizioneAvanzamento Then

                    ' Quantita
                    CellText = Cell.AddText
                    CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    CellText.Style = StileTesto7
                    ' Format N uses the current culture's default number of decimals.
                    CellText.AddContent(Riga.Quantita.ToString("N"))

                End If
                '----------------------------
                ' RIGA Prezzo 
                ' Prezzo unitario di riga senza sconti in PIU/IVA
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' Discount-type lines print no unit price; every other type prints it.
                If Not Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Sconto Then

                    ' PREZZO 
                    CellText = Cell.AddText
                    CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    CellText.Style = StileTesto7
                    ' N2 always gives two decimals, so 3.5 prints as 3.50.
                    CellText.AddContent(Riga.Prezzo.ToString("N2"))

                End If

                '----------------------------
                ' RIGA Sconto
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' The discount cell always gets a text run, even when all three discounts are
                ' zero.
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileTesto7

                ' Faccio una prima ricostruzione delle cifre relative ai vari sconti
                Dim Sconto As String = ""
                ' Only discounts that are not zero enter the text, joined by commas. Discounts of
                ' 10, 0 and 5 give 10.00%,5.00% in a culture with two default decimals; if all
                ' three are zero, the cell stays empty.
                If Riga.Sconto1 <> 0 Then
                    Sconto &= Riga.Sconto1.ToString("N") & "%"
                End If
                If Riga.Sconto2 <> 0 Then
                    Sconto &= If(Sconto = "", "", ",") & Riga.Sconto2.ToString("N") & "%"
                End If
                If Riga.Sconto3 <> 0 Then
                    Sconto &= If(Sconto = "", "", ",") & Riga.Sconto3.ToString("N") & "%"
                End If
                ' Aggiungo la cifra nella colonna
                CellText.AddContent(Sconto)


                '----------------------------
                ' RIGA Prezzo Finale senza iva (Con Sconti e Importo)
                ' (non alimentata nel caso degli SCONTI)

                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileTesto7

                '  Piazzo l'importo nella colonna (considerando anche la quantita)
                If Not Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Sconto Then
                    ' The net amount is the discounted unit price read from the database times the
                    ' quantity. A price of 12.50 with quantity 4 prints 50.00; discount lines
                    ' leave the cell empty.
                    CellText.AddContent((FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita).ToString("N"))
                End If

                '----------------------------
                ' RIGA Iva 

                ' Inserisco le info sull'IVA o sull'esenzione 
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileTesto7

                ' The IVA cell prints the ESENZIONE text of the VAT code from an_assogiva when
                ' there is one. Otherwise it prints the code itself, which is blank when the line
                ' has no VAT code.
                Dim InfoEsenzione As String = ""

                ' Cerco eventualmente l'iva 
                If Not (Riga.CodiceIva & "").Trim = "" Then

                    ' ...e se è una esenzione, carica le informazioni dall'associativa
                    InfoEsenzione = Utility.GetCodeValue(DBData, "an_assogiva", Riga.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)

                End If
                ' Inserisco le info sull'IVA o sull'esenzione 
                If Not (InfoEsenzione & "").ToString.Trim = "" Then
                    ' Inserisco l'esenzione 
                    CellText.AddContent(InfoEsenzione)
                Else
                    ' Inserisco l'aliquota
                    CellText.AddContent(Riga.CodiceIva)
                End If

                ' Costruisco gli imponibili per le varie aliquote
                ' [chiave=valore]
                If ElencoImponibili.ContainsKey(Riga.CodiceIva) Then
                    ' Aggiorno il valore 
                    Dim Imponibile As Decimal = ElencoImponibili.Item(Riga.CodiceIva)

                    ' Vado ad aggiornare l'imponibile dell'aliquota (nel caso dei commenti, non lo vado a moltiplicare per la quantita, in quanto è gia il totale)
                    If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Normale OrElse _
                       Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_DescrizioneAvanzamento Then
                        ' Normal and progress-description lines add the discounted price times the
                        ' quantity. Every other type, discount lines included, adds the discounted
                        ' price once. Example for one code: a normal line at 12.50 with quantity 4
                        ' adds 50.00, then a comment line at 7.00 adds 7.00, leaving 57.00 for the
                        ' footer.
                        Imponibile += FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita
                    Else
                        Imponibile += FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave)
                    End If

                    ' Imposto il nuovo imponibile 
                    ElencoImponibili.Item(Riga.CodiceIva) = Imponibile
                Else
                    ' Verifico che se é valido 
                    If Not Riga.CodiceIva = "" Then
                        ' The first line with a given code creates its entry. Lines with a blank
                        ' VAT code are never added, so they do not appear in the footer totals or
                        ' in ImpostaTot.
                        Dim Imponibile As Decimal = 0
                        If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Normale OrElse _
                           Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_DescrizioneAvanzamento Then
                            Imponibile = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave) * Riga.Quantita
                        Else
                            Imponibile = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, Riga.Chiave)
                        End If
                        ' Add is reached only for a code not yet in the table, so it cannot raise
                        ' a duplicate-key error here.
                        ElencoImponibili.Add(Riga.CodiceIva, Imponibile)
                    End If
                End If

                '-------------- PER I KIT DA QUI' ---------------------------------------------------------------------------------
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RCA_Normale Then

                    ' Aggiungo i componenti della distinta
                    PDF_Body_RigheDoc_Dati_EsplodiDistinta(DBData, Table, Riga)
                End If
                '-------------- PER I KIT FINO A QUI' -----------------------------------------------------------------------

                ' Inserisco le note per le righe che hanno il campo memo 
                PDF_Body_RigheDoc_Dati_RigaDettagliata(Table, Riga)

            Next

            '-------------------------------------------------------------------------
            ' PIE di pagina PER le NOTE in testata.
            '-------------------------------------------------------------------------

            ' Carico prima tutte le NOTE in TESTATA per la fattura e da qui verifico se trascriverle e quali trascrivere
            For Each NotaTesta As PWKernel.FunzioniCommenti.Nota In NoteTesta

                ' Second pass over the same head notes, now for POSIZIONE FONDO, so these notes
                ' come after the last line and its components and notes.
                If (NotaTesta.CampiCodice.Item("POSIZIONE") & "").Trim = "FONDO" AndAlso _
                    (NotaTesta.CampiCodice.Item("FATTURA") & "").Trim = "true" Then

                    ' Uses the same seven-cell layout as the TESTATA notes, with the text in the
                    ' first cell.
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    CellText = Cell.AddText
                    CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    CellText.Style = StileTesto7
                    CellText.AddContent(NotaTesta.Nota)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                End If
            Next

            ' CONTROLLO DI PAGAMENTO PER LE NOTE DI CREDITO SU FATTURE DI ACCONTO GIÀ PAGATE
            Dim Query As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' Each prepayment record of dt_fatven_acco for this invoice key adds one text line
            ' with its DATA and VALORE. The label text is fixed Italian and is not taken from
            ' Language.
            Dim OdbcCmd As New System.Data.Odbc.OdbcCommand(Query, DBData)
            Dim OdbcDa As New System.Data.Odbc.OdbcDataAdapter(OdbcCmd)
            Dim Dt As New DataTable
            ' Fill loads all columns of the matching rows; only DATA and VALORE are read below.
            OdbcDa.Fill(Dt)

            ' One row per prepayment record; when there are no records, nothing is added.
            For Each Scadenza As DataRow In Dt.Rows
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileTesto7
                ' DATA has to be yyyyMMdd text and VALORE has to parse as a decimal. Otherwise an
                ' exception ends the method, and the exemption declaration is not printed. The
                ' amount uses format N, so 150 prints as 150.00 under a two-decimal culture.
                CellText.AddContent("Già pagato con acconto in data " & Date.ParseExact(Scadenza("DATA"), "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Scadenza("VALORE")).ToString("N"))


                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)

            Next

            ' AGGIUNTA DICHIARAZIONE DI ESENZIONE IVA NELLE NOTE CODICE=22 NELLE CAUSALI DIST/MAGAZZ
            Dim Dichiarazione As New PWKernel.FunzioniElementi.DichiarazioneEsenzione
            ' The declaration is loaded only when EsenzioneIVA is greater than zero. The -1 branch
            ' is empty, so for zero, -1 or any negative value the declaration stays as it was
            ' constructed.
            Dim ElementiLocal As New PWKernel.FunzioniElementi(Login)

            If TestataFattura.EsenzioneIVA > 0 Then
                ' IMPOSTO LA DICHIARAZIONE DI ESENZIONE IMPOSTATA NELLA TESTATA 
                Dichiarazione = ElementiLocal.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIVA)
            ElseIf TestataFattura.EsenzioneIVA = -1 Then
            End If


            ' Stampo la dichiarazione se trovata
            If Dichiarazione.Codice > 0 Then

                ' Printed only when the declaration has a Codice greater than zero. Its Nota fills
                ' the description cell, and the other six cells keep the grid lines.
                Row = Table.AddRow

                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                ' Aggiungo la NOTA 
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileTesto7
                CellText.AddContent(Dichiarazione.Nota)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one indented row for each note of the line whose RIPORTASUFATTURA trims to the
    ''' lowercase string true; the empty If branch skips all other notes. The text goes through
    ''' AddRichContent, so markup in a note is interpreted. It prints in 7-point italic with a left
    ''' padding of 8, which sets it apart from the line above.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, _
                                                       ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            Dim StileTestoPiccoloItalic As Siberix.Report.Text.Style = _
                                                                        New Siberix.Report.Text.Style(New Graphics.Font("Arial", 7, FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            ' Aggiungo la nota collegata alla riga (sempre se questa esiste ed è ascrivibile al documento e non SOLO all'etichetta)
            For Each Nota As PWKernel.FunzioniCommenti.Nota In RigaFattura.ListaNote

                ' Inserisco la nota SOLO se è da riportare sulla fattura
                If (Nota.CampiCodice.Item("RIPORTASUFATTURA") & "").Trim <> "true" Then
                Else
                    Dim Row As Siberix.Report.Table.IRow = Table.AddRow

                    Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Right = 3
                    Cell.Paddings.Left = 8
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Dim CellText As Siberix.Report.Text.IText = Cell.AddText
                    CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    CellText.Style = StileTestoPiccoloItalic
                    CellText.AddRichContent(Nota.Nota)

                    ' Six empty bordered cells with widths 5, 10, 10, 10, 10 and 5 keep the note
                    ' row aligned with the grid columns.
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Body_RigheDoc_Dati_EsplodiDistinta
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : recupera i prodotti figli della distinta base del prodotto della riga e li
    '                 stampa con la relativa quantità.
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) DBData : connessione al DB aziendale
    '       2) Table : tabella in cui stampare le righe
    '       3) RigaFattura : informazioni riguardanti la riga della fattura 
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Body_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As OdbcConnection,
                                                       ByRef Table As Siberix.Report.Table.ITable,
                                                       ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)

        Try
            Dim StileTestoPiccoloItalic As Siberix.Report.Text.Style =
                                                                New Siberix.Report.Text.Style(New Graphics.Font("Arial", 7, FontStyle.Italic), Siberix.Graphics.Brushes.Black)

            Dim LocalFunzProd As New PWKernel.FunzioniProdotti(Login)
            Dim LocalFunzDB As New PWKernel.FunzioniDistintaBase(Login)
            ' RecuperaFigli receives the line's product, its invoice date and its holder code,
            ' together with the fixed arguments 1 and False. Each entry it returns becomes one
            ' printed component row.
            Dim Lista As ArrayList = LocalFunzDB.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1, False)

            ' The heading row with the compostoda label is added only when there is at least one
            ' component, so plain products add no rows here.
            If Lista.Count > 0 Then
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow

                ' Inserisco la descrizione
                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Right = 3
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Dim CellText As Siberix.Report.Text.IText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileTestoPiccoloItalic
                ' Language.Item throws if compostoda is missing. The Catch below then logs it, and
                ' no component of this line is printed.
                CellText.AddContent(Language.Item("compostoda"))

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)
            End If

            ' Components are printed in the order RecuperaFigli returns them.
            For Each Riga As PWKernel.FunzioniDistintaBase.DistintaBase In Lista

                Dim Descrizione As String = ""
                ' Each component's description and unit come from its own product record, read by
                ' code.
                Dim RigaTesti As PWKernel.FunzioniProdotti.Prodotto = LocalFunzProd.PrelevaProdotto(DBData, Riga.Codice, True, True)
                Descrizione = RigaTesti.Descrizione

                Dim Row As Siberix.Report.Table.IRow = Table.AddRow

                ' Inserisco la descrizione
                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Right = 3
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Dim CellText As Siberix.Report.Text.IText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileTestoPiccoloItalic
                ' The component code and its product description are joined by " - ", in the same
                ' small italic, indented style as line notes.
                CellText.AddContent(Riga.Codice.ToString & " - " & Descrizione)

                ' Aggiungo la unita di misura
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileTestoPiccoloItalic
                ' The component's unit comes from its product record and is right-aligned, unlike
                ' the centred unit of invoice lines.
                CellText.AddContent(RigaTesti.UnitaMisura)

                ' Aggiungo la quantità
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileTestoPiccoloItalic

                ' The printed quantity is the bill-of-materials coefficient times the invoice line
                ' quantity: a coefficient of 2 on a line of 3 prints 6.00. Components add nothing
                ' to ElencoImponibili, so they never change the VAT totals.
                CellText.AddContent(Decimal.Parse(Riga.Coefficiente * RigaFattura.Quantita).ToString("N2"))

                ' Colonna prezzo 
                Cell = Row.AddCell
                ' The price, discount, amount and VAT cells stay empty for components but keep
                ' their borders and widths.
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                ' Colonna sconto
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                ' Colonna importo 
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                ' Colonna IVA 
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)

            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Body_Divider
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : divisore denominato "Centrale" utilizzato per stampare la scritta 
    '                 "Continua alla prossima pagina"
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) TablePrincipale : tabella a cui appartiene il Divider
    '         2) TestataFattura : informazioni generali relative alla stampa 
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable, _
                                 ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)

        ' A failure is logged, and the grid is then left without a divider.
        Try
            Dim StileTestoNormale As Siberix.Report.Text.Style = _
               New Siberix.Report.Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Imposto il DIVIDER nella tabella principale 
            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            ' The divider belongs to the line-items grid and has a fixed height of 20.
            Divider.Height = New Siberix.Report.FixedHeight(20)
            Divider.Inner = True
            ' Inserisco la cella 
            Dim Cell As Siberix.Report.Table.ICell = Divider.AddCell
            ' Costruisco una tabella all'interno di una cella insieme allo spazio disponibile
            Dim TableRow As Siberix.Report.Table.ITable = Cell.AddTable
            ' Creo la riga e inserisco le celle
            TableRow.Spacings.All = 0
            TableRow.Paddings.All = 0
            ' The divider's content is an inner table with one row and one cell, with no spacing
            ' or padding. The top border of that cell draws the line above the centred text.
            Dim Row As Siberix.Report.Table.IRow = TableRow.AddRow

            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Siberix.Report.Text.IText = Cell.AddText
            ' Al testo imposto lo stile la e l'allineamento
            Text.Style = StileTestoNormale
            Text.Alignment = Siberix.Report.TextAlignment.Center

            ' Fixed Italian text, not taken from Language, so English prints show it too.
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try

    End Sub

    '---------------------------------------------------------------------------------------------
    ' FUNZIONE Body_TabellaFooter
    '---------------------------------------------------------------------------------------------
    ' - DESCRIZIONE : inserisce nel footer della tabella principale le informazioni sugli imponibili
    '                 alle relative aliquote di imposta, sulle scadenze e le info di banca. 
    '---------------------------------------------------------------------------------------------
    ' - PARAMETRI
    '       1) DBData : connessione al DB aziendale
    '       2) Table : tabella principale
    '       3) TestataFattura : contiene le informazioni sulla testata 
    '       4) ElencoImponibili : lista dei codici delle diverse aliquote con i relativi imponibili
    '       5) Intestatario : contiene l'anagrafica dell'intestatario 
    '---------------------------------------------------------------------------------------------
    ' - RESTITUISCE : nulla
    '---------------------------------------------------------------------------------------------
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As OdbcConnection, _
                                       ByRef Table As Siberix.Report.Table.ITable, _
                                       ByVal TestataFattura As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, _
                                       ByVal ElencoImponibili As Hashtable,
                                       ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Builds the closing rows of the outer table. First comes one row with the VAT summary (45
        ' wide), the due dates (30), the total label (10) and the total value (15); then comes a
        ' full-width bank row. The VAT summary is built first because ImpostaTot, summed there,
        ' feeds both the computed due dates and the printed total.
        Try
            ' Imposto gli stili che mi serviranno nel table
            Dim StileTestoGrassBis As Siberix.Report.Text.Style = _
          New Siberix.Report.Text.Style(New Graphics.Font("Arial", 9, FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim StileTestoNormaleBis As Siberix.Report.Text.Style = _
                    New Siberix.Report.Text.Style(New Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim StileTestoMicro As Siberix.Report.Text.Style = _
           New Siberix.Report.Text.Style(New Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)

            Dim StileTestoPiccoloBis As Siberix.Report.Text.Style = _
                            New Siberix.Report.Text.Style(New Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            ' 1) STAMPO LA LEGENDA SUL RIGUARDO DEL TOTALE IL TRASPORTO E LO SCADENZARIO
            ' Inserisco le colonne corrispondenti all'IVA, imponibile, imposta.
            ' Imposto le colonne iva/imponibile e relative

            ' Inserisco la riga all'interno della tabella principale 
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            Row.Height = New Siberix.Report.FixedHeight(40)

            '----------------------------------------------
            ' PRIMA POSIZIONE: totale trasporto e legenda
            '----------------------------------------------
            Dim CellFooter As Siberix.Report.Table.ICell = Row.AddCell()
            ' Left block, 45 of 100 wide. It holds a nested table whose first row labels the VAT,
            ' taxable and tax columns in 4-point text. The label row uses widths 50/25/25, and the
            ' data rows below use 60/20/20.
            CellFooter.Width = New Siberix.Report.RelativeWidth(45)
            CellFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Paddings.Vertical = 1
            CellFooter.Paddings.Horizontal = 1
            CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

            Dim TableTotale As Siberix.Report.Table.ITable = CellFooter.AddTable

            Dim RowTotale As Siberix.Report.Table.IRow = TableTotale.AddRow
            Dim CellAliquote As Siberix.Report.Table.ICell = RowTotale.AddCell
            CellAliquote.Paddings.Vertical = 1
            CellAliquote.Paddings.Horizontal = 1
            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
            ' la legenda 
            Dim TribioCell As Siberix.Report.Text.IText = CellAliquote.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoMicro
            ' The VAT label reuses the grid's jalvevio_iva key, converted to upper case.
            TribioCell.AddContent(Language("jalvevio_iva").ToUpper)

            ' l'imponibile
            CellAliquote = RowTotale.AddCell
            CellAliquote.Paddings.Vertical = 1
            CellAliquote.Paddings.Horizontal = 1
            CellAliquote.Width = New Siberix.Report.RelativeWidth(25)
            TribioCell = CellAliquote.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TribioCell.Style = StileTestoMicro
            TribioCell.AddContent(Language("jalvevio_imponibile"))

            ' l'imposta
            CellAliquote = RowTotale.AddCell
            CellAliquote.Paddings.Vertical = 1
            CellAliquote.Paddings.Horizontal = 1
            CellAliquote.Width = New Siberix.Report.RelativeWidth(25)
            TribioCell = CellAliquote.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TribioCell.Style = StileTestoMicro
            TribioCell.AddContent(Language("jalvevio_imposta"))

            '----------------------------------------------------------------------------------------
            ' Nella funzione eseguo un ciclo sulle aliquote inserite nel doc:
            ' per ogni aliquota inserisco il rigo con imponibile e imposta
            '----------------------------------------------------------------------------------------

            ' Variabile che tiene conto del totale di imposta generale
            Dim ImpostaTot As Decimal = 0
            ' Hashtable order is not defined, so the VAT rows may print in any order, whatever
            ' order the lines were entered in.
            If Not (ElencoImponibili Is Nothing) Then
                ' One row for each VAT code collected by the line loop. An empty table leaves only
                ' the label row, and ImpostaTot stays 0.
                For Each Valori As DictionaryEntry In ElencoImponibili

                    RowTotale = TableTotale.AddRow
                    CellAliquote = RowTotale.AddCell
                    CellAliquote.Paddings.Vertical = 1
                    CellAliquote.Paddings.Horizontal = 1
                    CellAliquote.Width = New Siberix.Report.RelativeWidth(60)
                    TribioCell = CellAliquote.AddText
                    TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TribioCell.Style = StileTestoPiccoloBis

                    ' Lo descrivo con la codifica alternativa
                    Dim CodDichAlt As String = Utility.GetCodeValue(DBData, "an_assogiva", Valori.Key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & ""

                    ' When an_assogiva has a DESCRIZIONEAGGIUNTIVA for the code, the cell shows
                    ' the code, " - ", that additional text, a <br> line break interpreted as rich
                    ' content, and the normal DESCRIZIONE. Otherwise it shows code - DESCRIZIONE,
                    ' or a single space for a blank key.
                    If Not CodDichAlt.Trim = "" Then
                        ' Se ho la codifica alternativa, prima la stampo, poi quella normale 
                        TribioCell.AddRichContent(Valori.Key.ToString & " - " & CodDichAlt & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", Valori.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        If Valori.Key.ToString <> "" Then
                            TribioCell.AddContent(Valori.Key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", Valori.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                        Else
                            TribioCell.AddContent(" ")
                        End If
                    End If

                    ' carico l'imponibile da stampare per l'aliquota e lancio il calcolo del relativo importo
                    Dim Imponibile As Decimal = CDec(Valori.Value)
                    ' ALIQUOTA is treated as a percentage, and the tax is rounded to two decimals
                    ' away from zero. A taxable amount of 250.00 at 22 gives 55.00, and an exact
                    ' 10.125 would round to 10.13. Each rounded tax is added to ImpostaTot, so the
                    ' total is a sum of rounded figures.
                    Dim Aliquota As Decimal = CDec(Utility.GetCodeValue(DBData, "an_assogiva", Valori.Key, "CODICE", "ALIQUOTA", True, Nothing, "", -1))
                    Dim Imposta As Decimal = Math.Round(Imponibile / 100 * Aliquota, 2, MidpointRounding.AwayFromZero)

                    ' Aggiorno l'importo totale d'Iva
                    ImpostaTot += Imposta

                    CellAliquote = RowTotale.AddCell
                    CellAliquote.Paddings.Vertical = 1
                    CellAliquote.Paddings.Horizontal = 1
                    CellAliquote.Width = New Siberix.Report.RelativeWidth(20)
                    TribioCell = CellAliquote.AddText
                    TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TribioCell.Style = StileTestoPiccoloBis
                    ' The taxable amount and the tax are printed with format N, right-aligned.
                    TribioCell.AddContent(Imponibile.ToString("N"))

                    ' Voce IMPOSTA
                    CellAliquote = RowTotale.AddCell
                    CellAliquote.Paddings.Vertical = 1
                    CellAliquote.Paddings.Horizontal = 1
                    CellAliquote.Width = New Siberix.Report.RelativeWidth(20)
                    TribioCell = CellAliquote.AddText
                    TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TribioCell.Style = StileTestoPiccoloBis
                    TribioCell.AddContent(Imposta.ToString("N"))

                Next
            End If

            ' scadenze
            CellFooter = Row.AddCell()
            ' Middle block, 30 wide: the due dates, below a 4-point legend.
            CellFooter.Width = New Siberix.Report.RelativeWidth(30)
            CellFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Paddings.Vertical = 1
            CellFooter.Paddings.Horizontal = 1
            CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

            TableTotale = CellFooter.AddTable

            RowTotale = TableTotale.AddRow
            CellAliquote = RowTotale.AddCell
            CellAliquote.Paddings.Vertical = 1
            CellAliquote.Paddings.Horizontal = 1
            CellAliquote.Width = New Siberix.Report.RelativeWidth(100)
            ' la legenda 
            TribioCell = CellAliquote.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoMicro
            TribioCell.AddContent(Language("jalvevio_scadenze"))

            ' Legge la modalità di pagamento 
            Dim LocalModPag As New PWKernel.FunzioniModalitaPagamento(Login)

            Dim Cont As Integer = 1
            ' Se la fattura esiste ne prendo le scadenze già inserite e registrate su DB 
            If TestataFattura.Chiave > 0 Then
                ' Carico gli acconti per togliere l'importo della fattura
                Dim CommandAccond As New System.Data.Odbc.OdbcCommand("SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'", DBData)
                ' SUM over no rows returns NULL, which arrives as DBNull and leaves the prepayment
                ' at 0; any other result is converted to Decimal.
                Dim AccontoLetto As Object = CommandAccond.ExecuteScalar
                Dim AcconteFattura As Decimal = 0
                If Not AccontoLetto Is DBNull.Value Then AcconteFattura = CDec(AccontoLetto)

                ' Stored due dates take precedence. The computed ones are used only when this list
                ' is Nothing or empty.
                Dim Scadenze As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)

                If Not Scadenze Is Nothing AndAlso Scadenze.Count > 0 Then

                    ' At most six due dates are shown, in three rows of two columns: row k holds
                    ' entry k and entry k+3. With four stored dates the rows read (1st, 4th),
                    ' (2nd, blank), (3rd, blank). With two dates only two rows are added, each
                    ' with a blank right cell.
                    If Scadenze.Count >= 1 Then
                        RowTotale = TableTotale.AddRow
                        CellAliquote = RowTotale.AddCell
                        CellAliquote.Paddings.Vertical = 1
                        CellAliquote.Paddings.Horizontal = 1
                        CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                        TribioCell = CellAliquote.AddText
                        TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TribioCell.Style = StileTestoPiccoloBis
                        ' Each due date parses DataScadenza as yyyyMMdd and prints it as
                        ' dd/MM/yyyy, followed by three spaces and the amount in format N.
                        Dim RowScad As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = Scadenze(0)
                        TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScad.Importo.ToString("N"))

                        ' Only with four or more dates does the first row get a second filled
                        ' column. Otherwise a cell holding a space keeps the 50/50 split.
                        If Scadenze.Count >= 4 Then
                            ' Inserisco la seconda colonna
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            RowScad = Scadenze(3)
                            TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScad.Importo.ToString("N"))
                        Else
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            TribioCell.AddContent(" ")
                        End If
                    End If

                    ' The second row follows the same rule: entry 1 on the left, and entry 4 on
                    ' the right only when there are at least five dates.
                    If Scadenze.Count >= 2 Then
                        RowTotale = TableTotale.AddRow
                        CellAliquote = RowTotale.AddCell
                        CellAliquote.Paddings.Vertical = 1
                        CellAliquote.Paddings.Horizontal = 1
                        CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                        TribioCell = CellAliquote.AddText
                        TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TribioCell.Style = StileTestoPiccoloBis
                        Dim RowScad As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = Scadenze(1)
                        TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScad.Importo.ToString("N"))

                        If Scadenze.Count >= 5 Then
                            ' Inserisco la seconda colonna
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            RowScad = Scadenze(4)
                            TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScad.Importo.ToString("N"))
                        Else
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            TribioCell.AddContent(" ")
                        End If
                    End If

                    ' The third row pairs entry 2 with entry 5, which is shown only when there are
                    ' at least six dates.
                    If Scadenze.Count >= 3 Then
                        RowTotale = TableTotale.AddRow
                        CellAliquote = RowTotale.AddCell
                        CellAliquote.Paddings.Vertical = 1
                        CellAliquote.Paddings.Horizontal = 1
                        CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                        TribioCell = CellAliquote.AddText
                        TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        TribioCell.Style = StileTestoPiccoloBis
                        Dim RowScad As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = Scadenze(2)
                        TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScad.Importo.ToString("N"))

                        If Scadenze.Count >= 6 Then
                            ' Inserisco la seconda colonna
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            RowScad = Scadenze(5)
                            TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & RowScad.Importo.ToString("N"))
                        Else
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            TribioCell.AddContent(" ")
                        End If
                    End If

                Else
                    ' Se non ci sono scadenze calcolo gli importi e li riporto da scrivere 
                    Dim ElencoScad As ArrayList = LocalModPag.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - AcconteFattura, ImpostaTot, Intestatario.AttributiFinanziari, 0, 0)

                    ' Computed due dates come from the payment method, starting at the invoice
                    ' date. The base passed in is the total minus the prepayments, and the VAT
                    ' total is passed separately: a total of 1000.00 with 200.00 prepaid passes
                    ' 800.00. The same three-rows-by-two layout is used as for stored dates.
                    If Not ElencoScad Is Nothing AndAlso ElencoScad.Count > 0 Then

                        If ElencoScad.Count >= 1 Then
                            RowTotale = TableTotale.AddRow
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            ' For computed instalments the amount shown is ValoreRata plus
                            ' ValoreIva: an instalment of 400.00 with 88.00 of VAT prints 488.00.
                            Dim RowScad As PWKernel.FunzioniModalitaPagamento.Scadenza = ElencoScad(0)
                            TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScad.ValoreRata + RowScad.ValoreIva).ToString("N"))

                            If ElencoScad.Count >= 4 Then
                                ' Inserisco la seconda colonna
                                CellAliquote = RowTotale.AddCell
                                CellAliquote.Paddings.Vertical = 1
                                CellAliquote.Paddings.Horizontal = 1
                                CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                                TribioCell = CellAliquote.AddText
                                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TribioCell.Style = StileTestoPiccoloBis
                                RowScad = ElencoScad(3)
                                TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScad.ValoreRata + RowScad.ValoreIva).ToString("N"))
                            Else
                                CellAliquote = RowTotale.AddCell
                                CellAliquote.Paddings.Vertical = 1
                                CellAliquote.Paddings.Horizontal = 1
                                CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                                TribioCell = CellAliquote.AddText
                                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TribioCell.Style = StileTestoPiccoloBis
                                TribioCell.AddContent(" ")
                            End If
                        End If

                        If ElencoScad.Count >= 2 Then
                            RowTotale = TableTotale.AddRow
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            Dim RowScad As PWKernel.FunzioniModalitaPagamento.Scadenza = ElencoScad(1)
                            TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScad.ValoreRata + RowScad.ValoreIva).ToString("N"))

                            If ElencoScad.Count >= 5 Then
                                ' Inserisco la seconda colonna
                                CellAliquote = RowTotale.AddCell
                                CellAliquote.Paddings.Vertical = 1
                                CellAliquote.Paddings.Horizontal = 1
                                CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                                TribioCell = CellAliquote.AddText
                                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TribioCell.Style = StileTestoPiccoloBis
                                RowScad = ElencoScad(4)
                                TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScad.ValoreRata + RowScad.ValoreIva).ToString("N"))
                            Else
                                CellAliquote = RowTotale.AddCell
                                CellAliquote.Paddings.Vertical = 1
                                CellAliquote.Paddings.Horizontal = 1
                                CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                                TribioCell = CellAliquote.AddText
                                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TribioCell.Style = StileTestoPiccoloBis
                                TribioCell.AddContent(" ")
                            End If
                        End If

                        If ElencoScad.Count >= 3 Then
                            RowTotale = TableTotale.AddRow
                            CellAliquote = RowTotale.AddCell
                            CellAliquote.Paddings.Vertical = 1
                            CellAliquote.Paddings.Horizontal = 1
                            CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                            TribioCell = CellAliquote.AddText
                            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            TribioCell.Style = StileTestoPiccoloBis
                            Dim RowScad As PWKernel.FunzioniModalitaPagamento.Scadenza = ElencoScad(2)
                            TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScad.ValoreRata + RowScad.ValoreIva).ToString("N"))

                            If ElencoScad.Count >= 6 Then
                                ' Inserisco la seconda colonna
                                CellAliquote = RowTotale.AddCell
                                CellAliquote.Paddings.Vertical = 1
                                CellAliquote.Paddings.Horizontal = 1
                                CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                                TribioCell = CellAliquote.AddText
                                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TribioCell.Style = StileTestoPiccoloBis
                                RowScad = ElencoScad(5)
                                TribioCell.AddContent(Date.ParseExact(RowScad.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (RowScad.ValoreRata + RowScad.ValoreIva).ToString("N"))
                            Else
                                CellAliquote = RowTotale.AddCell
                                CellAliquote.Paddings.Vertical = 1
                                CellAliquote.Paddings.Horizontal = 1
                                CellAliquote.Width = New Siberix.Report.RelativeWidth(50)
                                TribioCell = CellAliquote.AddText
                                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                TribioCell.Style = StileTestoPiccoloBis
                                TribioCell.AddContent(" ")
                            End If
                        End If
                    End If
                End If

            End If

            ' 2) Stampo il valore del TOTALE DELLA FATTURA (da mettere se riportato)
            ' Inserisco le colonne corrispondenti al totale
            If TestataFattura.Chiave > 0 Then
                ' Right blocks: a 10-wide label and a 15-wide value, which complete the row as 45
                ' + 30 + 10 + 15 = 100.
                CellFooter = Row.AddCell()
                CellFooter.Width = New Siberix.Report.RelativeWidth(10)
                CellFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Paddings.Vertical = 3
                CellFooter.Paddings.Horizontal = 3
                CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

                TribioCell = CellFooter.AddText
                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TribioCell.Style = StileTestoGrassBis
                ' When the dictionary has no jalvevio_totale entry, the key name itself is printed
                ' as the label instead of throwing.
                If Language.ContainsKey("jalvevio_totale") Then
                    TribioCell.AddContent(Language("jalvevio_totale"))
                Else
                    TribioCell.AddContent("jalvevio_totale")
                End If

                ' The colon is a separate text run appended after the label.
                TribioCell.AddContent(": ")

                CellFooter = Row.AddCell()
                CellFooter.Width = New Siberix.Report.RelativeWidth(15)
                CellFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Paddings.Vertical = 3
                CellFooter.Paddings.Horizontal = 3
                CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

                ' The printed total is the head's Totale plus the VAT computed in this footer,
                ' after the currency code and a space. Totale 800.00 with ImpostaTot 176.00 prints
                ' 976.00. Prepayments are not subtracted from this figure.
                TribioCell = CellFooter.AddText
                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TribioCell.Style = StileTestoNormaleBis
                ' Stampo il totale del documento sommato all'imposta calcolata
                TribioCell.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + ImpostaTot).ToString("N2"))

            Else

                ' Without a positive key the same two cells are added, each holding a space, so
                ' the row keeps its full width and borders.
                CellFooter = Row.AddCell()
                CellFooter.Width = New Siberix.Report.RelativeWidth(10)
                CellFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Paddings.Vertical = 3
                CellFooter.Paddings.Horizontal = 3
                CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

                TribioCell = CellFooter.AddText
                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TribioCell.Style = StileTestoGrassBis
                TribioCell.AddContent(" ")

                CellFooter = Row.AddCell()
                CellFooter.Width = New Siberix.Report.RelativeWidth(15)
                CellFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                CellFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellFooter.Paddings.Vertical = 3
                CellFooter.Paddings.Horizontal = 3
                CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

                TribioCell = CellFooter.AddText
                TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
                TribioCell.Style = StileTestoNormaleBis
                TribioCell.AddContent(" ")

            End If

            '----------------------------------------------------
            ' Carica la RIGA INFERIORE PER LA BANCA DI APPOGGIO 
            '----------------------------------------------------
            Row = Table.AddRow()

            ' The bank line spans the full width under the summary row. Its left, right and bottom
            ' borders close the outer table.
            CellFooter = Row.AddCell()
            CellFooter.Width = New Siberix.Report.RelativeWidth(100)
            CellFooter.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellFooter.Paddings.Vertical = 3
            CellFooter.Paddings.Horizontal = 3
            CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

            ' Small 6-point text. The line break added before the IBAN leaves an empty first line
            ' in the bank row.
            TribioCell = CellFooter.AddText
            TribioCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TribioCell.Style = StileTestoPiccoloBis
            ' Condizione banca di appoggio 
            If Not (TestataFattura.BancaAppoggio & "").Trim = "" Then
                ' The IBAN and the bank description are read from an_aziende_bank by CODICEBANCA.
                ' The CODICEAZIENDA condition limits them to the logged-in company.
                Dim Ancestor As New Collections.Specialized.StringCollection
                Ancestor.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                TribioCell.AddContent(Environment.NewLine)
                ' Both lookups pass Login.DBString, a connection string, rather than the open
                ' DBsys connection.
                TribioCell.AddContent("IBAN : " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "IBAN", False, Ancestor, "") & "").ToString)
                TribioCell.AddContent("               BANCA: " & (Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", False, Ancestor, "") & "").ToString)
            Else
                ' When the head has no bank, a fixed literal line is printed in its place.
                TribioCell.AddContent("IBAN : IT00X0000000000000000000000    BANCA : BANCA ESEMPIO FILIALE DI ESEMPIO")
            End If

        Catch Ex As Exception
            ' Logged only; rows already added to the outer table stay in the document.
            Utility.LogRecord(Ex, Login.Utente)
        End Try

    End Sub

#End Region
    ''' <summary>
    ''' Stores the login and the dictionary location, and creates the helper objects that every
    ''' other method uses. GeneraStampa relies on all of them being set here.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin,
                   ByVal IndirizzoDictionaryValue As String,
                   ByVal ListaParametri As Dictionary(Of String, String))
        Login = LoginValue
        ' Utility and both function objects are built from the same Login value.
        Utility = New TelnoVan.TelnoVan(Login)
        IndirizzoDictionary = IndirizzoDictionaryValue
        FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)

        ' Inserisco la decodifica dei parametri
        NumeroDecimaliValori = 2 'Numero default
        ' Each decimal setting starts at 2 and is replaced only when its key exists and its value
        ' is not blank. For example, NUMERODECIMALIQUANTITA = 3 sets 3, and an empty string keeps
        ' 2. A value that is not an integer makes Integer.Parse throw out of the constructor.
        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri.Item("NUMERODECIMALIVALORI") & "").Trim <> "" Then
            NumeroDecimaliValori = Integer.Parse(ListaParametri.Item("NUMERODECIMALIVALORI"))
        End If
        NumeroDecimaliQuantita = 2 'Numero default
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri.Item("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
            NumeroDecimaliQuantita = Integer.Parse(ListaParametri.Item("NUMERODECIMALIQUANTITA"))
        End If
        NumeroDecimaliSconti = 2 'Numero default
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri.Item("NUMERODECIMALISCONTI") & "").Trim <> "" Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametri.Item("NUMERODECIMALISCONTI"))
        End If
        NumeroDecimaliTotali = 2 'Numero default
    End Sub


End Class
