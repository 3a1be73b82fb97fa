' Produces the operator control registration form as a PDF for one quality-control record. It
' returns the generated path passed through Utility.CryptData, or an empty string on failure. The
' public entry points open or receive two ODBC connections, DBData and DBSys, and hand them down.
' GeneraDocumentoPDF loads the control, its lot header and the linked production order, then
' builds the page header, the footer and a data container. The body writes a heading row, a
' repeating column header with one column per analysis at level OP01, and a block of rows per
' sample, reusing the column widths the header computed. Failures in the control, lot, order,
' combination and sample steps propagate and stop publishing, while the footer, heading row and
' column header only log theirs.
Imports TelnoVan
Imports Siberix.Report
Imports Siberix.Graphics
Imports PWKernel
Imports System.Data.Odbc

Public Class GALDANEX_ModuloControlloOperatore

    ''' <summary>
    ''' Session data taken from the constructor. DBAziendaString and DBString feed the two
    ''' connections, and Utente is passed to every LogRecord call in this class.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login. It is used here for logging, building the output path,
    ''' CryptData, the date check and the signer-name lookup.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Loads the production order and the press/mould/compound combination linked to it.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    ''' <summary>
    ''' Loads the control, lot headers, analyses, samples and each sample's readings.
    ''' </summary>
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita


    ''' <summary>
    ''' All three helpers are bound to the login given here, so one instance serves that session. No
    ''' connection is opened until GeneraStampa is called.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
    End Sub


    ''' <summary>
    ''' Overload that owns its connections. It opens DBData from DBAziendaString and DBSys from
    ''' DBString, delegates to the three-argument overload and closes both. It returns that
    ''' overload's result, or an empty string when opening or closing fails.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveControllo As Integer) As String
        Dim DBData As New OdbcConnection
        Dim DBSys As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' If this second Open fails, DBData is already open, and the Finally below closes it.
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            ' Assigning to the function name with three arguments calls the connection-taking
            ' overload, not this one again. That overload catches its own errors and returns an
            ' empty string, so this Catch mostly sees connection failures.
            GeneraStampa = GeneraStampa(DBData, DBSys, ChiaveControllo)

            ' Closed here on success. The Finally checks State first, so a connection is never
            ' closed twice.
            DBData.Close()
            DBSys.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            GeneraStampa = ""
        Finally
            ' Runs on both paths. After a failed Open or a failed delegate call, a connection may
            ' still be open, and it is released here.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function


    ''' <summary>
    ''' Both connections must already be open. DBData serves the quality, order and report-parameter
    ''' data, and DBSys is used only for the page header. The caller keeps ownership, and neither
    ''' connection is closed here. The result is the CryptData form of the written path, or an empty
    ''' string after the error is logged.
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal ChiaveControllo As Integer) As String
        Try

            ' The name depends only on the key. Key 42 gives ModuloControlloOperatore_42.pdf, so
            ' printing the same control again targets the same file name.
            Dim NomeFile As String = "ModuloControlloOperatore_" & ChiaveControllo & ".pdf"
            ' The file name is appended to the folder from CreatePath with no separator added
            ' here.
            Dim CompleteName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGenericData, "GENERIC", "", "", 0, "") + NomeFile
            Dim Report As New Siberix.Report.Report()

            ' GeneraDocumentoPDF logs its errors and rethrows them, so a missing control, lot
            ' header or order never reaches Publish.
            ' This Catch also sees failures from CreatePath, Publish or CryptData.
            GeneraDocumentoPDF(DBData, DBSys, Report, ChiaveControllo)
            ' Writes the PDF to CompleteName. The string returned below is that same path passed
            ' through CryptData, not the file content.
            Report.Publish(CompleteName, Siberix.Report.FileFormat.PDF)
            Return Utility.CryptData(CompleteName)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The empty string is the only failure signal callers get. The exception itself is
            ' only written to the log.
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Builds one A4 portrait section into Report: the page header, the footer and the data
    ''' container. Errors are logged here and rethrown.
    ''' </summary>
    Private Sub GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal ChiaveControllo As Integer)
        ' Every data check below throws a short code string as its message, so the log shows which
        ' lookup failed.
        Try
            '--------------Creazione della nuova sekzione sotto forma di A4 verticale
            Dim Section As Section.ISection = Report.AddSection
            '--------------Format semplice di pagina A4
            Section.PageSize = PageSizes.A4
            Section.PageOrientation = PageOrientation.Portrait

            'estraggo il control
            Dim Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti = FunzioniControlloQualita.RecuperaControlloQualitaLotti(DBData, ChiaveControllo)
            ' A Chiave of zero or less means the control was not found. The exception is logged by
            ' the Catch below and again by the public GeneraStampa.
            If Controllo.Chiave <= 0 Then Throw New Exception("er_RecuperaControlloQualitaLotti")

            ' The lot header is reached through the control's ChiaveTestataLotto. It carries the
            ' origin type and the key of the originating order.
            Dim Testata As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Controllo.ChiaveTestataLotto)
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")

            Dim OrdineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            ' Only lots whose origin is OrdineCommessa are supported. Any other origin type
            ' throws, so no PDF is produced for such a lot.
            Select Case Testata.TipoRiferimentoOrigine
                Case PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineCommessa
                    ' The lot's origin key is used as the production-order key. The order supplies
                    ' DataOrdine for the parameter lookup below, and CodiceProdotto, NumeroOrdine
                    ' and Chiave for the body.
                    OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, Testata.ChiaveTestataRiferimentoOrigine, False, FunzioniCommenti.ModalitaRestituzioneNota.NessuncaModifica)
                    If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                Case Else : Throw New Exception("er_ TipoRiferimentoOrigine")
            End Select

            Dim Titolo As String = "MODULO DI REGISTRAZIONE CONTROLLI OPERATORE"
            ' These stay empty when no parameter row applies, leaving a subtitle made only of
            ' separators.
            Dim Sottotitolo As String = ""
            Dim Data As String = ""
            Dim Descrizione1 As String = ""
            Dim Descrizione2 As String = ""

            'parte header testata
            Dim strSql = "SELECT * FROM galdanex_detreport WHERE CODICEMODULO='HTPMODCONTROLOPER' AND DATA<=?"
            strSql += " ORDER BY DATA DESC"
            Dim myCmd As New OdbcCommand(strSql, DBData)
            ' ODBC binds parameters by position to the ?, so the name @DATA plays no part in
            ' matching.
            myCmd.Parameters.AddWithValue("@DATA", CStr(OrdineProduzione.DataOrdine))
            Dim myReader As OdbcDataReader = myCmd.ExecuteReader()
            ' The Finally closes the reader even if a column read fails, so it is not left open on
            ' the shared DBData connection used by the later lookups.
            Try
            If myReader.Read Then
                ' PARAMETRO1 opens the subtitle, followed by PARAMETRO2 and PARAMETRO3 joined by a
                ' dash.
                Data = CStr(myReader("PARAMETRO1"))
                Descrizione1 = CStr(myReader("PARAMETRO2"))
                Descrizione2 = CStr(myReader("PARAMETRO3"))
            End If
            Finally
            myReader.Close()
            End Try

            ' Example: parameters A, B and C give "A    B - C". With no parameter row, only the
            ' spaces and the dash remain.
            Sottotitolo = Data + "    " + Descrizione1 + " - " + Descrizione2

            Dim Reporter As New PWKernel.Report(Login)
            ' This is the only use of DBSys in the class. The title and subtitle built above are
            ' passed to the shared header routine together with the other arguments as given.
            Reporter.GALDANEX_Header_O(DBSys, Section, Titolo, "", Sottotitolo, "", True)
            'parte footer
            GeneraDocumentoPDF_Footer(Section)

            '--------------Creazione del nuovo container
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            ' The body receives the control and order loaded above, and fills the container named
            ' ContainerDati in this section.
            GeneraDocumentoPDF_Body(DBData, Container, Controllo, OrdineProduzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrown after logging, so the public GeneraStampa logs the same error again and
            ' returns an empty string.
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Adds a 20-unit footer and sets the section's page numbering in 8-point Arial. Errors are
    ''' only logged, so a failure here still lets the rest of the PDF be built and published.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Section.ISection)
        Try
            Dim StyleFooter As Text.Style = New Text.Style(New Font("Arial", 8), Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            Footer.Repeat = True
            Footer.Height = 20

            Dim PageNumbering As New Section.PageNumbering
            ' The report library fills {0} and {1} when pages are laid out.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StyleFooter
            PageNumbering.OffsetY = -3
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False
            Section.PageNumbering = PageNumbering

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Builds everything inside the data container. It writes the heading row first, then one main
    ''' table whose repeating header lists the analyses and whose rows hold the samples. The
    ''' combination and both lists are loaded once here and shared with the helpers.
    ''' Controllo.Chiave alone selects the analyses and the samples. Errors are logged and rethrown.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            Dim LightGrayBrush As New SolidColorBrush(New Color(226, 226, 226))
            Dim StyleHeader As Text.Style = New Text.Style(New Font("Arial", 12), Brushes.Black)
            Dim StyleHeaderTab As Text.Style = New Text.Style(New Font("Arial", 9), Brushes.Black)
            Dim StyleBody As Text.Style = New Text.Style(New Font("Arial", 7), Brushes.Black)


            ' The press/mould/compound combination is looked up by the order key passed as a
            ' string. If it is missing, the exception is logged at the end of this method and
            ' passed on, and no PDF is published.
            Dim Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, CStr(OrdineProduzione.Chiave))
            If Combinazione.Chiave <= 0 Then Throw New Exception("er_ CombinazionePresseStampiMescoleSuOrdine")

            ' Both lists come from the same control key: the analyses decide the columns and the
            ' samples decide the row blocks. Their entries are later read as
            ' AnalisiControlloQualitaLotti and CampioneControlloQualitaLotti, so an element of
            ' another type fails at that cast.
            Dim ListaAnalisi As ArrayList = FunzioniControlloQualita.RecuperaListaAnalisiControlloQualitaLotti(DBData, Controllo.Chiave)
            Dim ListaCampioni As ArrayList = FunzioniControlloQualita.RecuperaListaCampioniControlloQualitaLotti(DBData, Controllo.Chiave)

            Dim Stampo As String = If(Combinazione.Stampo Is Nothing, "", Combinazione.Stampo)
            Dim Pressa As String = If(Combinazione.Pressa Is Nothing, "", Combinazione.Pressa)
            Dim Mescola As String = If(Combinazione.Mescola Is Nothing, "", Combinazione.Mescola)

            'stampo l'header
            GeneraDocumentoPDF_Body_Intestazione(DBData, Container, Controllo, OrdineProduzione, Combinazione)

            'dichiarazione campi dinamici a seconda del numero di parametri
            Dim WidthPrimaCella As Integer = 8
            Dim WidthCelle As Integer = 10
            ' WidthUltimaCella goes ByRef to the header builder, which recomputes the remainder;
            ' the Integer variable receives the converted Decimal when the call returns. The value
            ' it holds then goes by value to the row builder, so the header must be built before
            ' the rows.
            Dim WidthUltimaCella As Integer = 100 'sommatoria del 15 che è lo spazio rimasto

            'creo la tabella principale
            Dim TablePrincipale As Table.ITable = Container.AddTable
            '100%
            TablePrincipale.Width = New RelativeWidth(100)
            'margini tabella
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5
            'bordi della tabella
            TablePrincipale.Borders.Left = New Border(Pens.LightGray)
            ' The table draws only left and bottom borders. Each cell draws its own top or right
            ' edges, and together they close the grid.
            TablePrincipale.Borders.Bottom = New Border(Pens.LightGray)

            'creo l'header della tabella ed importo le descrizioni dei parametri dinamici
            GeneraDocumentoPDF_Body_Header(DBData, TablePrincipale, Controllo, OrdineProduzione, ListaAnalisi, ListaCampioni, WidthCelle, WidthPrimaCella, WidthUltimaCella)

            'creo il body della tabella ed importo tutti i valori separatamente
            GeneraDocumentoPDF_Body_Body(DBData, TablePrincipale, Controllo, OrdineProduzione, ListaAnalisi, ListaCampioni, WidthCelle, WidthPrimaCella, WidthUltimaCella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The same exception is logged at each level it passes through: here, in
            ' GeneraDocumentoPDF and in GeneraStampa, three times in all.
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Writes one row of three label/value pairs above the main table: the article code, the order
    ''' number under the label Lotto, and the press. Each label cell is 8 wide and each value cell
    ''' 25.3, 99.9 in total. Errors are only logged, so a failed heading leaves the document to go
    ''' on without it, or with part of it.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Intestazione(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, _
                                                     ByVal Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, _
                                                     ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, _
                                                     ByVal Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine)
        Try
            Dim LightGrayBrush As New SolidColorBrush(New Color(226, 226, 226))
            Dim StyleHeader As Text.Style = New Text.Style(New Font("Arial", 12), Brushes.Black)
            Dim StyleHeaderTab As Text.Style = New Text.Style(New Font("Arial", 9), Brushes.Black)
            Dim StyleBody As Text.Style = New Text.Style(New Font("Arial", 7), Brushes.Black)

            Dim Stampo As String = If(Combinazione.Stampo Is Nothing, "", Combinazione.Stampo)
            ' Nothing becomes an empty string, so AddContent always receives text for the press.
            Dim Pressa As String = If(Combinazione.Pressa Is Nothing, "", Combinazione.Pressa)
            Dim Mescola As String = If(Combinazione.Mescola Is Nothing, "", Combinazione.Mescola)

            'creo la tabella principale
            Dim TablePrincipale As Table.ITable = Container.AddTable
            '100%
            TablePrincipale.Width = New RelativeWidth(100)
            'margini tabella
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5
            'bordi della tabella
            TablePrincipale.Borders.Bottom = New Border(Pens.LightGray)

            Dim Cell As Table.ICell
            Dim Rigo As Table.IRow

            Rigo = TablePrincipale.AddRow
            Cell = Rigo.AddCell
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text0 As Text.IText = Cell.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text0.Style = StyleHeader
            Text0.AddContent("Articolo : ")
            ' Value cells draw no left border because the label cell before them already draws its
            ' right one.
            Cell = Rigo.AddCell
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(25.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text0 = Cell.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text0.Style = StyleHeader
            Text0.AddContent(OrdineProduzione.CodiceProdotto)

            Cell = Rigo.AddCell
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text0 = Cell.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text0.Style = StyleHeader
            Text0.AddContent("Lotto : ")
            Cell = Rigo.AddCell
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(25.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text0 = Cell.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text0.Style = StyleHeader
            Text0.AddContent(OrdineProduzione.NumeroOrdine)

            Cell = Rigo.AddCell
            Cell.Borders.Left = New Border(Pens.LightGray)
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(8)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text0 = Cell.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text0.Style = StyleHeader
            Text0.AddContent("Pressa : ")
            Cell = Rigo.AddCell
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(25.3)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text0 = Cell.AddText
            Text0.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text0.Style = StyleHeader
            Text0.AddContent(Pressa)

        Catch ex As Exception
            ' Only logged: a failure here does not stop the column header or the sample rows from
            ' being built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Fills the main table's header with a nested three-row table: analysis names, target value
    ''' with tolerances, and check frequency. Only analyses with LivelloAnalisi OP01 get a column,
    ''' in list order. The three width arguments are reset here, and WidthUltimaCella leaves holding
    ''' the filler width that the sample rows reuse. Errors are only logged, so the rows may still
    ''' print under a partial header.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Header(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Table.ITable, _
                                               ByVal Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, _
                                               ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, _
                                               ByVal ListaAnalisi As ArrayList, _
                                               ByVal ListaCampioni As ArrayList, _
                                               ByRef WidthCelle As Decimal, _
                                               ByRef WidthPrimaCella As Decimal, _
                                               ByRef WidthUltimaCella As Decimal)
        Try
            Dim LightGrayBrush As New SolidColorBrush(New Color(226, 226, 226))
            Dim StyleHeader As Text.Style = New Text.Style(New Font("Arial", 12), Brushes.Black)
            Dim StyleHeaderTab As Text.Style = New Text.Style(New Font("Arial", 9), Brushes.Black)
            Dim StyleBody As Text.Style = New Text.Style(New Font("Arial", 7), Brushes.Black)

            ' Resetting makes the result independent of the caller's values. Only WidthUltimaCella
            ' changes after this point.
            WidthPrimaCella = 8
            WidthCelle = 10
            WidthUltimaCella = 100

            'creo l'header della tabella
            Dim Header As Table.IHeader = TablePrincipale.Header
            Header.Repeat = True
            Dim Cell As Table.ICell
            Dim Rigo As Table.IRow
            Dim Testo As Text.IText

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'RIGA PER LE DESCRIZIONI analisi - 1
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim TabellaAnalisi As Table.ITable
            ' The header holds a single cell containing its own table, so the widths given per
            ' cell in the three rows below line up with each other.
            TabellaAnalisi = Header.AddCell.AddTable
            TabellaAnalisi.Spacings.All = 0

            'scrivo la prima descrizione che sarà sempre quella del control
            Rigo = TabellaAnalisi.AddRow
            Cell = Rigo.AddCell
            Cell.Background.Brush = LightGrayBrush
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(WidthPrimaCella)
            ' The label column is taken from the 100 budget once, and each analysis cell takes 10
            ' more. Example: three OP01 analyses leave 100 - 8 - 30 = 62 for the filler cell.
            WidthUltimaCella -= WidthPrimaCella
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleHeaderTab
            Testo.AddContent("Controllo")

            Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti

            'scrivo tutte le descrizioni relative alle analisi
            For Each Analisi In ListaAnalisi
                ' Analyses at any other level get no column here. The sample rows apply the same
                ' OP01 filter, which keeps each value under its heading.
                If Analisi.LivelloAnalisi <> "OP01" Then Continue For

                Cell = Rigo.AddCell
                Cell.Background.Brush = LightGrayBrush
                Cell.Borders.Top = New Border(Pens.LightGray)
                Cell.Borders.Right = New Border(Pens.LightGray)
                Cell.Width = New RelativeWidth(WidthCelle)
                ' The literal 10 equals WidthCelle as reset above. If one changes, the other must
                ' follow, or the filler no longer brings the row to 100.
                WidthUltimaCella -= 10
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = StyleHeaderTab
                Testo.AddContent(Analisi.Descrizione)
            Next

            'cella per coprire eventuali spazi vuoti
            If WidthUltimaCella > 0 Then
                Cell = Rigo.AddCell
                Cell.Background.Brush = LightGrayBrush
                Cell.Borders.Top = New Border(Pens.LightGray)
                Cell.Borders.Right = New Border(Pens.LightGray)
                Cell.Width = New RelativeWidth(WidthUltimaCella)
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'RIGA PER LE DESCRIZIONI campioni - 2
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Rigo = TabellaAnalisi.AddRow
            Cell = Rigo.AddCell
            Cell.Background.Brush = LightGrayBrush
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(WidthPrimaCella)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleBody
            Testo.AddContent("")

            'scrivo tutte le descrizioni relative alle analisi
            For Each Analisi In ListaAnalisi
                If Analisi.LivelloAnalisi <> "OP01" Then Continue For

                Cell = Rigo.AddCell
                Cell.Background.Brush = LightGrayBrush
                Cell.Borders.Top = New Border(Pens.LightGray)
                Cell.Borders.Right = New Border(Pens.LightGray)
                Cell.Width = New RelativeWidth(WidthCelle)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = StyleBody
                ' A numeric analysis shows its base value with NumeroDecimali decimals, then a new
                ' line with its tolerances. Example: base 12.5, tolerances -0.1 and 0.2, two
                ' decimals give "12.50" then "-0.10 +0.20", with separators following the current
                ' culture.
                If Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.Numero Then
                    Testo.AddContent(Analisi.ValoreBase.ToString("N" & CStr(Analisi.NumeroDecimali)))
                    Testo.AddContent(Environment.NewLine)
                    ' A zero tolerance is left out. A positive value gets an explicit plus sign,
                    ' and a negative one already carries its minus from ToString.
                    If Analisi.TolleranzaNegativa <> 0 Then
                        If Analisi.TolleranzaNegativa > 0 Then
                            Testo.AddContent("+" & Analisi.TolleranzaNegativa.ToString("N" & CStr(Analisi.NumeroDecimali)))
                        Else
                            Testo.AddContent(Analisi.TolleranzaNegativa.ToString("N" & CStr(Analisi.NumeroDecimali)))
                        End If
                    End If
                    ' The positive tolerance is preceded by a space to keep it apart from the
                    ' negative one, even when that one was left out.
                    If Analisi.TolleranzaPositiva <> 0 Then
                        If Analisi.TolleranzaPositiva > 0 Then
                            Testo.AddContent(" +" & Analisi.TolleranzaPositiva.ToString("N" & CStr(Analisi.NumeroDecimali)))
                        Else
                            Testo.AddContent(" " & Analisi.TolleranzaPositiva.ToString("N" & CStr(Analisi.NumeroDecimali)))
                        End If
                    End If
                ElseIf Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.Tempo Then
                    ' Time analyses store seconds: a ValoreBase of 90 prints as 00:01:30, and a
                    ' tolerance of -30 as -00:00:30. Other measurement types, such as SiNo, leave
                    ' this cell empty.
                    Testo.AddContent(TimeSpan.FromSeconds(CDbl(Analisi.ValoreBase)).ToString())
                    Testo.AddContent(Environment.NewLine)
                    If Analisi.TolleranzaNegativa <> 0 Then
                        If Analisi.TolleranzaNegativa > 0 Then
                            Testo.AddContent("+" & TimeSpan.FromSeconds(CDbl(Analisi.TolleranzaNegativa)).ToString())
                        Else
                            Testo.AddContent(TimeSpan.FromSeconds(CDbl(Analisi.TolleranzaNegativa)).ToString())
                        End If
                    End If
                    If Analisi.TolleranzaPositiva <> 0 Then
                        If Analisi.TolleranzaPositiva > 0 Then
                            Testo.AddContent(" +" & TimeSpan.FromSeconds(CDbl(Analisi.TolleranzaPositiva)).ToString())
                        Else
                            Testo.AddContent(" " & TimeSpan.FromSeconds(CDbl(Analisi.TolleranzaPositiva)).ToString())
                        End If
                    End If
                End If
            Next

            'cella per coprire eventuali spazi vuoti
            If WidthUltimaCella > 0 Then
                Cell = Rigo.AddCell
                Cell.Background.Brush = LightGrayBrush
                Cell.Borders.Top = New Border(Pens.LightGray)
                Cell.Borders.Right = New Border(Pens.LightGray)
                Cell.Width = New RelativeWidth(WidthUltimaCella)
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'RIGA PER LE DESCRIZIONI analisi - 3
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            Rigo = TabellaAnalisi.AddRow
            Cell = Rigo.AddCell
            Cell.Background.Brush = LightGrayBrush
            Cell.Borders.Top = New Border(Pens.LightGray)
            Cell.Borders.Right = New Border(Pens.LightGray)
            Cell.Width = New RelativeWidth(WidthPrimaCella)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Testo = Cell.AddText
            Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Testo.Style = StyleBody
            Testo.AddContent("Frequenza")

            'scrivo tutte le descrizioni relative alle analisi
            For Each Analisi In ListaAnalisi
                Dim AnalisiLocal As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = Analisi
                If AnalisiLocal.LivelloAnalisi <> "OP01" Then Continue For

                Cell = Rigo.AddCell
                Cell.Background.Brush = LightGrayBrush
                Cell.Borders.Top = New Border(Pens.LightGray)
                Cell.Borders.Right = New Border(Pens.LightGray)
                Cell.Width = New RelativeWidth(WidthCelle)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                Testo = Cell.AddText
                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo.Style = StyleBody
                ' A non-blank DescrizioneFrequenza takes precedence over the enum text. If(...,
                ' "") treats Nothing as blank.
                If (If(AnalisiLocal.DescrizioneFrequenza, "").Trim <> "") Then 'ho compilato anche la descrizione
                    Testo.AddContent(AnalisiLocal.DescrizioneFrequenza)
                Else
                    ' Frequency values not listed in this Select leave the cell empty.
                    Select Case AnalisiLocal.Frequenza
                        Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.InizioProduzione
                            Testo.AddContent("Inizio produzione")
                        Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.CambioScatola
                            Testo.AddContent("Cambio scatola")
                        Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.FineProduzione
                            Testo.AddContent("Fine produzione")
                        Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.CicloProduzione
                            Testo.AddContent("Ciclo produzione")
                        Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.FrequenzaOraria
                            ' Hourly frequencies print pieces and hours with no decimals: PezziPzH
                            ' 50 and OrePzH 2 give "50pz / 2H".
                            Testo.AddContent(AnalisiLocal.PezziPzH.ToString("N0") & "pz / " & AnalisiLocal.OrePzH.ToString("N0") & "H")
                        Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.InizioProdCambioScatola
                            Testo.AddContent("Inizio produzione + Cambio scatola")
                        Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.InizioProdFreqOraria
                            Testo.AddContent("Inizio produzione + " & AnalisiLocal.PezziPzH.ToString("N0") & "pz / " & AnalisiLocal.OrePzH.ToString("N0") & "H")
                        Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.InizioProdCambioScatolaFreqOraria
                            Testo.AddContent("Inizio produzione + Cambio scatola + " & AnalisiLocal.PezziPzH.ToString("N0") & "pz / " & AnalisiLocal.OrePzH.ToString("N0") & "H")
                    End Select
                End If
            Next

            'cella per coprire eventuali spazi vuoti
            If WidthUltimaCella > 0 Then
                Cell = Rigo.AddCell
                Cell.Background.Brush = LightGrayBrush
                Cell.Borders.Top = New Border(Pens.LightGray)
                Cell.Borders.Right = New Border(Pens.LightGray)
                Cell.Width = New RelativeWidth(WidthUltimaCella)
            End If

        Catch ex As Exception
            ' Only logged. The row builder still runs, using whatever WidthUltimaCella held when
            ' the error occurred.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' For each sample, adds one row of the main table holding a nested table of six rows:
    ''' readings, outcome, compound lot, date, signer and an empty notes row. Columns follow the
    ''' OP01 analyses in list order with the widths the header left, so values line up with their
    ''' headings. Readings are loaded per sample, and the lot header and signer name per cell, so
    ''' database calls grow with samples times analyses.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Body(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Table.ITable, _
                                             ByVal Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, _
                                             ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, _
                                             ByVal ListaAnalisi As ArrayList, _
                                             ByVal ListaCampioni As ArrayList, _
                                             ByVal WidthCelle As Decimal, _
                                             ByVal WidthPrimaCella As Decimal, _
                                             ByVal WidthUltimaCella As Decimal)
        Try
            Dim LightGrayBrush As New SolidColorBrush(New Color(226, 226, 226))
            Dim StyleHeader As Text.Style = New Text.Style(New Font("Arial", 12), Brushes.Black)
            Dim StyleHeaderTab As Text.Style = New Text.Style(New Font("Arial", 9), Brushes.Black)
            Dim StyleBody As Text.Style = New Text.Style(New Font("Arial", 7), Brushes.Black)

            Dim Campione As PWKernel.FunzioniControlloQualita.CampioneControlloQualitaLotti
            'effettuo il loop su tutti i campioni del control
            For Each Campione In ListaCampioni

                ' One query per sample loads its readings. The six row loops below search this
                ' list instead of the database.
                Dim ListaRilevazioni As ArrayList = FunzioniControlloQualita.RecuperaListaRilevazioniCampioneControlloQualitaLotti(DBData, Campione.Chiave)

                'scrivo la prima riga
                Dim RigoCampione As Table.IRow = TablePrincipale.AddRow
                Dim CellaCampione As Table.ICell = RigoCampione.AddCell
                Dim TabellaRilevazioniCampione As Table.ITable = CellaCampione.AddTable
                TabellaRilevazioniCampione.Width = New RelativeWidth(100)
                TabellaRilevazioniCampione.KeepSolid = True

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'stampo la riga delle rilevazioni alle analisi - nello specifico non devo stampare le analisi non presenti
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                Dim AnalisiPresenteInCampione As Boolean = False
                Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                For Each Analisi In ListaAnalisi
                    If Analisi.LivelloAnalisi <> "OP01" Then Continue For

                    'devo controllare che almeno ci sia una rilevazione relativa all'analisi del loop
                    'altrimenti non la stampo
                    Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                    For Each Rilevazione In ListaRilevazioni
                        If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                            AnalisiPresenteInCampione = True
                            Exit For
                        End If
                    Next
                Next

                ' A sample whose readings all belong to analyses without a column prints nothing
                ' more.
                If AnalisiPresenteInCampione Then
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'stampo la riga dei risultati vero e propri - valori
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    Dim Rigo As Table.IRow
                    Dim Cell As Table.ICell
                    Dim Testo As Text.IText

                    Rigo = TabellaRilevazioniCampione.AddRow
                    Cell = Rigo.AddCell
                    Cell.Borders.Top = New Border(Pens.LightGray)
                    Cell.Borders.Right = New Border(Pens.LightGray)
                    Cell.Width = New RelativeWidth(WidthPrimaCella)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBody
                    Testo.AddContent("Rilevazione")

                    'ciclo su tutte le analisi per inserirmi i risultati vero e propri
                    For Each Analisi In ListaAnalisi
                        Dim AnalisiLocal As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = Analisi
                        If AnalisiLocal.LivelloAnalisi <> "OP01" Then Continue For

                        'ricerco la rilevazione effettiva
                        Dim Rilevazione As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                        ' The whole list is scanned with no early exit, so when several readings
                        ' share an analysis, the last one wins. Without a match the freshly
                        ' created record remains, and the cell is filled only when Chiave is above
                        ' zero.
                        For Each RilevazioneSearch As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                            If RilevazioneSearch.ChiaveAnalisi = AnalisiLocal.Chiave Then Rilevazione = RilevazioneSearch
                        Next

                        ' Every OP01 analysis gets a cell even without a reading, keeping the
                        ' column count equal to the header's.
                        Cell = Rigo.AddCell
                        Cell.Borders.Top = New Border(Pens.LightGray)
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthCelle)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText
                        Testo.Style = StyleBody
                        If Rilevazione.Chiave > 0 Then
                            ' Numbers and times are right-aligned, yes/no results centred, and
                            ' text left-aligned.
                            If AnalisiLocal.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.Numero Then
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                                Testo.AddContent(Rilevazione.ValoreNumerico.ToString("N" & CStr(AnalisiLocal.NumeroDecimali)))
                            ElseIf AnalisiLocal.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.SiNo Then
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                                ' Boolean.Parse accepts only "True" or "False", ignoring case and
                                ' surrounding spaces. Any other text, or Nothing, throws. The
                                ' Catch at the end of this method then logs it and passes it
                                ' on, so no form missing the remaining samples is published.
                                If Boolean.Parse(Rilevazione.ValoreText) Then
                                    Testo.AddContent("OK")
                                Else
                                    Testo.AddContent("X")
                                End If
                            ElseIf AnalisiLocal.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.Tempo Then
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Right
                                ' ValoreNumerico is read as seconds, as the base value is in the
                                ' header.
                                Testo.AddContent(TimeSpan.FromSeconds(CDbl(Rilevazione.ValoreNumerico)).ToString())
                            Else
                                Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                ' Any other measurement type prints ValoreText as stored.
                                Testo.AddContent(Rilevazione.ValoreText)
                            End If
                        End If
                    Next

                    'cella per coprire eventuali spazi vuoti
                    If WidthUltimaCella > 0 Then
                        Cell = Rigo.AddCell
                        Cell.Borders.Top = New Border(Pens.LightGray)
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthUltimaCella)
                    End If

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'stampo la riga dell'esito
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    Rigo = TabellaRilevazioniCampione.AddRow
                    ' The rows after the first draw no top border. The right borders and the
                    ' table's left border form the grid, and the notes row closes it at the
                    ' bottom.
                    Cell = Rigo.AddCell
                    Cell.Borders.Right = New Border(Pens.LightGray)
                    Cell.Width = New RelativeWidth(WidthPrimaCella)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBody
                    Testo.AddContent("Esito")

                    'ciclo su tutte le analisi per inserirmi i risultati vero e propri
                    For Each Analisi In ListaAnalisi
                        Dim AnalisiLocal As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = Analisi
                        If AnalisiLocal.LivelloAnalisi <> "OP01" Then Continue For

                        'ricerco la rilevazione effettiva
                        Dim Rilevazione As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                        For Each RilevazioneSearch As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                            If RilevazioneSearch.ChiaveAnalisi = AnalisiLocal.Chiave Then Rilevazione = RilevazioneSearch
                        Next

                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthCelle)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        Testo.Style = StyleBody
                        If Rilevazione.Chiave > 0 Then
                            ' Both OK variants print OK and both negative variants print NEGATIVO.
                            ' Any other outcome leaves the cell empty.
                            Select Case Rilevazione.Esito
                                Case PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.OK
                                    Testo.AddContent("OK")
                                Case PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.OKppressoCampioni
                                    Testo.AddContent("OK")
                                Case PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.Negativo
                                    Testo.AddContent("NEGATIVO")
                                Case PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.NegativoppressoCampioni
                                    Testo.AddContent("NEGATIVO")
                            End Select
                        End If
                    Next

                    'cella per coprire eventuali spazi vuoti
                    If WidthUltimaCella > 0 Then
                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthUltimaCella)
                    End If

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'stampo la riga del n.lotto mescola
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    Rigo = TabellaRilevazioniCampione.AddRow
                    Cell = Rigo.AddCell
                    Cell.Borders.Right = New Border(Pens.LightGray)
                    Cell.Width = New RelativeWidth(WidthPrimaCella)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBody
                    Testo.AddContent("n. lotto mescola")

                    'ciclo su tutte le analisi per inserirmi i risultati vero e propri
                    For Each Analisi In ListaAnalisi
                        Dim AnalisiLocal As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = Analisi
                        If AnalisiLocal.LivelloAnalisi <> "OP01" Then Continue For

                        'ricerco la rilevazione effettiva
                        Dim Rilevazione As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                        For Each RilevazioneSearch As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                            If RilevazioneSearch.ChiaveAnalisi = AnalisiLocal.Chiave Then Rilevazione = RilevazioneSearch
                        Next

                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthCelle)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        Testo.Style = StyleBody
                        ' Only readings linked to an origin lot show a compound lot. The lot
                        ' header is read once per such cell, and a missing one throws, which stops
                        ' the whole PDF.
                        If Rilevazione.Chiave > 0 AndAlso Rilevazione.ChiaveTestataLottoOrigine > 0 Then
                            Dim Lotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Rilevazione.ChiaveTestataLottoOrigine)
                            If Lotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")
                            Testo.AddContent(Lotto.LottoInterno)
                        End If
                    Next

                    'cella per coprire eventuali spazi vuoti
                    If WidthUltimaCella > 0 Then
                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthUltimaCella)
                    End If

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'stampo la riga della data
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    Rigo = TabellaRilevazioniCampione.AddRow
                    Cell = Rigo.AddCell
                    Cell.Borders.Right = New Border(Pens.LightGray)
                    Cell.Width = New RelativeWidth(WidthPrimaCella)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBody
                    Testo.AddContent("Data")

                    'ciclo su tutte le analisi per inserirmi i risultati vero e propri
                    For Each Analisi In ListaAnalisi
                        Dim AnalisiLocal As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = Analisi
                        If AnalisiLocal.LivelloAnalisi <> "OP01" Then Continue For

                        'ricerco la rilevazione effettiva
                        Dim Rilevazione As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                        For Each RilevazioneSearch As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                            If RilevazioneSearch.ChiaveAnalisi = AnalisiLocal.Chiave Then Rilevazione = RilevazioneSearch
                        Next

                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthCelle)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        Testo.Style = StyleBody
                        ' The date, written as yyyyMMdd, must pass Utility.IsDate. Only then, and
                        ' with a positive Chiave, is the full date and time printed as dd/MM/yyyy
                        ' HH:mm.
                        If Rilevazione.Chiave > 0 AndAlso Utility.IsDate(Rilevazione.DataOraCreazione.ToString("yyyyMMdd")) Then
                            Testo.AddContent(Rilevazione.DataOraCreazione.ToString("dd/MM/yyyy HH:mm"))
                        End If
                    Next

                    'cella per coprire eventuali spazi vuoti
                    If WidthUltimaCella > 0 Then
                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthUltimaCella)
                    End If

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'stampo la riga della firma
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    Rigo = TabellaRilevazioniCampione.AddRow
                    Cell = Rigo.AddCell
                    Cell.Borders.Right = New Border(Pens.LightGray)
                    Cell.Width = New RelativeWidth(WidthPrimaCella)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBody
                    Testo.AddContent("Firma")

                    'ciclo su tutte le analisi per inserirmi i risultati vero e propri
                    For Each Analisi In ListaAnalisi
                        Dim AnalisiLocal As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = Analisi
                        If AnalisiLocal.LivelloAnalisi <> "OP01" Then Continue For

                        'ricerco la rilevazione effettiva
                        Dim Rilevazione As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                        For Each RilevazioneSearch As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti In ListaRilevazioni
                            If RilevazioneSearch.ChiaveAnalisi = AnalisiLocal.Chiave Then Rilevazione = RilevazioneSearch
                        Next

                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthCelle)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Testo.Style = StyleBody
                        ' A blank or Nothing DipendenteCreazione leaves the cell empty. Otherwise
                        ' the code is looked up in an_enti by CODICE, and RAGIONE is printed.
                        If Rilevazione.Chiave > 0 AndAlso (If(Rilevazione.DipendenteCreazione, "").Trim <> "") Then
                            ' Appending "" turns a Nothing lookup result into an empty string
                            ' before ToString.
                            Testo.AddContent((Utility.GetCodeValue(DBData, "an_enti", Rilevazione.DipendenteCreazione, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").ToString)
                        End If
                    Next

                    'cella per coprire eventuali spazi vuoti
                    If WidthUltimaCella > 0 Then
                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthUltimaCella)
                    End If

                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'stampo la riga delle note
                    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Rigo = TabellaRilevazioniCampione.AddRow
                    ' The notes row has only empty cells. It is the only row here that draws
                    ' bottom borders, which closes each sample's block.
                    Cell = Rigo.AddCell
                    Cell.Borders.Right = New Border(Pens.LightGray)
                    Cell.Borders.Bottom = New Border(Pens.LightGray)
                    Cell.Width = New RelativeWidth(WidthPrimaCella)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Testo = Cell.AddText
                    Testo.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Testo.Style = StyleBody
                    Testo.AddContent(" ")

                    'ciclo su tutte le analisi per inserirmi i risultati vero e propri
                    For Each Analisi In ListaAnalisi
                        Dim AnalisiLocal As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti = Analisi
                        If AnalisiLocal.LivelloAnalisi <> "OP01" Then Continue For

                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Borders.Bottom = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthCelle)
                        Cell.Paddings.Vertical = 3
                        Cell.Paddings.Horizontal = 3
                        Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                        Testo = Cell.AddText
                        Testo.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        Testo.Style = StyleBody
                    Next

                    'cella per coprire eventuali spazi vuoti
                    If WidthUltimaCella > 0 Then
                        Cell = Rigo.AddCell
                        Cell.Borders.Right = New Border(Pens.LightGray)
                        Cell.Borders.Bottom = New Border(Pens.LightGray)
                        Cell.Width = New RelativeWidth(WidthUltimaCella)
                    End If
                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rethrown after logging. GeneraDocumentoPDF and GeneraStampa log it again, and no
            ' file is published.
            Throw
        End Try
    End Sub

End Class
