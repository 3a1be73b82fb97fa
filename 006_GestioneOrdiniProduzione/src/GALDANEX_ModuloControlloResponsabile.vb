' Builds a landscape A4 PDF form for one quality-control record, publishes it, and returns its
' path encrypted by Utility.CryptData, or an empty string on failure. The key-only GeneraStampa
' opens the company and system connections and passes them to the overload, which creates the
' report and calls GeneraDocumentoPDF. That method loads the control, its lot header and the
' production order, reads the version text, then adds the page header, the footer and a data
' container that GeneraDocumentoPDF_Body fills. The body draws a heading table, a repeating column
' header and one block per sample, and all of them share one column layout built from the RE01
' analyses.
Imports PWKernel.FunzioniControlloQualita

''' <summary>
''' Holds one login and three helper objects built from it, and every method reads these fields, so
''' an instance is tied to the user and databases of that login.
''' </summary>
Public Class GALDANEX_ModuloControlloResponsabile
    ''' <summary>
    ''' Supplies both connection strings and the user name written with each logged error, and it is
    ''' handed to every helper built in the constructor.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Used for logging, building the output path, encrypting the returned path, checking dates and
    ''' looking up names from codes.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Loads production order rows and press, mould and compound combinations; the code tells a
    ''' found record from a missing one by testing its Chiave for a value above zero.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    ''' <summary>
    ''' Loads the control, lot headers, analyses, samples and readings, and single records get the
    ''' same Chiave above zero test.
    ''' </summary>
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita

    ''' <summary>
    ''' All helpers share the given login, so they read the same databases and log under the same
    ''' user; no connection is opened here, only in the key-only GeneraStampa.
    ''' </summary>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
    End Sub

    ''' <summary>
    ''' Entry point that owns its connections: it opens them, delegates to the overload, then closes
    ''' them and returns the overload's result, or an empty string if anything here throws.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveControllo As Integer) As String

        ' Both connections are created before the Try so the Finally block can test their state
        ' even when opening one of them fails.
        Dim DBData As New Odbc.OdbcConnection, DBSys As New Odbc.OdbcConnection

        Try

            '-- apertura connessione database aziendale e di sistema
            DBData.ConnectionString = Login.DBAziendaString : DBData.Open()
            ' DBData serves every data query in this class; DBSys is only passed on to the shared
            ' page-header builder.
            DBSys.ConnectionString = Login.DBString : DBSys.Open()

            ' The overload catches its own errors and returns an empty string, so this method's
            ' Catch mostly sees failures from opening or closing the connections.
            GeneraStampa = GeneraStampa(DBData, DBSys, ChiaveControllo)

            '-- chiusura connessioni database
            DBData.Close() : DBSys.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An empty string is the failure signal for callers of both overloads.
            GeneraStampa = ""
        Finally
            ' Closing again here covers the paths where an exception skipped the explicit Close
            ' above, and the state test avoids closing a connection that is already closed.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> Data.ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload for callers that already hold open connections; it never opens or closes them. It
    ''' returns the encrypted full path of the published file, or an empty string when any step
    ''' throws.
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal ChiaveControllo As Integer) As String

        Try

            '-- creazione report
            Dim FileName As String = "ModuloControlloResponsabile_" & ChiaveControllo & ".pdf"
            ' The control key forms the name, so key 42 gives ModuloControlloResponsabile_42.pdf
            ' and printing the same control again targets the same path. The name is appended
            ' directly to the folder string that CreatePath returns.
            Dim FilePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & FileName
            ' The whole report is built in memory by GeneraDocumentoPDF before anything is
            ' written, and Publish runs only if that call returns without throwing.
            Dim Report As New Siberix.Report.Report

            '-- generazione documento
            GeneraDocumentoPDF(DBData, DBSys, Report, ChiaveControllo)

            '-- pubblicazione file
            Report.Publish(FilePath, Siberix.Report.FileFormat.Pdf)

            ' The caller receives the path after CryptData, not the plain file path.
            Return Utility.CryptData(FilePath)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Exceptions thrown here or in the helpers are logged and passed on, so GeneraStampa
    ''' publishes nothing and returns "".
    ''' </summary>
    Private Sub GeneraDocumentoPDF(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal ChiaveControllo As Integer)

        ' The steps run in a fixed order. The control, its lot header and the production order
        ' must all be found before any page content is added, so a missing record aborts before
        ' the section even exists.
        Try

            ' Reads the control by its key from the company database; its ChiaveTestataLotto links
            ' to the lot header that is loaded next.
            Dim ControlloRicerca As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti = FunzioniControlloQualita.RecuperaControlloQualitaLotti(DBData, ChiaveControllo)
            ' A key of zero or less is treated as not found. This method's own Catch logs the
            ' throw and passes it on, so the caller publishes nothing.
            If ControlloRicerca.Chiave <= 0 Then Throw New Exception("er_RecuperaControlloQualitaLotti")

            ' The origin fields of the lot header decide which document the form describes, and
            ' its Chiave must be positive just like the control's.
            Dim TestataLottoRicerca As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, ControlloRicerca.ChiaveTestataLotto)
            If TestataLottoRicerca.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")

            ' Starts as an empty order and is replaced only in the accepted branch below.
            Dim OrdineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

            ' Only origin type 3 is accepted, and for it the origin header key selects the
            ' production order row, with the user filter set to Irrilevante. Any other type
            ' throws, so lots with other origins get no form.
            If TestataLottoRicerca.TipoRiferimentoOrigine = 3 Then
                '-- ordine di produzione
                OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, TestataLottoRicerca.ChiaveTestataRiferimentoOrigine, UtenteFiltro:=PWKernel.FunzioniOrdiniProduzione.UtenteFiltroOrdineProduzione.Irrilevante)
                ' A production order row that cannot be found aborts the print in the same way as
                ' a missing control.
                If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
            Else
                Throw New Exception("er_ TipoRiferimentoOrigine")
            End If

            '----------------------
            ' PAGINA: A4 ORIZZONTALE
            '----------------------
            Dim PaginaA4O As Siberix.Report.Section.ISection = Report.AddSection

            ' The landscape A4 page gives the width that the wide table of analysis columns below
            ' is laid out in.
            PaginaA4O.PageSize = Siberix.Report.PageSizes.A4
            PaginaA4O.PageOrientation = Siberix.Report.PageOrientation.Landscape

            '-- SICERCA LA VERSIONE DEL DOCUMENTO IN FUNZIONE DELLA DATA DELL'ORDINE
            Dim Intestazione As String = "MODULO DI REGISTRAZIONE RESPONSABILE CONTROLLO"
            ' Versione, Approvazione and Distribuzione stay empty if the query below returns no
            ' rows.
            Dim Versione As String = ""
            Dim Approvazione As String = ""
            Dim Distribuzione As String = ""
            Dim Note As String = ""

            ' Picks the version rows for this form code whose DATA is on or before the order date.
            ' The rows come in ascending order and the loop overwrites the three values, so the
            ' last row read wins, which is the one with the latest qualifying date. Example: with
            ' rows dated D1 < D2 < D3 and the order dated between D2 and D3, D2's parameters are
            ' used.
            Dim SQL As String = "SELECT * FROM galdanex_detreport WHERE CODICEMODULO='HTPMODCONTROLRESP'" &
                " AND DATA<=?"
            SQL += " ORDER BY DATA"

            Dim CommandSQL As New Odbc.OdbcCommand(SQL, DBData)
            ' ODBC binds the ? placeholder by position, so the name given here plays no part; the
            ' order date fills the single parameter.
            CommandSQL.Parameters.AddWithValue("DATA", OrdineProduzione.DataOrdine)
            ' The inner Try closes the reader even when a value conversion throws, so the
            ' connection is free again for the queries that follow.
            Dim RecordSet As Odbc.OdbcDataReader = CommandSQL.ExecuteReader
            Try

            While RecordSet.Read
                ' Assigning a database null to a String throws here. The Catch below logs it
                ' and passes it on, so nothing is published.
                Versione = RecordSet("PARAMETRO1")
                Approvazione = RecordSet("PARAMETRO2")
                Distribuzione = RecordSet("PARAMETRO3")
            End While

            Finally
                RecordSet.Close()
            End Try
            ' Joins the three parameters with four spaces and a dash. When no row matched, the
            ' result is four spaces followed by " - ".
            Versione = Versione & "    " & Approvazione & " - " & Distribuzione

            ' Passes the system connection, the section, the fixed title and the assembled version
            ' line to the shared page-header builder.
            Dim Report_ As New PWKernel.Report(Login)
            Report_.GALDANEX_Header_O(DBSys, PaginaA4O, Intestazione, "", Versione)
            ' The footer is added before the data container. Its errors are logged but not
            ' rethrown, so a failed footer still leaves a document that can be published.
            GeneraDocumentoPDF_Footer(PaginaA4O)

            ' Everything below the page header goes into this one named container, and the body
            ' methods fill it in order.
            Dim Container As Siberix.Report.IContainer = PaginaA4O.AddContainer("ContainerDati")
            GeneraDocumentoPDF_Body(DBData, Container, OrdineProduzione, ControlloRicerca)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Adds a footer of height 20 that repeats on each page, plus page numbering. Errors are logged
    ''' and swallowed, so the caller carries on without these parts.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)

        Try

            '-- stili
            Dim StileFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            '-- footer pagina
            Dim MyFooter As Siberix.Report.Section.IFooter = Section.AddFooter()
            ' Repeat makes the footer appear on every page of the section, not only on the first.
            MyFooter.Repeat = True
            MyFooter.Height = 20.0F '-- altezza piè di pagina

            '-- autonumber pagina
            Dim MyNumber As New Siberix.Report.Section.PageNumbering
            ' The two placeholders in the template take the page number and the page count.
            MyNumber.Template = "Pagina {0} di {1}"
            MyNumber.Style = StileFooter
            MyNumber.OffsetY = -3
            MyNumber.Continue = False
            MyNumber.SkipFirst = False

            ' The numbering object built above applies to the section only once it is assigned
            ' here.
            Section.PageNumbering = MyNumber

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Loads everything the table needs, then draws the heading block, the repeating table header
    ''' and one block per sample, in that order. Errors are logged and rethrown, so a failure here
    ''' cancels publishing.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body(ByRef DBData As Odbc.OdbcConnection, Container As Siberix.Report.IContainer, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti)

        Try

            '-- stili
            Dim StileFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileHeader1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileHeader2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIntestazioneCentrale1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIntestazioneCentrale2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitoliCampi As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim StileDatiCampi As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            '-- recupera id ricalco ordine
            Dim Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, OrdineProduzione.Chiave)
            ' The press, mould and compound combination must exist. Without it the error is
            ' logged and passed on, and nothing is published.
            If Combinazione.Chiave <= 0 Then Throw New Exception("er_ CombinazionePresseStampiMescoleSuOrdine")

            '-- recupera la lista delle analisi
            Dim ListaAnalisi As ArrayList = FunzioniControlloQualita.RecuperaListaAnalisiControlloQualitaLotti(DBData, Controllo.Chiave)

            '-- recupera la lista dei capioni
            Dim ListaCampioni As ArrayList = FunzioniControlloQualita.RecuperaListaCampioniControlloQualitaLotti(DBData, Controllo.Chiave)

            '-- genera la testata
            GeneraDocumentoPDF_Body_Intestazione(DBData, Container, OrdineProduzione, Controllo, Combinazione)

            '-- genera tabella controllo
            Dim WidthPrimaCella As Integer = 8
            ' These starting widths are replaced: the header method sets all three through its
            ' ByRef parameters before the body method reads them.
            Dim WidthCelle As Integer = 10
            ' Relative widths share one total of 100. The label column takes 8 and each RE01
            ' analysis column takes 10, and whatever remains becomes a filler column.
            Dim WidthUltimaCella As Integer = 100

            ' TablePrincipale is added to the container after the heading table, so it appears
            ' beneath it.
            Dim TablePrincipale As Siberix.Report.Table.ITable = Container.AddTable

            ' The table spans the full width. Its spacing and its left and bottom borders frame
            ' the whole grid, while each cell draws its own top and right borders.
            TablePrincipale.Width = New Siberix.Report.RelativeWidth(100)
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            TablePrincipale.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            TablePrincipale.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' The header must run before the body because it computes the filler width that every
            ' body row reuses; without it the rows would keep the initial remainder of 100.
            GeneraDocumentoPDF_Body_Header(DBData, TablePrincipale, OrdineProduzione, Controllo, ListaAnalisi, ListaCampioni, WidthCelle, WidthPrimaCella, WidthUltimaCella)

            '-- genera corpo con le rilevazioni
            GeneraDocumentoPDF_Body_Body(DBData, TablePrincipale, OrdineProduzione, Controllo, ListaAnalisi, ListaCampioni, WidthCelle, WidthPrimaCella, WidthUltimaCella)

        Catch ex As Exception
            ' The error is logged, then rethrown, so GeneraDocumentoPDF logs it again and the
            ' print fails.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Draws the two-row heading table: article, lot and press on the first row, and the
    ''' production-start approval with its date and signer on the second. Errors are logged and not
    ''' rethrown, so a failure leaves the heading partial while the rest of the form is still built.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Intestazione(ByRef DBData As Odbc.OdbcConnection, Container As Siberix.Report.IContainer, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine)

        Try

            '-- stili
            Dim StileFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileHeader1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileHeader2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIntestazioneCentrale1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIntestazioneCentrale2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitoliCampi As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim StileDatiCampi As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            ' If(x, "") turns a missing combination field into an empty string, so a missing value
            ' prints as an empty cell instead of failing.
            Dim Stampo As String = If(Combinazione.Stampo, "")
            Dim Pressa As String = If(Combinazione.Pressa, "")
            Dim Mescola As String = If(Combinazione.Mescola, "")

            '-- -- -- -- 
            ' TESTATA 
            '-- -- -- -- 
            Dim TableTestata As Siberix.Report.Table.ITable = Container.AddTable
            ' TableTestata frames only its bottom edge. Each cell adds its own top and right
            ' borders, and the label cells also add a left one.
            TableTestata.Width = New Siberix.Report.RelativeWidth(100)
            TableTestata.Spacings.Top = 20
            TableTestata.Spacings.Right = 20
            TableTestata.Spacings.Left = 20
            TableTestata.Spacings.Bottom = 5
            TableTestata.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' Row one alternates label cells of width 8 with value cells of width 25.3, and three
            ' such pairs give 99.9 of the 100 total.
            Dim RowIntestazione As Siberix.Report.Table.IRow = TableTestata.AddRow
            Dim Cell As Siberix.Report.Table.ICell = RowIntestazione.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Siberix.Report.Text.IText = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            Text.AddContent("Articolo : ")

            Cell = RowIntestazione.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(25.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            ' The article code comes from the production order row loaded in GeneraDocumentoPDF.
            Text.AddContent(OrdineProduzione.CodiceProdotto)

            Cell = RowIntestazione.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            Text.AddContent("Lotto : ")

            Cell = RowIntestazione.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(25.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            ' The lot cell shows the production order number.
            Text.AddContent(OrdineProduzione.NumeroOrdine)

            Cell = RowIntestazione.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            Text.AddContent("Pressa : ")

            Cell = RowIntestazione.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(25.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            Text.AddContent(Pressa)

            ' Row two puts the approval caption in one cell of width 33.3, then the Data and Firma
            ' label and value pairs: 33.3 + 8 + 25.3 + 8 + 25.3 also gives 99.9.
            RowIntestazione = TableTestata.AddRow
            Cell = RowIntestazione.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(33.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            Text.AddContent("BENESTARE AVVIO PRODUZIONE RAQ")

            Cell = RowIntestazione.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            Text.AddContent("Data : ")

            Cell = RowIntestazione.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(25.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            ' An unset DateTime has year 1, so the cell stays empty unless an approval time is
            ' recorded. A recorded time prints as day/month/year hours:minutes.
            If Combinazione.DataOraBenestareAvvio.Year > 1 Then
                Text.AddContent(Combinazione.DataOraBenestareAvvio.ToString("dd/MM/yyyy HH:mm"))
            End If

            Cell = RowIntestazione.AddCell
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            Text.AddContent("Firma : ")

            Cell = RowIntestazione.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(25.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileIntestazioneCentrale1
            ' A blank or missing employee code prints nothing. Otherwise Utility.GetCodeValue
            ' looks up the RAGIONE column of an_enti by CODICE, and appending an empty string
            ' turns a Nothing result into text before trimming.
            If (If(Combinazione.DipendenteBenestareAvvio, "")).Trim() <> "" Then
                '-- recupera ragione dipendente benestare avvio
                Text.AddContent((Utility.GetCodeValue(DBData, "an_enti", Combinazione.DipendenteBenestareAvvio, "CODICE", "RAGIONE") & "").ToString().Trim)
            End If

        Catch ex As Exception
            ' The error is swallowed here, unlike in the page and body methods, so the main table
            ' below is still drawn.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the repeating header of the table with three rows: analysis names, base values with
    ''' tolerances, and check frequency. Only analyses with LivelloAnalisi RE01 get a column, and
    ''' every row repeats the same cell sequence so the columns line up with the sample blocks drawn
    ''' later. Errors are logged and swallowed.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Header(ByRef DBData As Odbc.OdbcConnection, TablePrincipale As Siberix.Report.Table.ITable, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti,
                                   ListaAnalisi As ArrayList, ListaCampioni As ArrayList,
                                   ByRef WidthCelle As Decimal, ByRef WidthPrimaCella As Decimal, ByRef WidthUltimaCella As Decimal)

        Try

            '-- stili
            Dim colorHeader As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(226, 226, 226))
            Dim StileIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)
            Dim StileTitoliCampi As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim StileDatiCampi As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat makes this header print again at the top of each page the table spans.
            Header.Repeat = True
            ' The header holds a single cell that contains a nested table, so the three header
            ' rows live in that inner table and not in TablePrincipale itself.
            Dim CellaPrincipale As Siberix.Report.Table.ICell = Header.AddCell
            Dim TablePrincipaleInterna As Siberix.Report.Table.ITable = CellaPrincipale.AddTable
            TablePrincipaleInterna.Spacings.All = 0

            '-- -- -- -- -- -- -- -- -- -- 
            ' gestione delle larghezze    
            '-- -- -- -- -- -- -- -- -- -- 
            WidthPrimaCella = 8
            ' Setting the widths through the ByRef parameters makes this method the single source
            ' of column widths, and it replaces the values the caller passed in.
            WidthCelle = 10
            WidthUltimaCella = 100

            '-- -- -- -- 
            ' RIGA: 1 
            '-- -- -- -- 
            Dim Row As Siberix.Report.Table.IRow = TablePrincipaleInterna.AddRow
            ' Row one holds the Controllo label, then one cell with the Descrizione of each RE01
            ' analysis.
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Background.Brush = colorHeader
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
            ' WidthUltimaCella tracks what is left of the 100 total: 8 is taken here, then 10 for
            ' each RE01 analysis in the loop below.
            WidthUltimaCella -= WidthPrimaCella
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Siberix.Report.Text.IText = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileTitoliCampi
            Text.AddContent("Controllo")

            '-- - - - - - - - - - - - - - - -
            ' CICLO PER AGGIUNGERE LE CELLE
            '-- - - - - - - - - - - - - - - -            
            For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                ' This RE01 test selects the columns, and the same filter appears in every loop of
                ' both the header and the body. Changing it in only one place would shift the
                ' columns.
                If VAnalisi.LivelloAnalisi = "RE01" Then
                    '-- creazione cella
                    Cell = Row.AddCell
                    Cell.Background.Brush = colorHeader
                    Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                    ' Worked example: with 5 RE01 analyses the remainder is 100 - 8 - 50 = 42.
                    ' With 10 or more it is -8 or less, and then no filler cell is added.
                    WidthUltimaCella -= 10
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = StileTitoliCampi
                    Text.AddContent(VAnalisi.Descrizione)
                End If
            Next
            '-- - - - - - - - - - - - - - - -
            ' fine: CICLO PER AGGIUNGERE LE CELLE
            '-- - - - - - - - - - - - - - - -

            '-- completamento della linea
            If WidthUltimaCella > 0 Then
                ' The filler cell pads the row to the full width. Rows two and three and every
                ' body row use the same condition, so all rows keep the same number of cells.
                Cell = Row.AddCell
                Cell.Background.Brush = colorHeader
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
            End If

            '-- -- -- -- 
            ' RIGA: 2 
            '-- -- -- -- 
            Row = TablePrincipaleInterna.AddRow
            Cell = Row.AddCell
            Cell.Background.Brush = colorHeader
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileDatiCampi
            ' The label cell of the second row is left empty.
            Text.AddContent("")

            '-- - - - - - - - - - - - - - - -
            ' CICLO PER AGGIUNGERE LE CELLE
            '-- - - - - - - - - - - - - - - -
            For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                If VAnalisi.LivelloAnalisi = "RE01" Then
                    '-- creazione cella
                    Cell = Row.AddCell
                    Cell.Background.Brush = colorHeader
                    Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = StileDatiCampi
                    ' NUMERICA shows the base value and its tolerances with NumeroDecimali
                    ' decimals, in the current culture's number format. Example: base 12.5,
                    ' tolerances -0.3 and 0.2, 2 decimals give 12.50 on one line and -0.30 +0.20
                    ' on the next; a zero tolerance is left out.
                    If VAnalisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.NUMERICA Then
                        Text.AddContent(VAnalisi.ValoreBase.ToString("N" & VAnalisi.NumeroDecimali))

                        Text.AddContent(Environment.NewLine)
                        '-- qui ci aggiungiamo la tolleranza negativa
                        If VAnalisi.TolleranzaNegativa <> 0 Then
                            ' A positive value gets an explicit +, while a negative one already
                            ' carries its minus sign from the formatting.
                            If VAnalisi.TolleranzaNegativa > 0 Then
                                Text.AddContent("+" & VAnalisi.TolleranzaNegativa.ToString("N" & VAnalisi.NumeroDecimali))
                            Else
                                Text.AddContent(VAnalisi.TolleranzaNegativa.ToString("N" & VAnalisi.NumeroDecimali))
                            End If
                        End If

                        '-- qui ci aggiungiamo la tolleranza positiva
                        If VAnalisi.TolleranzaPositiva <> 0 Then
                            If VAnalisi.TolleranzaPositiva > 0 Then
                                Text.AddContent(" +" & VAnalisi.TolleranzaPositiva.ToString("N" & VAnalisi.NumeroDecimali))
                            Else
                                Text.AddContent(" " & VAnalisi.TolleranzaPositiva.ToString("N" & VAnalisi.NumeroDecimali))
                            End If
                        End If
                    ElseIf VAnalisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.TEMPO Then
                        ' TEMPO values are seconds shown as a TimeSpan, so 90 becomes 00:01:30.
                        ' The tolerances get fixed - and + prefixes, so a TolleranzaNegativa of 30
                        ' prints as -00:00:30.
                        Text.AddContent(TimeSpan.FromSeconds(VAnalisi.ValoreBase).ToString)

                        Text.AddContent(Environment.NewLine)
                        '-- qui ci aggiungiamo la tolleranza negativa
                        If VAnalisi.TolleranzaNegativa <> 0 Then
                            Text.AddContent(" -" & TimeSpan.FromSeconds(VAnalisi.TolleranzaNegativa).ToString)
                        End If

                        '-- qui ci aggiungiamo la tolleranza positiva
                        If VAnalisi.TolleranzaPositiva <> 0 Then
                            Text.AddContent(" +" & TimeSpan.FromSeconds(VAnalisi.TolleranzaPositiva).ToString)
                        End If
                    End If
                End If
            Next
            '-- - - - - - - - - - - - - - - -
            ' fine: CICLO PER AGGIUNGERE LE CELLE
            '-- - - - - - - - - - - - - - - -


            '-- completamento della linea
            If WidthUltimaCella > 0 Then
                Cell = Row.AddCell
                Cell.Background.Brush = colorHeader
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
            End If

            '-- -- -- -- 
            ' RIGA: 3 
            '-- -- -- -- 
            Row = TablePrincipaleInterna.AddRow
            Cell = Row.AddCell
            Cell.Background.Brush = colorHeader
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = StileDatiCampi
            Text.AddContent("Frequenza")

            '-- - - - - - - - - - - - - - - -
            ' CICLO PER AGGIUNGERE LE CELLE
            '-- - - - - - - - - - - - - - - -
            For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = VAnalisi
                If Analisi.LivelloAnalisi = "RE01" Then
                    '-- creazione cella
                    Cell = Row.AddCell
                    Cell.Background.Brush = colorHeader
                    Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cell.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = StileDatiCampi
                    ' A non-blank DescrizioneFrequenza overrides the built-in captions. Only when
                    ' it is empty or missing is the Frequenza value mapped to the text below.
                    If (If(Analisi.DescrizioneFrequenza, "")).Trim <> "" Then
                        Text.AddContent(Analisi.DescrizioneFrequenza)

                    Else
                        ' A Frequenza value that none of these branches matches leaves the cell
                        ' empty.
                        If Analisi.Frequenza = PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.INIZIO_PRODUZIONE Then
                            Text.AddContent("Inizio produzione")

                        ElseIf Analisi.Frequenza = PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.CAMBIO_SCATOLA Then
                            Text.AddContent("Cambio scatola")

                        ElseIf Analisi.Frequenza = PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.FINE_PRODUZIONE Then
                            Text.AddContent("Fine produzione")

                        ElseIf Analisi.Frequenza = PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.CICLO_PRODUZIONE Then
                            Text.AddContent("Ciclo produzione")

                        ElseIf Analisi.Frequenza = PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.PEZZI_ORE Then
                            ' N0 rounds PezziPzH and OrePzH to whole numbers, so 500 and 2 print
                            ' as 500pz / 2H.
                            Text.AddContent(Analisi.PezziPzH.ToString("N0") & "pz / " & Analisi.OrePzH.ToString("N0") & "H")

                        ElseIf Analisi.Frequenza = PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.INIZIO_PRODUZIONE_CAMBIO_SCATOLA Then
                            Text.AddContent("Inizio produzione + Cambio scatola")

                        ElseIf Analisi.Frequenza = PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.INIZIO_PRODUZIONE_PEZZI_ORE Then
                            ' The combined frequencies join the fixed captions and the
                            ' pieces/hours text with " + " in the same order as their names.
                            Text.AddContent("Inizio produzione + " & Analisi.PezziPzH.ToString("N0") & "pz / " & Analisi.OrePzH.ToString("N0") & "H")

                        ElseIf Analisi.Frequenza = PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.INIZIO_PRODUZIONE_CAMBIO_SCATOLA_PEZZI_ORE Then
                            Text.AddContent("Inizio produzione + Cambio scatola + " & Analisi.PezziPzH.ToString("N0") & "pz / " & Analisi.OrePzH.ToString("N0") & "H")
                        End If
                    End If
                End If
            Next
            '-- - - - - - - - - - - - - - - -
            ' fine: CICLO PER AGGIUNGERE LE CELLE
            '-- - - - - - - - - - - - - - - -

            '-- completamento della linea
            If WidthUltimaCella > 0 Then
                Cell = Row.AddCell
                Cell.Background.Brush = colorHeader
                Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
            End If

        Catch ex As Exception
            ' The error is swallowed, so a header failure still lets the sample blocks be drawn
            ' below the header rows already finished.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one block per sample to TablePrincipale. A sample is drawn only if it has a reading for
    ''' at least one RE01 analysis. Each block has six rows: readings, outcome, compound lot, date,
    ''' signer, and a closing row of empty bordered cells. Errors, including a missing compound lot,
    ''' are logged and rethrown, so nothing is published.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Body(ByRef DBData As Odbc.OdbcConnection, TablePrincipale As Siberix.Report.Table.ITable, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti,
                                   ListaAnalisi As ArrayList, ListaCampioni As ArrayList,
                                   WidthCelle As Decimal, WidthPrimaCella As Decimal, WidthUltimaCella As Decimal)

        Try

            '-- stili
            Dim colorHeader As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(226, 226, 226))
            Dim StileFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileHeader1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileHeader2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIntestazioneCentrale1 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileIntestazioneCentrale2 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileTitoliCampi As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim StileDatiCampi As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            '-- -- -- -- -- -- -- -- -- -- 
            ' CICLO per i campioni  
            '-- -- -- -- -- -- -- -- -- -- 
            For Each Campione As PWKernel.FunzioniControlloQualita.CampioneControlloQualitaLotti In ListaCampioni
                '-- carica le rilevazioni del campione
                Dim ListaRilevazioni = FunzioniControlloQualita.RecuperaListaRilevazioniCampioneControlloQualitaLotti(DBData, Campione.Chiave)

                '-- verifica se esiste almeno una rilevazione
                '-- devo anche verificare che sia valorizzata la rilevazione di livello RE01
                Dim EsisteRilevazione As Boolean = False
                ' Exit For leaves only the inner loop; the outer loop keeps running, but the flag
                ' can only stay True. Readings that belong to non-RE01 analyses do not count, so a
                ' sample that has only those is skipped entirely.
                For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                    Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = VAnalisi
                    If Analisi.LivelloAnalisi = "RE01" Then
                        For Each VRilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                            Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti = VRilevazione
                            If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                EsisteRilevazione = True
                                Exit For
                            End If
                        Next
                    End If
                Next

                '-- se esiste almeno una rilevazione
                '-- allora carico questo campione
                If EsisteRilevazione = True Then

                    ' Each sample gets one row in the outer table, holding a nested full-width
                    ' table, so the six rows below are laid out as one unit.
                    Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow
                    Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
                    Dim TablePrincipaleInterna As Siberix.Report.Table.ITable = Cell.AddTable
                    TablePrincipaleInterna.Width = New Siberix.Report.RelativeWidth(100)
                    ' KeepSolid asks the report library to keep the sample's nested table together
                    ' instead of splitting it across pages.
                    TablePrincipaleInterna.KeepSolid = True

                    '-- -- -- -- 
                    ' RIGA: 1  
                    '-- -- -- -- 
                    Dim RowCampione As Siberix.Report.Table.IRow = TablePrincipaleInterna.AddRow
                    ' The label column uses WidthPrimaCella, so it matches the first column of the
                    ' header.
                    Dim CellCampione As Siberix.Report.Table.ICell = RowCampione.AddCell
                    CellCampione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellCampione.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellCampione.Paddings.Vertical = 3
                    CellCampione.Paddings.Horizontal = 3
                    CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Dim Text As Siberix.Report.Text.IText = CellCampione.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileTitoliCampi
                    Text.AddContent("Rilevazione")

                    '-- - - - - - - - - - - - - - - -
                    ' CICLO PER AGGIUNGERE LE CELLE
                    '-- - - - - - - - - - - - - - - -
                    For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = VAnalisi
                        If Analisi.LivelloAnalisi = "RE01" Then

                            '-- carica la rilevazione appartenente alla analisi corrente
                            '-- solo se exist
                            Dim RilevazioneCorrente As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            ' There is no Exit For, so when several readings share the analysis
                            ' key the last one in ListaRilevazioni is shown. When none match,
                            ' RilevazioneCorrente stays the new empty object, and the Chiave above
                            ' zero test below leaves the cell blank.
                            For Each VRilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti = VRilevazione
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneCorrente = Rilevazione
                                End If
                            Next

                            '-- creazione cella
                            CellCampione = RowCampione.AddCell
                            CellCampione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellCampione.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellCampione.Paddings.Vertical = 3
                            CellCampione.Paddings.Horizontal = 3
                            CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellCampione.AddText
                            Text.Style = StileDatiCampi

                            '-- compilo solo se esiste la rilevazione
                            If RilevazioneCorrente.Chiave > 0 Then

                                ' The cell format follows the analysis type, not the reading:
                                ' NUMERICA is right-aligned with NumeroDecimali decimals,
                                ' CONFORMITA shows OK or X, TEMPO is a TimeSpan built from
                                ' seconds, and any other type prints the raw ValoreText
                                ' left-aligned.
                                If Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.NUMERICA Then
                                    '-- rilevazione numerica
                                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                                    ' Example: a ValoreNumerico of 3.456 with 2 decimals prints as
                                    ' 3.46 in the current culture's format.
                                    Text.AddContent(RilevazioneCorrente.ValoreNumerico.ToString("N" & Analisi.NumeroDecimali))

                                ElseIf Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.CONFORMITA Then
                                    '-- rilevazione OK / X
                                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                                    ' CBool accepts "True"/"False" and numeric text, where
                                    ' nonzero means OK. Any other text throws, and the
                                    ' method-level Catch logs it and passes it on, so no form
                                    ' missing the later samples is published.
                                    If CBool(RilevazioneCorrente.ValoreText) Then
                                        Text.AddContent("OK")
                                    Else
                                        Text.AddContent("X")
                                    End If

                                ElseIf Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.TEMPO Then
                                    '-- rilevazione tempo
                                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                                    ' Seconds become hh:mm:ss, so 3725 prints as 01:02:05.
                                    Text.AddContent(TimeSpan.FromSeconds(RilevazioneCorrente.ValoreNumerico).ToString)
                                Else
                                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                    Text.AddContent(RilevazioneCorrente.ValoreText)
                                End If

                            End If

                        End If
                    Next

                    '-- completamento della linea
                    If WidthUltimaCella > 0 Then
                        ' The filler follows the same rule as in the header and uses the
                        ' WidthUltimaCella passed in, so this row ends where the header rows end.
                        CellCampione = RowCampione.AddCell
                        CellCampione.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellCampione.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    '-- -- -- -- 
                    ' RIGA: 2 OK  
                    '-- -- -- -- 
                    RowCampione = TablePrincipaleInterna.AddRow
                    ' This row and the ones after it set no top border, so they sit directly under
                    ' the cells of the previous row inside the block.
                    CellCampione = RowCampione.AddCell
                    CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellCampione.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellCampione.Paddings.Vertical = 3
                    CellCampione.Paddings.Horizontal = 3
                    CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellCampione.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileDatiCampi
                    Text.AddContent("Esito")

                    '-- - - - - - - - - - - - - - - -
                    ' CICLO PER AGGIUNGERE LE CELLE
                    '-- - - - - - - - - - - - - - - -
                    For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = VAnalisi
                        If Analisi.LivelloAnalisi = "RE01" Then
                            '-- carica la rilevazione appartenente alla analisi corrente
                            '-- solo se exist
                            Dim RilevazioneCorrente As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            ' The same last-match lookup is repeated for every row, which means
                            ' one scan of ListaRilevazioni per RE01 analysis per row.
                            For Each VRilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti = VRilevazione
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneCorrente = Rilevazione
                                End If
                            Next

                            '-- creazione cella
                            CellCampione = RowCampione.AddCell
                            CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellCampione.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellCampione.Paddings.Vertical = 3
                            CellCampione.Paddings.Horizontal = 3
                            CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellCampione.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            Text.Style = StileDatiCampi

                            '-- stato esito della rilevazione
                            If RilevazioneCorrente.Chiave > 0 Then
                                ' POSITIVO_OK_PRODUZIONE and POSITIVO_SCATOLA both print OK,
                                ' and NEGATIVO_OK_PRODUZIONE and NEGATIVO_SCATOLA print
                                ' NEGATIVO. Any other outcome leaves the cell empty.
                                If RilevazioneCorrente.Esito = PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.POSITIVO_OK_PRODUZIONE Then
                                    Text.AddContent("OK")

                                ElseIf RilevazioneCorrente.Esito = PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.POSITIVO_SCATOLA Then
                                    Text.AddContent("OK")

                                ElseIf RilevazioneCorrente.Esito = PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.NEGATIVO_OK_PRODUZIONE Then
                                    Text.AddContent("NEGATIVO")

                                ElseIf RilevazioneCorrente.Esito = PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.NEGATIVO_SCATOLA Then
                                    Text.AddContent("NEGATIVO")

                                End If
                            End If

                        End If
                    Next

                    '-- completamento della linea
                    If WidthUltimaCella > 0 Then
                        CellCampione = RowCampione.AddCell
                        CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellCampione.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    '-- -- -- -- 
                    ' RIGA: 2 OK  
                    '-- -- -- -- 
                    RowCampione = TablePrincipaleInterna.AddRow
                    CellCampione = RowCampione.AddCell
                    CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellCampione.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellCampione.Paddings.Vertical = 3
                    CellCampione.Paddings.Horizontal = 3
                    CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellCampione.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileDatiCampi
                    Text.AddContent("n. lotto mescola")

                    '-- - - - - - - - - - - - - - - -
                    ' CICLO PER AGGIUNGERE LE CELLE
                    '-- - - - - - - - - - - - - - - -
                    For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = VAnalisi
                        If Analisi.LivelloAnalisi = "RE01" Then

                            '-- carica la rilevazione appartenente alla analisi corrente
                            '-- solo se exist
                            Dim RilevazioneCorrente As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            For Each VRilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti = VRilevazione
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneCorrente = Rilevazione
                                End If
                            Next

                            '-- creazione cella
                            CellCampione = RowCampione.AddCell
                            CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellCampione.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellCampione.Paddings.Vertical = 3
                            CellCampione.Paddings.Horizontal = 3
                            CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellCampione.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            Text.Style = StileDatiCampi

                            ' Both a reading and a positive ChiaveTestataLottoOrigine are
                            ' required, so a reading without a lot key leaves the cell empty.
                            If RilevazioneCorrente.Chiave > 0 AndAlso RilevazioneCorrente.ChiaveTestataLottoOrigine > 0 Then
                                '-- recupera il lotto
                                Dim Lotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, RilevazioneCorrente.ChiaveTestataLottoOrigine)
                                ' A lot key that finds no lot header does not leave the cell
                                ' empty; it throws and cancels the whole form.
                                If Lotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")

                                ' The cell shows the LottoInterno of the lot header found.
                                Text.AddContent(Lotto.LottoInterno)
                            End If

                        End If
                    Next

                    '-- completamento della linea
                    If WidthUltimaCella > 0 Then
                        CellCampione = RowCampione.AddCell
                        CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellCampione.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    '-- -- -- -- 
                    ' RIGA: 2   
                    '-- -- -- -- 
                    RowCampione = TablePrincipaleInterna.AddRow
                    CellCampione = RowCampione.AddCell
                    CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellCampione.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellCampione.Paddings.Vertical = 3
                    CellCampione.Paddings.Horizontal = 3
                    CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellCampione.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileDatiCampi
                    Text.AddContent("Data")

                    '-- - - - - - - - - - - - - - - -
                    ' CICLO PER AGGIUNGERE LE CELLE
                    '-- - - - - - - - - - - - - - - -
                    For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = VAnalisi
                        If Analisi.LivelloAnalisi = "RE01" Then

                            '-- carica la rilevazione appartenente alla analisi corrente
                            '-- solo se exist
                            Dim RilevazioneCorrente As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            For Each VRilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti = VRilevazione
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneCorrente = Rilevazione
                                End If
                            Next

                            '-- creazione cella
                            CellCampione = RowCampione.AddCell
                            CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellCampione.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellCampione.Paddings.Vertical = 3
                            CellCampione.Paddings.Horizontal = 3
                            CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellCampione.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            Text.Style = StileDatiCampi

                            ' The timestamp prints only when the reading exists and Utility.IsDate
                            ' accepts its yyyyMMdd form, and the printed text keeps hours and
                            ' minutes.
                            If RilevazioneCorrente.Chiave > 0 AndAlso Utility.IsDate(RilevazioneCorrente.DataOraCreazione.ToString("yyyyMMdd")) Then
                                '-- formatta dataOra
                                Text.AddContent(RilevazioneCorrente.DataOraCreazione.ToString("dd/MM/yyyy HH:mm"))
                            End If

                        End If
                    Next

                    '-- completamento della linea
                    If WidthUltimaCella > 0 Then
                        CellCampione = RowCampione.AddCell
                        CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellCampione.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    '-- -- -- -- 
                    ' RIGA: 2   
                    '-- -- -- -- 
                    RowCampione = TablePrincipaleInterna.AddRow
                    CellCampione = RowCampione.AddCell
                    CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellCampione.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellCampione.Paddings.Vertical = 3
                    CellCampione.Paddings.Horizontal = 3
                    CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellCampione.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileDatiCampi
                    Text.AddContent("Firma")

                    '-- - - - - - - - - - - - - - - -
                    ' CICLO PER AGGIUNGERE LE CELLE
                    '-- - - - - - - - - - - - - - - -
                    For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = VAnalisi
                        If Analisi.LivelloAnalisi = "RE01" Then

                            '-- carica la rilevazione appartenente alla analisi corrente
                            '-- solo se exist
                            Dim RilevazioneCorrente As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            For Each VRilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti = VRilevazione
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneCorrente = Rilevazione
                                End If
                            Next

                            '-- creazione cella
                            CellCampione = RowCampione.AddCell
                            CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellCampione.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellCampione.Paddings.Vertical = 3
                            CellCampione.Paddings.Horizontal = 3
                            CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellCampione.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = StileDatiCampi

                            ' A blank or missing DipendenteCreazione prints nothing. Otherwise the
                            ' name is looked up in an_enti the same way as the approval signer in
                            ' the heading, but without trimming.
                            If RilevazioneCorrente.Chiave > 0 AndAlso (If(RilevazioneCorrente.DipendenteCreazione, "")).Trim() <> "" Then
                                '-- recupera ragione dipendente creazione
                                Text.AddContent((Utility.GetCodeValue(DBData, "an_enti", RilevazioneCorrente.DipendenteCreazione, "CODICE", "RAGIONE") & "").ToString)
                            End If

                        End If
                    Next

                    '-- completamento della linea
                    If WidthUltimaCella > 0 Then
                        CellCampione = RowCampione.AddCell
                        CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellCampione.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    '-- -- -- -- 
                    ' RIGA: 2   
                    '-- -- -- -- 
                    RowCampione = TablePrincipaleInterna.AddRow
                    ' The closing row holds empty cells with bottom borders, which draw the lower
                    ' edge of the sample block.
                    CellCampione = RowCampione.AddCell
                    CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellCampione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellCampione.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellCampione.Paddings.Vertical = 3
                    CellCampione.Paddings.Horizontal = 3
                    CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellCampione.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = StileDatiCampi
                    Text.AddContent(" ")

                    '-- - - - - - - - - - - - - - - -
                    ' CICLO PER AGGIUNGERE LE CELLE
                    '-- - - - - - - - - - - - - - - -
                    For Each VAnalisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = VAnalisi
                        If Analisi.LivelloAnalisi = "RE01" Then

                            '-- creazione cella
                            CellCampione = RowCampione.AddCell
                            CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellCampione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellCampione.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellCampione.Paddings.Vertical = 3
                            CellCampione.Paddings.Horizontal = 3
                            CellCampione.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellCampione.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            Text.Style = StileDatiCampi
                        End If
                    Next

                    '-- completamento della linea
                    If WidthUltimaCella > 0 Then
                        ' The filler here also gets a bottom border, so the lower edge of the
                        ' block runs the full width.
                        CellCampione = RowCampione.AddCell
                        CellCampione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellCampione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellCampione.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                End If

            Next


        Catch ex As Exception
            ' Rethrowing sends the error through GeneraDocumentoPDF_Body and GeneraDocumentoPDF,
            ' which each log it again, up to GeneraStampa, which returns an empty string.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try

    End Sub


End Class
