' Builds a landscape A4 PDF of the production recordings in dt_ordprz_ril for a range of yyyyMMdd
' days and returns the file's path encrypted by Utility.CryptData, or an empty string on failure.
' GeneraReportPDF opens one ODBC connection, adds one section per valid day with a repeating
' header and footer, and passes the connection to GeneraReportPDF_Dati. That method reads the
' day's rows sorted by reparto, line, impianto and start time and walks them as a control break.
' Each order row goes through GeneraReportPDF_Dati_Ordine, while local running totals feed the
' efficiency, impianto, line, reparto and day rows. Every helper catches and logs its own
' exceptions, so a failing step leaves a partial page instead of stopping the report.
Imports System.Data.Odbc
Imports System.Globalization
Imports Siberix
Imports Siberix.Graphics
Imports Siberix.Graphics.Image
Imports Siberix.Report
Imports Siberix.Report.Section

Public Class ReportRilevazioniProd

#Region "Variabili Generali"
    ''' <summary>
    ''' Login data shared by every method. DBAziendaString opens the connection in GeneraReportPDF,
    ''' Utente tags every logged error, and ParametriAziendali("MODALITASTAMPA") selects which
    ''' efficiency formula GeneraReportPDF_Dati_CalcolaEfficenzaProdotto applies.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from Login in the constructor. The report uses it for directory paths, date
    ''' validation, code-to-description lookups, error logging and the encryption of the returned
    ''' file path.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Used for each recording to fetch its order row and phase by key, and in one efficiency mode
    ''' to fetch the combination record and its parameters for an order. Every call receives the
    ''' connection opened in GeneraReportPDF.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    ''' <summary>
    ''' Supplies the per-day hashtable of impianti, whose Controllo flag decides which quantity
    ''' counts as scarto. It also supplies the single-impianto lookup that titles each impianto
    ''' block.
    ''' </summary>
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    Private ListaParametri As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' User permissions read by GeneraReportPDF_Dati. LINEEAUTORIZZATETUTTE must be text that
    ''' Boolean.Parse accepts. LINEEAUTORIZZATE is a comma-separated list of line codes that
    ''' restricts the query when the all-lines permission is absent or false.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)

#End Region
#Region "Sub New"
    ''' <summary>
    ''' Stores the caller's login and dictionaries and creates the three helpers from that same
    ''' login, so every later query, lookup and log entry runs under it. No connection is opened
    ''' here; GeneraReportPDF opens one per call.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Generic.Dictionary(Of String, String), ByVal ListaParametriValue As Generic.Dictionary(Of String, String), ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
        ListaParametri = ListaParametriValue
        ListaFunzioni = ListaFunzioniValue

    End Sub
#End Region


#Region "GeneraReportPDF"
    ''' <summary>
    ''' DataReportDa and DataReportA are days written as yyyyMMdd integers, both included.
    ''' FiltraLinea and FiltraReparto are comma-separated codes passed on to GeneraReportPDF_Dati,
    ''' where a non-blank FiltraLinea makes FiltraReparto ignored. Returns the encrypted temp path
    ''' of the PDF. It returns an empty string when opening the connection, building the report or
    ''' publishing throws. Errors inside the per-day helpers are logged there and never reach this
    ''' Catch.
    ''' </summary>
    Public Function GeneraReportPDF(ByVal DataReportDa As Integer, ByVal DataReportA As Integer, ByVal FiltraReparto As String, ByVal FiltraLinea As String) As String
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            ' A single connection serves the whole range. It is handed to every data helper and
            ' closed either after publishing or in Finally.
            DB.Open()

            ' A range gives a name with both ends, Versamenti_<da>_<a>.pdf; a single day keeps
            ' only one number. The same range always maps to the same name in the temp directory,
            ' so repeated runs for it write to the same path.
            Dim NomeFilePDF As String = "Versamenti_" & DataReportDa & "_" & DataReportA & ".pdf"
            If DataReportDa = DataReportA Then
                NomeFilePDF = "Versamenti_" & DataReportDa & ".pdf"
            End If
            ' The file name is appended directly to the string CreatePath returns, with no
            ' separator added here.
            Dim PathFilePDF As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectoryGenericTemp) & NomeFilePDF

            ' All days go into this one Report object. Nothing is written to disk until Publish
            ' runs after the loop, so the loop's cost is paid in memory first.
            Dim Report As New Siberix.Report.Report()

            ' The loop steps through integers, not calendar days. Across a month end it also
            ' visits values such as day 32 to 99 of the first month and day 00 of the next, and
            ' across a year end it makes 8,870 steps. Only values for which Utility.IsDate returns
            ' True get a section. If DataReportDa is greater than DataReportA, no section is added
            ' before Publish.
            For xData As Integer = DataReportDa To DataReportA
                'controlliamo che sia una data valida
                If Utility.IsDate(xData) = True Then
                    'aggiungiamo nel report una nuova pagina per ogni giorno
                    Dim Section As Siberix.Report.Section.ISection = Report.AddSection
                    ' Each day is its own section, so page size, orientation, header, footer and
                    ' page numbering are set again for every day.
                    Section.PageSize = Siberix.Report.PageSizes.A4
                    Section.PageOrientation = Siberix.Report.PageOrientation.Landscape
                    'impostiamo l'header
                    GeneraReportPDF_Header(Section, xData)
                    'impostiamo il footer
                    GeneraReportPDF_Footer(Section)
                    'aggiungiamo il container per i dati
                    Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
                    'generiamoi dati del report
                    GeneraReportPDF_Dati(DB, ContainerDati, xData, FiltraReparto, FiltraLinea)
                End If
            Next

            'generiamo il pdf
            Report.Publish(PathFilePDF, Siberix.Report.FileFormat.PDF)

            ' Closed before encrypting the path. The Finally check then finds the connection
            ' closed and does not close it a second time.
            DB.Close()

            'Restituiamo il path criptato del file
            Return Utility.CryptData(PathFilePDF)

        Catch ex As Exception
            ' Any exception that reaches here, including one from Publish, makes the function fall
            ' through to the empty-string return below, which is the only failure signal the
            ' caller gets.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Runs after both the normal return and the Catch, so the connection opened above is
            ' closed whichever way the function leaves.
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
        ' Reached only after the Catch; a successful run has already returned the encrypted path.
        Return ""
    End Function

    ''' <summary>
    ''' Adds the section's header with the optional logo and a title naming the day. DataReport is
    ''' converted implicitly from Integer to text for ParseExact, so it must be an eight-digit
    ''' yyyyMMdd value. An invalid value throws inside this Try, and the Catch only logs it.
    ''' </summary>
    Private Sub GeneraReportPDF_Header(ByRef Section As Siberix.Report.Section.ISection, ByVal DataReport As Integer)
        Try
            Dim StileDataFont As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 20, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            'Aggiungo l'header con il logo e il titolo e la data del report
            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            ' The logo file name is fixed and read from the resources directory. When the file is
            ' missing, the image block is skipped, and the title table below is still added.
            Dim PathLogo As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectoryGenericResources) & "LogoVelvoro.jpg"
            If System.IO.File.Exists(PathLogo) = True Then
                Dim imgToResize As Drawing.Image
                imgToResize = Drawing.Image.FromFile(PathLogo)
                ' The target box is 105 by 70 pixels. DrawImage below fills that whole rectangle,
                ' so the logo is stretched to that size whatever its original aspect ratio.
                Dim bmpResized As Drawing.Image = New Drawing.Bitmap(105, 70)
                ' Graphics.FromImage throws for indexed pixel formats, so the resized bitmap uses
                ' the default non-indexed format whatever the logo's format. Any exception here
                ' also skips the title, because both are in the same Try.
                Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(bmpResized)

                ' These three settings affect only the quality of the downscale into the 105 by 70
                ' bitmap, not its size or where it is placed.
                g.PixelOffsetMode = Drawing.Drawing2D.PixelOffsetMode.HighQuality
                g.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                g.SmoothingMode = Drawing.Drawing2D.SmoothingMode.HighQuality
                Dim rect As New Drawing.Rectangle(0, 0, 105, 70)
                g.DrawImage(imgToResize, rect)
                ' The Graphics and the source image are released once drawing is done. Disposing
                ' imgToResize also releases the file that Image.FromFile keeps open.
                g.Dispose()
                imgToResize.Dispose()

                ' The resized bitmap is wrapped as a PDF image with Flate compression and placed
                ' at 10,10 in the header's coordinates.
                Dim PdfImage As New Siberix.Graphics.Image(bmpResized)
                PdfImage.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.FlateCompressor()
                Header.AddImage(PdfImage, 10, 10)
            End If

            ' The title goes in a one-cell table placed at x 150, y 20, to the right of the logo's
            ' 10,10 position. Zero spacing and a single full-width cell keep the text at that
            ' point.
            Dim Table As Siberix.Report.Table.ITable = Header.AddTable(150, 20)
            Table.Spacings.All = 0
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            Dim Cell As Siberix.Report.Table.ICell

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Text As Siberix.Report.Text.IText = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileDataFont
            ' ParseExact with a fresh DateTimeFormatInfo reads the yyyyMMdd value and reprints it
            ' as dd/MM/yyyy. The thread culture plays no part in this conversion.
            Text.AddContent("Versamenti del giorno " & Date.ParseExact(DataReport, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))

            ' Set after the content is added; the header's content is complete by this point.
            Header.Repeat = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the section its page numbering and a footer line with the print date and time. Both
    ''' use the same 8 pt black style, and any exception is logged without affecting the rest of the
    ''' page.
    ''' </summary>
    Private Sub GeneraReportPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim StileFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim PageNumbering As New Siberix.Report.Section.PageNumbering

            PageNumbering.Template = "Pagina {0} di {2}"
            PageNumbering.Style = StileFooter
            PageNumbering.OffsetY = 13
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering

            ' The footer is 20 units high and repeats. It holds only the print-time text, placed
            ' at 15,0.
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 20
            Dim DataStampa As Siberix.Report.Text.IText = Footer.AddText(15, 0)
            DataStampa.Style = StileFooter
            DataStampa.Alignment = Siberix.Report.TextAlignment.Left
            ' The time is taken when each day's footer is built, and DateTime.Now is read twice,
            ' so the sections of a long run can show slightly different print times.
            DataStampa.AddContent("Stampato il " + DateTime.Now.ToString("dd/MM/yyyy") + " alle " + DateTime.Now.ToString("HH:mm"))

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one day's recordings into Container. The query sorts rows so that reparto, line and
    ''' impianto values arrive in contiguous groups. The loop compares each row with the previous
    ''' one and, at each change, closes the finished groups with their total rows before opening new
    ''' ones. Running totals are local variables passed ByRef to the row builders, so the order of
    ''' calls inside each branch decides which values each total row sees.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal DataReport As Integer, ByVal FiltraReparto As String, ByVal FiltraLinea As String)
        Try
            ' ContainerTable gets one row per reparto or line group, each carrying its own nested
            ' TableData. Impianti of the same line share that nested table. The spacings here
            ' apply to the outer table and so to all of the day's groups.
            Dim ContainerTable As Siberix.Report.Table.ITable = Container.AddTable()
            ContainerTable.Spacings.Top = 70
            ContainerTable.Spacings.Bottom = 20
            ContainerTable.Spacings.Horizontal = 20

            'creo lo stile per la tabella performance
            Dim TableData As Siberix.Report.Table.ITable = Nothing
            'carichiamo la Hash di tuttie gli impianti
            Dim HashImpianti As Hashtable = FunzioniAnagrafiche.RecuperaHashImpianti(DBData, False)

            Dim StileDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            'carichiomo tutte le rilevazioni dalla data di riferimento
            Dim StrSql As String = "SELECT * FROM dt_ordprz_ril"
            ' Values for the ? placeholders, kept in the same order in which their placeholders
            ' are appended to StrSql. ODBC binds them by position, so the authorization list
            ' always precedes the line or reparto filter.
            Dim ParametriSql As New List(Of String)
            ' The day's bounds are text literals built from the parsed date: the yyyyMMdd value
            ' becomes 'yyyy-MM-dd 00:00:00' and 'yyyy-MM-dd 23:59:59'. A recording belongs to the
            ' day it started, whatever its DATAORAFINE.
            StrSql &= " WHERE DATAORAINIZIO>='" & Date.ParseExact(DataReport, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd") & " 00:00:00'"
            StrSql &= " AND DATAORAINIZIO<='" & Date.ParseExact(DataReport, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("yyyy-MM-dd") & " 23:59:59'"
            ' Boolean.Parse accepts only True or False text, in any case and with surrounding
            ' spaces. Any other text throws, the Catch at the end logs it, and the day's section
            ' is left without data.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZZATETUTTE") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZZATETUTTE")) = True Then
                'l'utente è autorizzato su tutte le linee non serve il filtro
            Else
                ' Without the all-lines permission, the user's own line list restricts the query.
                ' The list is trimmed as a whole before being split on commas.
                If ListaFunzioni.ContainsKey("LINEEAUTORIZZATE") AndAlso Trim(ListaFunzioni("LINEEAUTORIZZATE")) <> "" Then
                    Dim LineeAutorizzate As String() = Trim(ListaFunzioni("LINEEAUTORIZZATE")).Split(","c)
                    ' One placeholder per listed code: 'A,B,C' gives IN(?,?,?) and three
                    ' parameters. Codes are not trimmed after Split, so 'A, B' binds ' B' with a
                    ' leading space.
                    StrSql &= " AND LINEAPRODUZIONE IN(" & String.Join(",", Enumerable.Repeat("?", LineeAutorizzate.Length)) & ")"
                    ParametriSql.AddRange(LineeAutorizzate)
                Else
                    ' With no authorized lines, IN('') matches only rows whose LINEAPRODUZIONE is
                    ' an empty string.
                    StrSql &= " AND LINEAPRODUZIONE IN('')"
                End If
            End If
            ' The explicit line filter wins over the reparto filter, and either one is added on
            ' top of the authorization clause. With authorized 'A,B' and FiltraLinea 'B', the
            ' query holds IN(?,?) then IN(?) with parameters A, B, B, so it returns only line B.
            If Trim(FiltraLinea) <> "" Then
                Dim Linee As String() = FiltraLinea.Split(","c)
                StrSql &= " AND LINEAPRODUZIONE IN(" & String.Join(",", Enumerable.Repeat("?", Linee.Length)) & ")"
                ParametriSql.AddRange(Linee)
            ElseIf Trim(FiltraReparto) <> "" Then
                Dim Reparti As String() = FiltraReparto.Split(","c)
                StrSql &= " AND REPARTO IN(" & String.Join(",", Enumerable.Repeat("?", Reparti.Length)) & ")"
                ParametriSql.AddRange(Reparti)
            End If
            ' The control-break loop relies on this order. Rows of the same reparto, line and
            ' impianto must be adjacent, and inside an impianto they follow start time. A product
            ' change is therefore a change between consecutive rows, so a product that returns
            ' after another one gets a second efficiency row.
            StrSql &= " ORDER BY REPARTO,LINEAPRODUZIONE,CENTRODILAVORO,DATAORAINIZIO,DATAORAFINE,CHIAVEORDINE,CHIAVEFASE,CHIAVE"

            'variabili per la gestione della stampa
            Dim FirstRepartoStampato As Boolean = True
            ' These hold the values of the last processed row and start empty. The first row
            ' therefore always counts as a reparto change unless its REPARTO is itself an empty
            ' string.
            Dim PrecedenteReparto As String = ""
            Dim PrecedenteLineaProduzione As String = ""
            Dim PrecedenteImpianto As String = ""

            'variabili per il calcolo dei totali per impianto
            Dim TotaleProdotti As Decimal = 0
            ' Per-impianto totals, filled ByRef by GeneraReportPDF_Dati_Ordine and printed by
            ' GeneraReportPDF_Dati_ImpiantoTotale. They go back to zero at every impianto, line or
            ' reparto change.
            Dim TotaleScarto As Decimal = 0
            Dim TotaleOre As Decimal = 0
            Dim TotaleImpiantoPersone As Decimal = 0

            'variabile per il calcolo dei totali per linea
            Dim TotaleLineaProdotti As Decimal = 0
            ' Per-line totals, updated in this loop after each order row rather than by the row
            ' builder. Hours here are TOTALEORE minus TOTOREPAUSAOR, while the impianto totals use
            ' TOTALEORE alone. With pause hours recorded, a line's hours are therefore lower than
            ' the sum of its impianti's hours.
            Dim TotaleLineaScarto As Decimal = 0
            Dim TotaleLineaOre As Decimal = 0
            Dim TotaleLineaPersone As Decimal = 0
            ' Impianto sum, built in GeneraReportPDF_Dati_Ordine, of each row's TOTALEORE divided
            ' by its NUMDIPENDENTI. It is printed on the second impianto total row.
            Dim TotaleImpiantoOrePersone As Decimal = 0
            ' Line sum of net hours multiplied by NUMDIPENDENTI. Rows of 8 hours with 2 people and
            ' 6 hours with 3 people, with no pause, give 16 + 18 = 34.
            ' GeneraReportPDF_Dati_LineaProdTotale adds it into TotaleRepOrePersone.
            Dim TotaleLineaOrePersone As Decimal = 0
            'variabile per il calcolo dei totali per reparto
            Dim TotaleRepOrePersone As Decimal = 0

            'totale generale
            Dim TotaleGeneralePersone As Decimal = 0

            'variabili per il calcolo dell'efficienza dei prodotti ordine
            Dim PrecedenteProdotto As String = ""
            ' Counts product changes inside the current impianto. At a group break, a value above
            ' zero means the impianto had more than one product run, so the last run also gets its
            ' own efficiency row. At zero, the run's efficiency is shown only through the impianto
            ' total.
            Dim CountProdottoEfficienza As Integer = 0
            ' Key, planned time and quantity of the last order row seen. The efficiency of a
            ' product run is computed from these values of its last row when the run closes, not
            ' from every order in the run.
            Dim kPrecedenteTempoPrevistoOrdine As Integer = 0
            Dim PrecedenteTempoPrevistoOrdine As Decimal = 0
            Dim PrecedenteQuantitaOrdine As Decimal = 0
            ' Running values of the current product run, read by position in
            ' GeneraReportPDF_Dati_Ordine and GeneraReportPDF_Dati_CalcolaEfficenzaProdotto. The
            ' three zero entries must exist before the first order row adds to them by index.
            Dim ArrayEfficienzaTemp As New ArrayList
            ArrayEfficienzaTemp.Add(0)
            ArrayEfficienzaTemp.Add(0)
            ArrayEfficienzaTemp.Add(0)
            ' One efficiency per closed product run of the current impianto;
            ' GeneraReportPDF_Dati_ImpiantoTotale averages these values.
            Dim ArrayEfficienzeProdotto As New ArrayList

            'adapter per il caricamento dati
            Dim da As New OdbcDataAdapter(StrSql, DBData)
            ' Every value is bound as a string parameter, in list order, to the placeholders of
            ' the SELECT.
            For Each Valore As String In ParametriSql
                da.SelectCommand.Parameters.AddWithValue("?", Valore)
            Next
            Dim dt As New DataTable

            'riempton la tabella con tutti i componenti letti
            da.Fill(dt)

            ' The DataTable is filled first, so no ODBC reader is open on DBData while the loop
            ' runs its own order, phase, impianto and description lookups on the same connection.
            Dim DBRead As IDataReader = dt.CreateDataReader
            Do While DBRead.Read
                'recupero le info della riga ordine
                Dim RigaOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, DBRead.Item("CHIAVEORDINE"))
                ' A row whose order or phase cannot be found is logged and skipped. Any other
                ' exception in this loop goes to the catch at the end of the method. The
                ' remaining rows of the day and all their totals are skipped, the exception is
                ' logged, and GeneraReportPDF still publishes the PDF with what was added so far.
                If RigaOrdine.Chiave <= 0 Then
                    Utility.LogRecord(New Exception("er_RecuperaRigaOrdineProduzione"), Login.Utente)
                    ' Continue Do also skips the bookkeeping at the bottom of the loop. A skipped
                    ' row neither becomes the previous row nor counts in any total.
                    Continue Do
                End If
                'recupero la fase
                Dim FaseOrdine As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBData, DBRead.Item("CHIAVEFASE"))
                If FaseOrdine.Chiave <= 0 Then
                    ' The logged message is the error code followed directly by the CHIAVEFASE
                    ' value of the row.
                    Utility.LogRecord(New Exception("er_RecuperaFasediProduzione" & DBRead.Item("CHIAVEFASE")), Login.Utente)
                    Continue Do
                End If
                ' On a reparto change, every open group closes in order: the last product's
                ' efficiency, the impianto total, the line total and then the reparto total. After
                ' that, a new container row and nested table start. The order matters because
                ' LineaProdTotale adds the line's hours-by-people into TotaleRepOrePersone before
                ' RepTotale prints it.
                If Trim(PrecedenteReparto) <> DBRead.Item("REPARTO") Then
                    If FirstRepartoStampato = False Then
                        If CountProdottoEfficienza > 0 Then
                            'dati l'ordine vado a copntrollare l'efficienza su parametro
                            Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                            GeneraReportPDF_Dati_EfficenzaProdotto(DBData, TableData, PrecedenteProdotto, PrecedenteImpianto, EfficienzaProdotto)
                            ArrayEfficienzeProdotto.Add(EfficienzaProdotto)
                        Else
                            ' With a single product run, the efficiency is still computed and
                            ' stored so the impianto average includes it, but no separate
                            ' efficiency row is printed.
                            Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                            ArrayEfficienzeProdotto.Add(EfficienzaProdotto)
                        End If
                        'stampo il totale impianto precedente
                        GeneraReportPDF_Dati_ImpiantoTotale(TableData, PrecedenteImpianto, TotaleProdotti, TotaleScarto, TotaleOre, ArrayEfficienzeProdotto, TotaleImpiantoPersone, TotaleImpiantoOrePersone)
                        'reinizializzo i totali
                        TotaleProdotti = 0
                        TotaleScarto = 0
                        TotaleOre = 0
                        TotaleImpiantoPersone = 0
                        TotaleImpiantoOrePersone = 0
                        ArrayEfficienzeProdotto = New ArrayList
                        ' New lists replace the old ones, so the next impianto starts with no
                        ' stored efficiencies and with three zeroed running values for its first
                        ' run.
                        ArrayEfficienzaTemp = New ArrayList
                        ArrayEfficienzaTemp.Add(0)
                        ArrayEfficienzaTemp.Add(0)
                        ArrayEfficienzaTemp.Add(0)
                        CountProdottoEfficienza = 0
                        'stampiamo il totale linea prodfotivav
                        GeneraReportPDF_Dati_LineaProdTotale(DBData, TableData, PrecedenteLineaProduzione, TotaleLineaProdotti, TotaleLineaScarto, TotaleLineaOre, TotaleLineaPersone, TotaleLineaOrePersone, TotaleRepOrePersone)
                        'stampo il totale reparto
                        GeneraReportPDF_Dati_RepTotale(DBData, TableData, PrecedenteReparto, TotaleRepOrePersone)
                        'ristampo le intestazioni
                        TotaleLineaProdotti = 0
                        ' The line totals restart only after the line total row and the reparto
                        ' total have been printed from them.
                        TotaleLineaScarto = 0
                        TotaleLineaOre = 0
                        TotaleLineaPersone = 0
                        TotaleLineaOrePersone = 0
                    End If
                    ' Each reparto or line group gets its own container row with a fresh nested
                    ' table. TableData points at it for all following rows until the next such
                    ' break, and the line title and impianto header are its first rows.
                    Dim Row As Siberix.Report.Table.IRow = ContainerTable.AddRow()
                    Dim Cell As Siberix.Report.Table.ICell
                    Cell = Row.AddCell()
                    TableData = Cell.AddTable
                    GeneraReportPDF_Dati_LineaProd(DBData, TableData, DBRead)
                    GeneraReportPDF_Dati_Impianto(DBData, TableData, DBRead)
                    PrecedenteProdotto = FaseOrdine.CodiceProdotto
                    ' Reset only after RepTotale has printed it, because each LineaProdTotale call
                    ' in the new reparto adds to it again.
                    TotaleRepOrePersone = 0
                ElseIf Trim(PrecedenteLineaProduzione) <> DBRead.Item("LINEAPRODUZIONE") Then
                    'una nuova linea di produzione
                    If FirstRepartoStampato = False Then
                        If CountProdottoEfficienza > 0 Then
                            'dati l'ordine vado a copntrollare l'efficienza su parametro
                            Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                            GeneraReportPDF_Dati_EfficenzaProdotto(DBData, TableData, PrecedenteProdotto, PrecedenteImpianto, EfficienzaProdotto)
                            ArrayEfficienzeProdotto.Add(EfficienzaProdotto)
                        Else
                            Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                            ArrayEfficienzeProdotto.Add(EfficienzaProdotto)
                        End If
                        'stampo il totale impianto precedente
                        GeneraReportPDF_Dati_ImpiantoTotale(TableData, PrecedenteImpianto, TotaleProdotti, TotaleScarto, TotaleOre, ArrayEfficienzeProdotto, TotaleImpiantoPersone, TotaleImpiantoOrePersone)
                        'reinizializzo i totali
                        TotaleProdotti = 0
                        TotaleScarto = 0
                        TotaleOre = 0
                        TotaleImpiantoPersone = 0
                        TotaleImpiantoOrePersone = 0
                        ArrayEfficienzeProdotto = New ArrayList
                        ArrayEfficienzaTemp = New ArrayList
                        ArrayEfficienzaTemp.Add(0)
                        ArrayEfficienzaTemp.Add(0)
                        ArrayEfficienzaTemp.Add(0)
                        CountProdottoEfficienza = 0
                        ' A line change inside the same reparto closes the impianto and the line
                        ' but not the reparto. TotaleRepOrePersone is not reset here, so it keeps
                        ' growing across all lines of the reparto.
                        GeneraReportPDF_Dati_LineaProdTotale(DBData, TableData, PrecedenteLineaProduzione, TotaleLineaProdotti, TotaleLineaScarto, TotaleLineaOre, TotaleLineaPersone, TotaleLineaOrePersone, TotaleRepOrePersone)
                        'ristampo le intestazioni
                        TotaleLineaProdotti = 0
                        TotaleLineaScarto = 0
                        TotaleLineaOre = 0
                        TotaleLineaPersone = 0
                        TotaleLineaOrePersone = 0
                    End If
                    ' The new line opens its own container row and nested table, as a new reparto
                    ' does, but no reparto total precedes it.
                    Dim Row As Siberix.Report.Table.IRow = ContainerTable.AddRow()
                    Dim Cell As Siberix.Report.Table.ICell
                    Cell = Row.AddCell()
                    TableData = Cell.AddTable
                    GeneraReportPDF_Dati_LineaProd(DBData, TableData, DBRead)
                    GeneraReportPDF_Dati_Impianto(DBData, TableData, DBRead)
                    PrecedenteProdotto = FaseOrdine.CodiceProdotto
                ElseIf Trim(PrecedenteImpianto) <> DBRead.Item("CENTRODILAVORO") Then
                    'un nuovo impianto
                    'stampo il totale impianto precedente se non è il primo impianto
                    If FirstRepartoStampato = False Then
                        If CountProdottoEfficienza > 0 Then
                            'dati l'ordine vado a copntrollare l'efficienza su parametro
                            Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                            GeneraReportPDF_Dati_EfficenzaProdotto(DBData, TableData, PrecedenteProdotto, PrecedenteImpianto, EfficienzaProdotto)
                            ArrayEfficienzeProdotto.Add(EfficienzaProdotto)
                        Else
                            Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                            ArrayEfficienzeProdotto.Add(EfficienzaProdotto)
                        End If
                        ' Only the impianto totals and efficiency lists reset in this branch.
                        ' Line, reparto and day totals keep accumulating across impianti of the
                        ' same line.
                        GeneraReportPDF_Dati_ImpiantoTotale(TableData, PrecedenteImpianto, TotaleProdotti, TotaleScarto, TotaleOre, ArrayEfficienzeProdotto, TotaleImpiantoPersone, TotaleImpiantoOrePersone)
                        TotaleProdotti = 0
                        TotaleScarto = 0
                        TotaleOre = 0
                        TotaleImpiantoPersone = 0
                        TotaleImpiantoOrePersone = 0
                        ArrayEfficienzeProdotto = New ArrayList
                        ArrayEfficienzaTemp = New ArrayList
                        ArrayEfficienzaTemp.Add(0)
                        ArrayEfficienzaTemp.Add(0)
                        ArrayEfficienzaTemp.Add(0)
                        CountProdottoEfficienza = 0
                    End If
                    ' The next impianto's title and column header are appended to the current
                    ' line's TableData, directly below the previous impianto's total rows.
                    GeneraReportPDF_Dati_Impianto(DBData, TableData, DBRead)
                    PrecedenteProdotto = FaseOrdine.CodiceProdotto
                ElseIf Trim(PrecedenteProdotto) <> FaseOrdine.CodiceProdotto Then
                    'un nuovo prodotto
                    'stampo l'efficienza
                    Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                    ' A product change inside the same impianto prints the efficiency of the run
                    ' that just ended, using the order values kept from that run's last row. The
                    ' running values are then restarted for the new run, and the counter records
                    ' that the impianto now has several runs.
                    GeneraReportPDF_Dati_EfficenzaProdotto(DBData, TableData, PrecedenteProdotto, PrecedenteImpianto, EfficienzaProdotto)
                    ArrayEfficienzeProdotto.Add(EfficienzaProdotto)
                    ArrayEfficienzaTemp = New ArrayList
                    ArrayEfficienzaTemp.Add(0)
                    ArrayEfficienzaTemp.Add(0)
                    ' The new run starts with quantity, hours and people at zero. The next order
                    ' row's call then fills them for the new product.
                    ArrayEfficienzaTemp.Add(0)
                    'incrementiamo il contatore efficienza prodotto
                    CountProdottoEfficienza += 1

                End If
                'stampo i dati dell'ordine
                GeneraReportPDF_Dati_Ordine(DBData, TableData, DBRead, RigaOrdine, FaseOrdine, TotaleProdotti, TotaleScarto, TotaleOre, 0, HashImpianti, ArrayEfficienzaTemp, TotaleImpiantoPersone, TotaleImpiantoOrePersone)
                ' GeneraReportPDF_Dati_Ordine has already added this row's quantity, scarto, gross
                ' hours and people to the impianto totals. The lines below add the line and day
                ' totals and then record this row as the previous one.
                PrecedenteReparto = DBRead.Item("REPARTO")
                PrecedenteLineaProduzione = DBRead.Item("LINEAPRODUZIONE")
                TotaleLineaProdotti += Decimal.Parse(DBRead.Item("QUANTITA"))
                ' Line scarto follows the same rule as the order row: control impianti count
                ' QUANTITACONTROLLATA, and the others count TOTALEDIFETTOSITA.
                If HashImpianti(DBRead.Item("CENTRODILAVORO")).controllo Then
                    TotaleLineaScarto += Decimal.Parse(DBRead.Item("QUANTITACONTROLLATA"))
                Else
                    TotaleLineaScarto += Decimal.Parse(DBRead.Item("TOTALEDIFETTOSITA"))
                End If
                ' The DataTable items are Objects, so the subtraction is late-bound before
                ' Decimal.Parse. A row of 8 total hours with 0.5 pause hours adds 7.5.
                TotaleLineaOre += Decimal.Parse(DBRead.Item("TOTALEORE") - DBRead.Item("TOTOREPAUSAOR"))
                TotaleLineaPersone += Decimal.Parse(DBRead.Item("NUMDIPENDENTI"))
                ' Net hours times people: 7.5 net hours with 2 people add 15 to the line value.
                TotaleLineaOrePersone += Decimal.Parse(Decimal.Parse(DBRead.Item("TOTALEORE") - DBRead.Item("TOTOREPAUSAOR")) * Decimal.Parse(DBRead.Item("NUMDIPENDENTI")))
                ' The same product, 15 in that example, goes into the day total, which no break
                ' ever resets and which GeneraReportPDF_Dati_ReportTotale prints at the end.
                TotaleGeneralePersone += Decimal.Parse(Decimal.Parse(DBRead.Item("TOTALEORE") - DBRead.Item("TOTOREPAUSAOR")) * Decimal.Parse(DBRead.Item("NUMDIPENDENTI")))
                PrecedenteImpianto = DBRead.Item("CENTRODILAVORO")

                ' These four values describe the latest order row of the current run. The next
                ' efficiency calculation uses them when the run closes.
                PrecedenteProdotto = FaseOrdine.CodiceProdotto
                PrecedenteTempoPrevistoOrdine = RigaOrdine.TempoTotalePrevisto
                PrecedenteQuantitaOrdine = RigaOrdine.Quantita
                kPrecedenteTempoPrevistoOrdine = RigaOrdine.Chiave
                ' From the second processed row on, every break first closes the groups left open
                ' by the previous rows.
                FirstRepartoStampato = False

            Loop
            ' The reader reads only from the in-memory DataTable, so closing it does not affect
            ' the connection.
            DBRead.Close()

            ' After the last row, the open groups close in the same order as at a reparto change,
            ' since no later row can trigger them. The day total then follows;
            ' GeneraReportPDF_Dati_ReportTotale adds nothing when no nested table was ever
            ' created.
            If dt.Rows.Count > 0 Then
                'stampiamo per l'ultima linea prodotto i totali
                'stampo l'efficienza
                If CountProdottoEfficienza > 0 Then
                    'dati l'ordine vado a copntrollare l'efficienza su parametro
                    Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                    GeneraReportPDF_Dati_EfficenzaProdotto(DBData, TableData, PrecedenteProdotto, PrecedenteImpianto, EfficienzaProdotto)
                    ArrayEfficienzeProdotto.Add(EfficienzaProdotto)

                Else
                    Dim EfficienzaProdotto As Decimal = GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(DBData, PrecedenteProdotto, ArrayEfficienzaTemp, HashImpianti, PrecedenteImpianto, kPrecedenteTempoPrevistoOrdine, PrecedenteTempoPrevistoOrdine, PrecedenteQuantitaOrdine)
                    ArrayEfficienzeProdotto.Add(EfficienzaProdotto)
                End If
                'stampo il totale impianto
                GeneraReportPDF_Dati_ImpiantoTotale(TableData, PrecedenteImpianto, TotaleProdotti, TotaleScarto, TotaleOre, ArrayEfficienzeProdotto, TotaleImpiantoPersone, TotaleImpiantoOrePersone)
                'stampiamo il totale linea prodfotivav
                GeneraReportPDF_Dati_LineaProdTotale(DBData, TableData, PrecedenteLineaProduzione, TotaleLineaProdotti, TotaleLineaScarto, TotaleLineaOre, TotaleLineaPersone, TotaleLineaOrePersone, TotaleRepOrePersone)
                'stampo il totale reparto
                GeneraReportPDF_Dati_RepTotale(DBData, TableData, PrecedenteReparto, TotaleRepOrePersone)
            End If
            'stampo il report totale
            GeneraReportPDF_Dati_ReportTotale(DBData, TableData, PrecedenteReparto, TotaleGeneralePersone)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraDocumentoPDF_Dati_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            Dim StileDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Brown)

            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Divider.Height = New Siberix.Report.FixedHeight(20)
            Divider.Inner = True

            Dim Cell As Siberix.Report.Table.ICell = Divider.AddCell
            Dim TableDivider As Siberix.Report.Table.ITable = Cell.AddTable
            TableDivider.Spacings.All = 0
            Dim Row As Siberix.Report.Table.IRow = TableDivider.AddRow
            Dim DCell As Siberix.Report.Table.ICell = Row.AddCell
            DCell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            DCell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Siberix.Report.Text.IText = DCell.AddText
            Text.Style = StileDettaglio
            Text.Alignment = Siberix.Report.TextAlignment.Center
            Text.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    Private Sub GeneraReportPDF_Dati_Reparto(ByRef Table As Siberix.Report.Table.ITable, ByVal DBRead As IDataReader)
        Try
            'recupero il titolo dello stile
            Dim StileReparto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Red)
            'aggiungo una riga con il reparto
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TableReparto As Siberix.Report.Text.IText = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileReparto
            TableReparto.AddContent((DBRead.Item("REPARTO") & "").ToString)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the large line title, 'Linea' with the code and its description, as the first row of a
    ''' new nested table. Any exception is logged, and the caller goes on to add the impianto block.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_LineaProd(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal DBRead As IDataReader)
        Try
            'recupero il titolo dello stile
            Dim StileReparto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 20), Siberix.Graphics.Brushes.Brown)
            'aggiungo una riga con il reparto
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(100)
            Cell.Paddings.Vertical = 5
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TableReparto As Siberix.Report.Text.IText = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileReparto
            ' The description comes from an_prz_linee, looked up by CODICE through
            ' Utility.GetCodeValue on the same connection.
            TableReparto.AddContent("Linea " & (DBRead.Item("LINEAPRODUZIONE") & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", DBRead.Item("LINEAPRODUZIONE"), "CODICE", "DESCRIZIONE", True)).ToString)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an impianto block to TableP: a nested table holding a shaded, bordered title with the
    ''' impianto's code and description, followed by the column header row. The block's Controllo
    ''' flag comes from the lookup here, while order rows read it from the per-day hashtable.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_Impianto(ByRef DBData As OdbcConnection, ByRef TableP As Siberix.Report.Table.ITable, ByVal DBRead As IDataReader)
        Try
            Dim Row As Siberix.Report.Table.IRow = TableP.AddRow()
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
            Dim Table As Siberix.Report.Table.ITable = Cell.AddTable
            ' KeepSolid is set on the nested table that holds only the title and the column
            ' header, not the order rows that follow.
            Table.KeepSolid = True

            'setto lo sfondo tabella prodotto
            Dim SolidColor As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(Drawing.Color.Bisque))

            Dim StileImpianto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Navy)

            'recupero l'impianto
            Dim Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(DBData, DBRead.Item("CENTRODILAVORO") & "")
            ' A blank code from the lookup throws inside this Try, so neither the title nor the
            ' column header is added. The caller still appends the order rows after it.
            If Trim(Impianto.Codice) = "" Then
                Throw New Exception("er_RecuperaImpiantoProduzione")
            End If
            Dim RowImp As Siberix.Report.Table.IRow = Table.AddRow()
            Dim CellImp As Siberix.Report.Table.ICell = RowImp.AddCell()
            CellImp.Width = New Siberix.Report.RelativeWidth(100)
            CellImp.Background.Brush = SolidColor
            CellImp.Paddings.Vertical = 1
            CellImp.Paddings.Horizontal = 3
            CellImp.Alignment.Vertical = Siberix.Report.Alignment.Middle

            CellImp.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            Dim TableImp As Siberix.Report.Text.IText = CellImp.AddText
            TableImp.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableImp.Style = StileImpianto
            TableImp.AddContent("Impianto " & Impianto.Codice & " - " & Impianto.Descrizione)
            'ora aggiungo l'header delle colonne
            GeneraReportPDF_Dati_ImpiantoHeader(DBData, Table, DBRead, Impianto.Controllo)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one 13-column detail row for a recording and updates the impianto totals ByRef. The
    ''' relative widths 26, 8, 8, 4 and nine of 6 add up to 100, the same layout as the column
    ''' header and every total row, so the columns line up. ArrayEfficienzeProdotto receives the
    ''' caller's current run values, not the list of run efficiencies.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_Ordine(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal DBRead As IDataReader, ByVal Ordine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByVal Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione, ByRef TotaleProdotti As Decimal, ByRef TotaleScarto As Decimal, ByRef TotaleOre As Decimal, ByRef TotaleOrePreviste As Decimal, ByVal HashImpianti As Hashtable, ByRef ArrayEfficienzeProdotto As ArrayList, ByRef TotalePersone As Decimal, ByRef TotaleOrePersone As Decimal)
        Try
            'recupero lo stile del dettaglio
            Dim StileDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            'aggiungo una riga
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()

            Dim Cell As Siberix.Report.Table.ICell
            Dim CellText As Siberix.Report.Text.IText

            'aggiungo la colonna con il codice prodotto
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            ' Product code and description come from the order row. The product-change check in
            ' GeneraReportPDF_Dati uses the phase's CodiceProdotto instead.
            CellText.AddContent(Ordine.CodiceProdotto.ToString & " - " & Ordine.DescProd.ToString)

            'aggiungo la colonna con il numero dell'ordine
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(Ordine.NumeroOrdine.ToString)
            'aggiungo la colonna con la data di consegna richiesta
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            ' A delivery date that Utility.IsDate rejects prints a blank instead of reaching
            ' ParseExact and throwing.
            If Utility.IsDate(Ordine.DataConsegnaRichiesta) Then
                CellText.AddContent(Date.ParseExact(Ordine.DataConsegnaRichiesta, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
            Else
                CellText.AddContent(" ")
            End If
            'aggiungo la colonna con il numero di dipendenti
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(4)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileDettaglio
            CellText.AddContent(DBRead.Item("NUMDIPENDENTI").ToString)
            ' NUMDIPENDENTI is added late-bound into the Decimal total. The impianto's people
            ' figure sums rows, so two rows with 2 people each give 4.
            TotalePersone += DBRead.Item("NUMDIPENDENTI")

            'aggiungo la colonna con la quantita ordinata
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            ' N0 formats with the thread culture's group separator and rounds away decimals for
            ' display only; the totals keep full precision.
            CellText.AddContent(Ordine.Quantita.ToString("N0"))

            'aggiungo la colonna con la quantita prodotta
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent(Decimal.Parse(DBRead.Item("QUANTITA")).ToString("N0"))
            ' The produced quantity always goes into TotaleProdotti, including on control
            ' impianti, where the next column shows a different quantity.
            TotaleProdotti = TotaleProdotti + Decimal.Parse(DBRead.Item("QUANTITA"))

            'verifichiamo che sia controllo
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            ' Control impianti show and total QUANTITACONTROLLATA in this column, and their header
            ' reads Q. Control. instead of Q. Scarti. The same column therefore changes meaning
            ' from one impianto to the next.
            If HashImpianti(DBRead.Item("CENTRODILAVORO")).Controllo Then
                CellText.AddContent(Decimal.Parse(DBRead.Item("QUANTITACONTROLLATA")).ToString("N0"))
                TotaleScarto = TotaleScarto + Decimal.Parse(DBRead.Item("QUANTITACONTROLLATA"))
            Else
                CellText.AddContent(Decimal.Parse(DBRead.Item("TOTALEDIFETTOSITA")).ToString("N0"))
                TotaleScarto = TotaleScarto + Decimal.Parse(DBRead.Item("TOTALEDIFETTOSITA"))
            End If

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            ' The residual is the order's quantity minus its overall produced quantity, not minus
            ' this recording's QUANTITA. It goes negative when the order is overproduced: 1,000
            ' ordered and 1,050 produced show -50.
            Dim QtResi As Decimal = Ordine.Quantita - Ordine.QuantitaProdotta
            CellText.AddContent(QtResi.ToString("N0"))

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileDettaglio
            ' Only the time part is shown. Date.Parse reads the database value through its text
            ' form in the current culture.
            CellText.AddContent(Date.Parse(DBRead.Item("DATAORAINIZIO")).ToString("HH:mm"))

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileDettaglio
            ' A recording with no end recorded shows a blank end time instead of failing
            ' Date.Parse.
            If DBRead.Item("DATAORAFINE") IsNot DBNull.Value Then
                CellText.AddContent(Date.Parse(DBRead.Item("DATAORAFINE")).ToString("HH:mm"))
            Else
                CellText.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            ' Zero or negative hours leave the cell blank and add nothing to TotaleOre. Pause
            ' hours are not subtracted for this cell or for TotaleOre.
            Dim TempoOre As Decimal = Decimal.Parse(DBRead.Item("TOTALEORE"))
            If TempoOre > 0 Then
                CellText.AddContent(TempoOre.ToString("N2"))
                TotaleOre = TotaleOre + TempoOre
            Else
                CellText.AddContent(" ")

            End If
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            If TempoOre > 0 Then
                ' Pieces per hour from this row alone: 450 pieces in 3 hours show 150.00. The
                ' TempoOre > 0 test above keeps the division from running on zero.
                Dim Efficienza As Decimal = Decimal.Parse(Decimal.Parse(DBRead.Item("QUANTITA")) / TempoOre)
                If Efficienza > 0 Then
                    CellText.AddContent(Efficienza.ToString("N2"))
                Else
                    CellText.AddContent(" ")
                End If
            Else
                CellText.AddContent(" ")
            End If
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            ' The per-order efficiency cell is always blank; efficiencies appear only on the
            ' product and impianto rows.
            CellText.AddContent(" ")
            Dim EffOrdine As Decimal = 0
            ' Index 0 collects quantity, which is the controlled quantity on control impianti, and
            ' index 1 collects net hours. Index 2 is overwritten with this row's people, so a
            ' run's efficiency uses the people count of its last row.
            If HashImpianti(DBRead.Item("CENTRODILAVORO")).Controllo Then
                ArrayEfficienzeProdotto(0) += DBRead.Item("QUANTITACONTROLLATA")
                ArrayEfficienzeProdotto(1) += DBRead.Item("TOTALEORE") - DBRead.Item("TOTOREPAUSAOR")
                ArrayEfficienzeProdotto(2) = DBRead.Item("NUMDIPENDENTI")
            Else
                ArrayEfficienzeProdotto(0) += DBRead.Item("QUANTITA")
                ArrayEfficienzeProdotto(1) += DBRead.Item("TOTALEORE") - DBRead.Item("TOTOREPAUSAOR")
                ArrayEfficienzeProdotto(2) = DBRead.Item("NUMDIPENDENTI")
            End If

            ' Gross hours divided by people: 9 hours with 3 people add 3. A NUMDIPENDENTI of zero
            ' makes the division throw. By then the row, the other totals and the run values are
            ' already updated, and the Catch only logs it.
            TotaleOrePersone += Decimal.Parse(TempoOre / DBRead.Item("NUMDIPENDENTI"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the grey column-title row for an impianto block. Its 13 widths match those of
    ''' GeneraReportPDF_Dati_Ordine and of the total rows. ImpiantoControllo changes only the
    ''' seventh title.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_ImpiantoHeader(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal DBRead As IDataReader, ByVal ImpiantoControllo As Boolean)
        Try
            Dim SolidColor As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(Drawing.Color.LightGray))
            'recupero i parametri title
            Dim StileFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            'aggiungo una riga
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            'aggiungo la colonna con il codice prodotto
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim CellText As Siberix.Report.Text.IText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Prodotto")
            'aggiungo la colonna con il numero dell'ordine
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Ordine")
            'aggiungo la colonna con la data di consegna richiesta
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Dt.cons.ric.")
            'aggiungo la colonna con il numero di persone
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(4)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("N. p.")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Q. Ordine")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Q. Prodot.")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            ' Control impianti label the seventh column with the controlled quantity, matching
            ' what GeneraReportPDF_Dati_Ordine prints in it for those impianti.
            If ImpiantoControllo Then
                CellText.AddContent("Q. Control.")
            Else
                CellText.AddContent("Q. Scarti")
            End If
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Q. Residua")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Inizio")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Fine")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Tot h.")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Pz/h.")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Background.Brush = SolidColor
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileFooter
            CellText.AddContent("Efficienza")


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends two bold rows that close an impianto. The first holds people, produced quantity,
    ''' scarto, hours, pieces per hour and the average run efficiency. The second holds the summed
    ''' hours divided by people. It only reads the totals; the caller resets them afterwards.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_ImpiantoTotale(ByRef Table As Siberix.Report.Table.ITable, ByVal Impianto As String, ByVal TotaleProdotti As Decimal, ByVal TotaleScarto As Decimal, ByVal TotaleOre As Decimal, ByVal ArrayEfficienze As ArrayList, ByRef TotalePersone As Decimal, ByRef TotaleOrePersone As Decimal)
        Try
            'recupero lo stile del dettaglio
            Dim StileDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            'aggiungo una riga
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()

            Dim Cell As Siberix.Report.Table.ICell
            Dim CellText As Siberix.Report.Text.IText

            'aggiungo la colonna con il prodotto
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent("Totale impianto")

            'aggiungo la colonna con il numero dell'ordine
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
            'aggiungo la colonna con la data di consegna richiesta
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")

            'aggiungo la colonna con il numero di dipendenti
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(4)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Center
            CellText.Style = StileDettaglio
            ' The people total is the sum of NUMDIPENDENTI over the impianto's rows, shown with
            ' two decimals.
            CellText.AddContent(Decimal.Parse(TotalePersone).ToString("N2"))

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")

            'aggiungo la colonna con la quantita prodotta
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            ' Produced quantity summed from QUANTITA over the impianto's rows, the same values
            ' each order row shows in its sixth column.
            CellText.AddContent(Decimal.Parse(TotaleProdotti).ToString("N0"))

            'verifichiamo che sia controllo
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            ' Summed scarto, which on control impianti is the summed controlled quantity, matching
            ' the column title of this block.
            CellText.AddContent(Decimal.Parse(TotaleScarto).ToString("N0"))
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            'formattiamo la cifra ad un numero
            CellText.AddContent(Decimal.Parse(TotaleOre).ToString("N2"))
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            ' Pieces per hour over the whole impianto: 900 pieces in 6 gross hours give 150.00.
            ' With no positive hours, the cell stays blank instead of dividing by zero.
            If TotaleOre > 0 Then
                'formattiamo la cifra ad un numero
                CellText.AddContent(Decimal.Parse(TotaleProdotti / TotaleOre).ToString("N2"))
            Else
                CellText.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio

            'calcoliamo l'efficienza del prodotto
            Dim TotaleEfficienza As Decimal = 0
            Dim TotaleSomma As Decimal = 0
            ' Plain average of the stored run efficiencies, in which a run with efficiency 0 still
            ' counts. Runs at 80 and 100 average to 90.00%, and runs at 90 and 0 average to
            ' 45.00%.
            For Each Item As Decimal In ArrayEfficienze
                TotaleSomma += Item
            Next
            ' The positive-sum test also covers a list of only zeros, leaving TotaleEfficienza at
            ' 0 without dividing.
            If TotaleSomma > 0 AndAlso ArrayEfficienze.Count > 0 Then
                TotaleEfficienza = TotaleSomma / ArrayEfficienze.Count
            End If
            ' Under the default banker's rounding, averages from 0 up to 0.5 round to 0 and print
            ' as blank rather than as a near-zero percentage.
            If Math.Round(TotaleEfficienza, 0) <> 0 Then
                CellText.AddContent(TotaleEfficienza.ToString("N2") & "%")
            Else
                CellText.AddContent(" ")
            End If

            ' The second row carries the impianto's hours-per-person value under the order column,
            ' with the remaining cells empty. Its bottom spacing separates the impianto from what
            ' follows in the nested table.
            Row = Table.AddRow()
            Row.Spacings.Bottom = 10

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent("Totale ore / n. persone impianto ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            ' Sum of each row's hours divided by its people: 8 hours with 2 people plus 6 hours
            ' with 3 people give 6.00.
            CellText.AddContent(Decimal.Parse(TotaleOrePersone).ToString("N2"))
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(4)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent("")

            'verifichiamo che sia controllo
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent("")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent("")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent("")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellText = Cell.AddText
            CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
            CellText.Style = StileDettaglio
            CellText.AddContent(" ")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Adds one row labelled Efficienza whose last column shows a run's efficiency with a percent
    ''' sign. The other twelve cells are empty but keep the same widths, so the value lands under
    ''' the Efficienza title.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_EfficenzaProdotto(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal CodiceProdotto As String, ByVal Impianto As String, ByVal Efficienza As Decimal)
        Try
            Dim VisualizzaEfficenza As Boolean = True
            If VisualizzaEfficenza Then
                'recupero lo stile del dettaglio
                Dim StileDettaglio As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
                'aggiungo una riga
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow()

                Dim Cell As Siberix.Report.Table.ICell
                Dim CellText As Siberix.Report.Text.IText

                'aggiungo la colonna con il prodotto
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(26)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileDettaglio
                CellText.AddContent("Efficienza ")


                'aggiungo la colonna con il numero dell'ordine
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                'aggiungo la colonna con la data di consegna richiesta
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")

                'aggiungo la colonna con il numero di dipendenti
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(4)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                'aggiungo la colonna con la quantita prodotta
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                'verifichiamo che sia controllo
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileDettaglio
                CellText.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellText = Cell.AddText
                CellText.Alignment.Horizontal = Siberix.Report.Alignment.Right
                CellText.Style = StileDettaglio
                'formattiamo la cifra ad un numero
                If Efficienza > 0 Then
                    CellText.AddContent(Efficienza.ToString("N2") & "%")
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a run's efficiency according to the company parameter MODALITASTAMPA; a missing or
    ''' unrecognised mode returns 0. ArrayEfficienze holds the run's quantity, net hours and last
    ''' people count, and the kept order values supply the planned side. Exceptions are logged, and
    ''' the function returns 0.
    ''' </summary>
    Private Function GeneraReportPDF_Dati_CalcolaEfficenzaProdotto(ByRef DBData As OdbcConnection, ByVal CodiceProdotto As String, ByVal ArrayEfficienze As ArrayList, ByVal HashImpianti As Hashtable, ByVal Impianto As String, ByVal kOrd As Integer, ByVal TempoPrevistoOrdine As Decimal, ByVal QuantitaOrdine As Decimal) As Decimal
        Try
            'recupero i tempi già sommati
            Dim Efficienza As Decimal = 0
            ' First mode: the planned time per piece times 100, divided by the actual hours per
            ' piece times people. A planned 10 for 100 pieces gives 10, and 8 net hours for 80
            ' pieces with 2 people give 0.2, so the result is 50.
            If Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso Login.ParametriAziendali("MODALITASTAMPA") & "" = "VELVORO" Then
                Dim TempoPrevistoOrdineSommato As Decimal = 0
                Dim TempoOrePersona As Decimal = 0
                ' Every input must be positive; otherwise Efficienza stays 0, which also keeps
                ' both divisions away from zero. The array items are Objects, so these comparisons
                ' and the arithmetic are late-bound.
                If ArrayEfficienze(0) > 0 AndAlso ArrayEfficienze(1) > 0 AndAlso ArrayEfficienze(2) > 0 AndAlso TempoPrevistoOrdine > 0 AndAlso QuantitaOrdine > 0 Then
                    Efficienza = ((TempoPrevistoOrdine / QuantitaOrdine) * 100) / ((ArrayEfficienze(1) / ArrayEfficienze(0)) * ArrayEfficienze(2))
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") AndAlso Login.ParametriAziendali("MODALITASTAMPA") & "" = "GALDANEX" Then
                'verifichiamo se la fase è una fase tecnculture
                Dim Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, kOrd)
                ' The second mode needs the combination record returned for the order key kOrd.
                ' Without one, the efficiency stays 0.
                If Combinazione.Chiave > 0 Then
                    Dim Min As Decimal = 0
                    Dim listaparam = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(DBData, Combinazione.Chiave)
                    For Each Par As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro In listaparam
                        ' Only the first parameter whose Parametro equals 5 is used, and its
                        ' ValoreNumerico1 becomes Min. Without such a parameter, Min stays 0 and
                        ' the guard below returns 0.
                        If Par.Parametro = 5 Then
                            Min = Par.ValoreNumerico1
                            Exit For
                        End If
                    Next
                    ' A FunzioniProdotti helper is built from Login on each call in this mode,
                    ' only to read the mould detail whose NumeroPosizioni divides the run's
                    ' quantity.
                    Dim FunzProd As New PWKernel.FunzioniProdotti(Login)
                    Dim Stampo As PWKernel.FunzioniProdotti.DettStampo = FunzProd.RecuperaDettagliStampo(DBData, Combinazione.ChiaveDettaglioStampo)
                    ' A missing mould detail throws. The Catch turns that into a logged error and
                    ' a result of 0.
                    If Stampo.Chiave <= 0 Then
                        Throw New Exception("er_ RecuperaDettagliStampoGALDANEX")
                    End If
                    If Min <> 0 AndAlso Stampo.NumeroPosizioni <> 0 Then
                        ' Example: Min 30 gives a factor of 120; 1,000 pieces on a mould of 4
                        ' positions give 250; over 2.5 net hours that is 100; and 100 / 120 * 100
                        ' gives 83.33.
                        Dim FattoreParametro As Decimal = Decimal.Parse(3600 / Min)
                        'calcolo lo sfridato possibile
                        'recupeiamo lo sfridato probabile
                        Dim SfridatoProb As Decimal = Math.Ceiling(ArrayEfficienze(0) / Stampo.NumeroPosizioni)
                        Dim TempoOrduetto As Decimal = 0
                        ' Zero net hours leave TempoOrduetto at 0, and with it the efficiency,
                        ' instead of dividing by zero.
                        If SfridatoProb <> 0 AndAlso ArrayEfficienze(1) <> 0 Then  'ore
                            TempoOrduetto = SfridatoProb / ArrayEfficienze(1)
                        End If
                        ' Both factors must be non-zero; otherwise the efficiency stays at its
                        ' initial 0.
                        If FattoreParametro <> 0 AndAlso TempoOrduetto <> 0 Then
                            'questo è l'efficieza
                            Efficienza = (TempoOrduetto / FattoreParametro) * 100
                        End If
                    End If
                End If
            End If
            Return Efficienza

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    Private Sub GeneraReportPDF_Dati_CalcolaEfficenzaProdotto_RecParEff(ByRef DBData As OdbcConnection, ByVal CodiceProdotto As String, ByRef Eff_PzH As Decimal, ByRef Eff_NOp As Decimal)
        Try
            Eff_PzH = 0
            Eff_NOp = 0
            'STRUTTURA DI RICERCA
            Dim StrSql As String = "SELECT * FROM an_prod_pagg WHERE (DITTA='' OR DITTA=?) AND (CAMPO='EFF_PZH' OR CAMPO='EFF_NOP')"
            StrSql &= " AND CODICEPRODOTTO=?"
            'STRUTTURE RECORD
            Dim Cmd As OdbcCommand
            Dim DBRead As OdbcDataReader
            'OPERAZIONI
            'ESEGUO COMANDO
            Cmd = New Odbc.OdbcCommand(StrSql, DBData)
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            DBRead = Cmd.ExecuteReader()
            While DBRead.Read
                'AGGIUNGE LA DESCRIZIONE ALLA LISTA
                If (DBRead("CAMPO") & "") = "EFF_PZH" Then
                    Eff_PzH = DBRead("VALORE")
                ElseIf (DBRead("CAMPO") & "") = "EFF_NOP" Then
                    Eff_NOp = DBRead("VALORE")
                End If
            End While
            DBRead.Close()
            If Eff_NOp = 0 OrElse Eff_PzH = 0 Then
                Eff_NOp = 0
                Eff_PzH = 0
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Writes two rows that close a production line. The first holds the line totals of people,
    ''' produced quantity, scarto, net hours and pieces per hour. The second holds the line's hours
    ''' multiplied by people, which is also added into TotaleRepOrePersone ByRef. Callers must
    ''' therefore call it before GeneraReportPDF_Dati_RepTotale and reset the reparto value only
    ''' after that call.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_LineaProdTotale(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal LineaProduzione As String, ByVal TotaleProdotti As Decimal, ByVal TotaleScarto As Decimal, ByVal TotaleOre As Decimal, ByRef TotalePersone As Decimal, ByRef TotaleLineaOrePersone As Decimal, ByRef TotaleRepOrePersone As Decimal)
        Try
            'recupero il titolo dello stile
            Dim StileReparto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Brown)

            Dim StileRepartoTot As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Brown)

            'aggiungo la riga totale
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TableReparto As Siberix.Report.Text.IText = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileReparto
            ' Line code followed by its description from an_prz_linee, looked up by CODICE on the
            ' open connection.
            TableReparto.AddContent("Totale linea " & (LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE", True)).ToString)

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(4)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            ' Sum of NUMDIPENDENTI across every processed row of the line, whatever impianto it
            ' belongs to, shown with two decimals.
            TableReparto.AddContent(Decimal.Parse(TotalePersone).ToString("N2"))
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(Decimal.Parse(TotaleProdotti).ToString("N0"))

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(Decimal.Parse(TotaleScarto).ToString("N0"))

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(Decimal.Parse(TotaleOre).ToString("N2"))

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            ' Line pieces per hour use net hours: 900 pieces over 7.5 net hours show 120.00. With
            ' no positive hours, the cell stays blank.
            If TotaleOre > 0 Then
                TableReparto.AddContent(Decimal.Parse(TotaleProdotti / TotaleOre).ToString("N2"))
            Else
                TableReparto.AddContent(" ")
            End If

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Row = Table.AddRow()
            Row.Spacings.Bottom = 4
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileReparto
            TableReparto.AddContent("Totale ore per n. persone")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(Decimal.Parse(TotaleLineaOrePersone).ToString("N2"))
            ' TotaleRepOrePersone grows here, from the line rows closed so far in the current
            ' reparto.
            TotaleRepOrePersone += TotaleLineaOrePersone
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(4)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            'verifichiamo che sia controllo
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the reparto's row of summed hours times people. It only prints TotaleRepOrePersone;
    ''' resetting it is left to the caller after this call.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_RepTotale(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal Reparto As String, ByRef TotaleRepOrePersone As Decimal)
        Try
            'recupero il titolo dello stile
            Dim StileReparto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Brown)

            Dim StileRepartoTot As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Brown)

            'aggiungo la riga totale
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow()
            Dim Cell As Siberix.Report.Table.ICell
            Dim TableReparto As Siberix.Report.Text.IText
            Row.Spacings.Bottom = 5
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(26)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileReparto
            TableReparto.AddContent("Totale reparto ore * n. persone  ")
            ' A blank reparto prints just the label; otherwise the code and its an_prz_reparti
            ' description are appended to the same text.
            If (Reparto & "").Trim <> "" Then
                TableReparto.AddContent((Reparto & " - " & Utility.GetCodeValue(DBData, "an_prz_reparti", Reparto.Trim, "CODICE", "DESCRIZIONE", True)).ToString)
            End If
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            ' The value is the sum of the hours-by-people figures of every line closed in this
            ' reparto, e.g. lines at 34 and 15 give 49.00.
            TableReparto.AddContent(Decimal.Parse(TotaleRepOrePersone).ToString("N2"))
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(4)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")

            'verifichiamo che sia controllo
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
            Cell = Row.AddCell()
            Cell.Width = New Siberix.Report.RelativeWidth(6)
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TableReparto = Cell.AddText
            TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TableReparto.Style = StileRepartoTot
            TableReparto.AddContent(" ")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the day's total of hours times people at the bottom of the last nested table used
    ''' that day.
    ''' </summary>
    Private Sub GeneraReportPDF_Dati_ReportTotale(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal Reparto As String, ByRef TotaleRepertOrePersone As Decimal)
        Try
            'recupero il titolo dello stile
            Dim StileReparto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Brown)

            ' Table is Nothing when no row ever opened a group, so a day without usable recordings
            ' gets no total row.
            If Table IsNot Nothing Then
                'aggiungo la riga totale
                Dim Row As Siberix.Report.Table.IRow = Table.AddRow()

                Row.Spacings.Bottom = 5

                Dim Cell As Siberix.Report.Table.ICell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(26)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Dim TableReparto As Siberix.Report.Text.IText = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                TableReparto.AddContent("Totale aziendale ore * n. persone ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                ' Receives TotaleGeneralePersone, summed over every processed row of the day
                ' across all reparti and lines.
                TableReparto.AddContent(Decimal.Parse(TotaleRepertOrePersone).ToString("N2"))
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(8)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")

                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(4)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")

                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")

                'verifichiamo che sia controllo
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Right
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")
                Cell = Row.AddCell()
                Cell.Width = New Siberix.Report.RelativeWidth(6)
                Cell.Paddings.Vertical = 1
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TableReparto = Cell.AddText
                TableReparto.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TableReparto.Style = StileReparto
                TableReparto.AddContent(" ")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
#End Region

End Class
