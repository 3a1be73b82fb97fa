' Builds a PDF for one document key from the rows of velvoro_ordprz_cocate, grouped by product
' with a quantity total per product. It writes the file to the temporary folder and returns its
' path passed through Utility.CryptData. GeneraStampa opens or receives an ODBC connection, resets
' DatiIncompleti and asks GeneraDocumentoPDF to build one A4 portrait section: a page header with
' logo and document number, a page-numbering footer, and a body table. The body's repeating column
' header, data rows, total rows and closing row all use the same 50/30/10/10 width split, so the
' columns line up. Each builder logs and swallows its own errors, and only a failure in the data
' rows stops publication and yields an empty string.
Imports TelnoVan.TelnoVan
Imports PWKernel
Imports System.IO
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text
Imports Siberix.Report.Page
Imports Siberix.Report.Layers
Imports Siberix.Report.Format
Imports Siberix.Graphics

''' <summary>
''' DatiIncompleti is per-run state held on the instance, so two documents built at the same time on
''' one instance would share the flag.
''' </summary>
Public Class VELVORO_DocumentoCarichiDaTerzista

    ''' <summary>
    ''' Supplies the connection string (DBAziendaString) and the user name written with every logged
    ''' error, and is handed to each helper built in the constructor.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Used for the file paths, error logging, code-to-description lookups, the date check and the
    ''' encryption of the returned path.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    Private Language As System.Collections.Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Its RecuperaRigaOrdineProduzione supplies the line, number and date of the production order
    ''' shown on each data row.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    ' Set when the data rows of the body could not all be written.
    Private DatiIncompleti As Boolean

    ''' <summary>
    ''' Builds the helpers once from the same login, so every query and log entry in this class runs
    ''' under that login.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As System.Collections.Generic.Dictionary(Of String, String))
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Language = LanguageValue

        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
    End Sub

    ''' <summary>
    ''' Owns the connection for the whole run: it opens it from the login's database string, builds
    ''' the document through the overload below and closes it. On any exception it logs and returns
    ''' an empty string, which callers must treat as failure.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveDocumento As Integer) As String
        'Crea un nuovo report
        'Nota : Richiede il riferimento a Siberix.ReportWriter in References
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' All report building happens on this single open connection; the header, the body
            ' rows and every description lookup reuse it.
            Dim ReturnValue As String = GeneraStampa(DBData, ChiaveDocumento)

            DBData.Close()

            Return ReturnValue
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An empty string is the only failure signal; no exception leaves this method.
            Return ""
        Finally
            ' Closes the connection on paths where the explicit Close above was not reached. If
            ' Open itself failed, the state is already Closed and nothing is done.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works on a connection the caller has already opened and leaves it open. It returns the
    ''' encrypted output path, or an empty string when the data rows failed or any exception was
    ''' raised.
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ChiaveDocumento As Integer) As String
        Try
            'Compone il nome del file da generare
            Dim NomeDocumentoGenerato As String = "CarichiDaTerzista_" & ChiaveDocumento & ".pdf"
            'Compone il path su cui generare il report
            Dim PathDocumentoGenerato As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TemporaryPath, "GENERIC", "", "", 0, "") & NomeDocumentoGenerato
            'Genera il nuovo report
            Dim rpt As New Siberix.Report.Report
            ' The flag is only ever set to True inside GeneraDocumentoPDF_Body_Dati. Without this
            ' reset, one failed run would block publication in every later run on the same
            ' instance.
            DatiIncompleti = False
            GeneraDocumentoPDF(DBData, rpt, ChiaveDocumento)
            ' Checked after the layout is complete, because the body swallows its own exception
            ' and only reports failure through this flag.
            If DatiIncompleti Then Return ""
            rpt.Publish(PathDocumentoGenerato, Siberix.Report.FileFormat.PDF)
            ' Encrypts the full path, not just the file name. The caller receives this encrypted
            ' string rather than a readable path.
            Return Utility.CryptData(PathDocumentoGenerato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the whole layout into Report. Every step logs and swallows its own errors, so Publish
    ''' still runs afterwards on whatever part of the layout was built, unless the data rows failed.
    ''' </summary>
    Private Sub GeneraDocumentoPDF(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal ChiaveDocumento As Integer)
        Try
            'Imposta il formato della Pagina su A4 verticale
            Dim sec As Siberix.Report.Section.ISection = Report.AddSection()
            ' Every page of the document uses this single section's size and orientation; header
            ' and footer are attached to it before the body.
            sec.PageSize = Siberix.Report.PageSizes.A4
            sec.PageOrientation = PageOrientation.Portrait

            'Aggiunge il Logo aziendale sull'header della pagina
            GeneraDocumentoPDF_Header(DBData, sec, ChiaveDocumento)
            'Inserisce la numerazione delle pagine sul footer
            GeneraDocumentoPDF_Footer(sec)

            ' The body is placed in a named container of the section, after the header and footer
            ' are in place.
            Dim containerDati As IContainer = sec.AddContainer("ContainerDati")
            'Genera le sezioni del Body
            GeneraDocumentoPDF_Body(DBData, containerDati, ChiaveDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    Private Sub GeneraDocumentoPDF_Header(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, ByVal ChiaveDocumento As Integer)
        Try
            'Imposta lo stile del testo
            Dim Stile_Testo_8B As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Stile_Testo_8 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Stile_Testo_16B As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            'Carica i dati del documento da elaborare
            Dim DatiDocumento As System.Data.DataTable
            Dim NumeroDocumento As String = ""
            Dim DataDocumento As Integer = 0
            ' ChiaveDocumento is an Integer, so only digits are concatenated into the statement.
            Dim Sql As String = "SELECT * FROM velvoro_ordprz_cocate WHERE CHIAVEDOCUMENTO=" & ChiaveDocumento
            Dim DBCmd As New System.Data.Odbc.OdbcDataAdapter(Sql, DBData)
            DatiDocumento = New System.Data.DataTable
            DBCmd.Fill(DatiDocumento)
            ' Only the first returned row is read; Exit For stops after it. With no rows, the
            ' title shows "Documento n. " with no number and DataDocumento stays 0.
            For Each Testata_Row As Object In DatiDocumento.Rows
                NumeroDocumento = Testata_Row("NUMERODOCUMENTO")
                ' DATADOCUMENTO is held as an 8-digit year-month-day integer. A null value makes
                ' this implicit conversion throw, and the Catch then leaves the page without any
                ' header, because AddHeader has not yet run.
                DataDocumento = Testata_Row("DATADOCUMENTO")
                Exit For
            Next

            ' Crea l'Header del documento 
            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            ' Height 60 is shared by the logo and the title, and Repeat puts the same header on
            ' every page.
            Header.Repeat = True
            Header.Height = 60

            'Lettura del logo
            Dim file_name = Utility.CreatePath(TypePath.ImagePath, "GENERIC", "", "", 0, "") & "LogoEvveLio.png"
            ' The logo is optional: when the file is not in the image path, the header carries
            ' only the title.
            If System.IO.File.Exists(file_name) Then
                'Carica il file del logo presente nella configurazione del Kernel
                Dim Logo As New Siberix.Graphics.Image(file_name)
                ' Placed at (10,10) with a fixed 76x46 size, the logo ends at y=56, inside the
                ' 60-point header. It ends at x=86, well left of the title at x=200.
                Dim LogoImage As IImage = Header.AddImage(Logo, 10, 10)
                LogoImage.Width = New Siberix.Report.FixedWidth(76)
                LogoImage.Height = New Siberix.Report.FixedHeight(46)
            End If

            ' Aggiunge i dati della testata del documento
            Dim text As Siberix.Report.Text.IText = Header.AddText(200, 20)
            text.Style = Stile_Testo_16B
            text.Alignment = Siberix.Report.TextAlignment.Left
            text.AddContent("Documento n. " & NumeroDocumento)
            ' The date is printed only when Utility.IsDate accepts the 8-digit string. ParseExact
            ' reads it as yyyyMMdd and reprints it as dd/MM/yyyy with slashes.
            If Utility.IsDate(CStr(DataDocumento)) Then text.AddContent(" del " & Date.ParseExact(CStr(DataDocumento), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            'Definisce lo stile della numerazione delle pagine
            Dim PageNumberingStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Crea il Footer del documento e gli assegna un'altezza di 20pt 
            Dim footer As IFooter = Section.AddFooter()
            ' Repeat gives every page its own 20-point footer, and the page numbering below is
            ' attached to the section.
            footer.Repeat = True
            footer.Height = 20

            ' Numerazione Pagine
            Dim NumerazionePagine As New Siberix.Report.Section.PageNumbering
            ' The library fills both placeholders in this template.
            NumerazionePagine.Template = "Pagina {0} di {1}"
            NumerazionePagine.Style = PageNumberingStyle
            NumerazionePagine.OffsetY = -3
            ' Numbering is not continued from an earlier section, and the first page is numbered
            ' too.
            NumerazionePagine.Continue = False
            NumerazionePagine.SkipFirst = False
            Section.PageNumbering = NumerazionePagine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    Private Sub GeneraDocumentoPDF_Body(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal ChiaveDocumento As Integer)
        Try
            'Imposta lo stile del testo
            Dim Stile_Testo_8 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Stile_Testo_10 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)
            Dim Stile_Testo_12 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)

            ' Genera la tabella principale Body
            Dim tableBody As ITable = Container.AddTable()
            ' These spacings frame the whole body table. The top border drawn here sits above the
            ' repeating column header.
            tableBody.Spacings.Horizontal = 20
            tableBody.Spacings.Top = 5
            tableBody.Spacings.Bottom = 20
            tableBody.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Order matters: the column header first, then the grouped data rows, then the closing
            ' row. A failure in the data rows only sets DatiIncompleti, so the closing row is
            ' still added, though publication is then skipped.
            GeneraDocumentoPDF_Body_Header(DBData, tableBody)
            GeneraDocumentoPDF_Body_Dati(DBData, tableBody, ChiaveDocumento)
            ' The closing row has no text. Its four bordered cells reuse the 50/30/10/10 split so
            ' their borders meet the column lines above.
            Dim row As Siberix.Report.Table.IRow = tableBody.AddRow()
            Dim cell As Siberix.Report.Table.ICell = row.AddCell()
            cell.Width = New RelativeWidth(50)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Dim Group As Siberix.Report.IGroup = cell.AddGroup()
            ' The stretcher sits in a group in the first cell of the closing row.
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher()

            ' Imposta la cella successiva
            cell = row.AddCell()
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Width = New RelativeWidth(30)

            ' Imposta la cella successiva
            cell = row.AddCell()
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Width = New RelativeWidth(10)

            ' Imposta la cella successiva
            cell = row.AddCell()
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Width = New RelativeWidth(10)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    Private Sub GeneraDocumentoPDF_Body_Header(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            'Imposta lo stile del testo
            Dim Stile_Testo_9B_Nero As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim BackgroundHeader As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(225, 150, 150))

            ' The column header belongs to the table itself, and Repeat redraws it at the top of
            ' every page the table continues onto.
            Dim tHeader As Siberix.Report.Table.IHeader = TablePrincipale.Header
            tHeader.Repeat = True

            ' Imposta la cella successiva
            Dim cell As Siberix.Report.Table.ICell = tHeader.AddCell()
            ' The header row is built as a nested table inside a single header cell, with zero
            ' spacing so its borders meet the data rows below.
            Dim TabellaHeader As Siberix.Report.Table.ITable = cell.AddTable()
            TabellaHeader.Spacings.All = 0

            Dim RowHeader As Siberix.Report.Table.IRow = TabellaHeader.AddRow()

            ' Imposta la cella successiva
            cell = RowHeader.AddCell()
            cell.Background.Brush = BackgroundHeader
            ' The relative widths 50, 30, 10 and 10 add up to 100. The data, total and closing
            ' rows use the same values, so any change must be made in all four places.
            cell.Width = New RelativeWidth(50)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Text As Siberix.Report.Text.IText = cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Stile_Testo_9B_Nero
            Text.AddContent("ARTICOLO / LINEA")

            ' Imposta la cella successiva
            cell = RowHeader.AddCell()
            cell.Background.Brush = BackgroundHeader
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Stile_Testo_9B_Nero
            Text.AddContent("ORDINE")

            ' Imposta la cella successiva
            cell = RowHeader.AddCell()
            cell.Background.Brush = BackgroundHeader
            cell.Width = New RelativeWidth(10)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = Stile_Testo_9B_Nero
            Text.AddContent("QUANTITA'")

            ' Imposta la cella successiva
            cell = RowHeader.AddCell()
            cell.Background.Brush = BackgroundHeader
            cell.Width = New RelativeWidth(10)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = Stile_Testo_9B_Nero
            Text.AddContent("SCARTI")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    Private Sub GeneraDocumentoPDF_Body_Dati(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal ChiaveDocumento As Integer)
        Try
            'Imposta lo stile del testo
            Dim Stile_Testo_8 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Prodotto As String = ""
            Dim TotaleProdotto As Decimal = 0
            Dim Contatore As Integer = 1
            Dim Sql As String
            ' ChiaveDocumento is an Integer, so only digits enter the statement.
            Sql = "SELECT * FROM velvoro_ordprz_cocate WHERE CHIAVEDOCUMENTO=" & ChiaveDocumento
            ' The grouping below depends on this sort: it compares each row only with the previous
            ' one. Unsorted rows would give the same product several headings and split totals.
            Sql &= " ORDER BY CODICEPRODOTTO,CHIAVEORDINE"
            Dim DBCmd As New System.Data.Odbc.OdbcDataAdapter(Sql, DBData)
            Dim DatiDocumento As New System.Data.DataTable
            DBCmd.Fill(DatiDocumento)
            ' An explicit enumerator is used so GeneraDocumentoPDF_Body_Dati_Prodotto can read the
            ' current row without moving it.
            Dim RigheDati As System.Collections.IEnumerator = DatiDocumento.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                ' Each row's CHIAVEORDINE loads the production order that supplies the line, order
                ' number and order date shown in the row.
                Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CInt(RigheDati.Current("CHIAVEORDINE")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                ' Aborts the rest of the loop. The Catch below logs and marks the data as
                ' incomplete, so the document is not published.
                If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

                ' A product code different from the previous row's starts a new group. The first
                ' row always starts one, because Prodotto starts empty.
                If Prodotto <> RigheDati.Current("CODICEPRODOTTO") Then
                    ' Contatore equals the number of rows written for the group being closed. A
                    ' total row is therefore added only after a group with at least two rows; a
                    ' single-row product gets none.
                    If Contatore > 1 Then GeneraDocumentoPDF_Body_Dati_TotaleProdotto(DBData, Table, TotaleProdotto)
                    ' Reset to 0 because the increment at the end of this pass counts the current
                    ' row. Example: quantities 5, 7 and 2 for one product leave Contatore at 3 and
                    ' TotaleProdotto at 14 when the next product begins.
                    Contatore = 0
                    TotaleProdotto = 0
                    ' The grey heading row is written before the group's first data row, so it
                    ' sits above the rows it groups.
                    GeneraDocumentoPDF_Body_Dati_Prodotto(DBData, Table, RigheDati)
                End If

                Dim RowArticolo As Siberix.Report.Table.IRow = Table.AddRow()

                ' Imposta la cella successiva
                Dim cell As Siberix.Report.Table.ICell = RowArticolo.AddCell()
                cell.Width = New RelativeWidth(50)
                cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Paddings.Vertical = 3
                cell.Paddings.Horizontal = 3
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                Dim Text As Siberix.Report.Text.IText = cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
                Text.Style = Stile_Testo_8
                ' The first column shows the order's production line code followed by its
                ' DESCRIZIONE from an_prz_linee.
                Text.AddContent((OrdineProduzione.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", OrdineProduzione.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())

                ' Imposta la cella successiva
                cell = RowArticolo.AddCell()
                cell.Width = New RelativeWidth(30)
                cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Paddings.Vertical = 3
                cell.Paddings.Horizontal = 3
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                Text = cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
                Text.Style = Stile_Testo_8
                Text.AddContent("Ordine n. " & OrdineProduzione.NumeroOrdine)
                ' DataOrdine is printed like the document date: an 8-digit yyyyMMdd value accepted
                ' by IsDate becomes dd/MM/yyyy.
                If Utility.IsDate(CStr(OrdineProduzione.DataOrdine)) Then Text.AddContent(" del " & Date.ParseExact(CStr(OrdineProduzione.DataOrdine), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy"))

                ' Imposta la cella successiva
                cell = RowArticolo.AddCell()
                cell.Width = New RelativeWidth(10)
                cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Paddings.Vertical = 3
                cell.Paddings.Horizontal = 3
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                Text = cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Text.Style = Stile_Testo_8
                ' N0 rounds to a whole number with group separators of the current culture. In an
                ' en-US culture, 1234.6 prints as 1,235.
                Text.AddContent(Decimal.Parse(CStr(RigheDati.Current("QUANTITA"))).ToString("N0"))

                ' Imposta la cella successiva
                cell = RowArticolo.AddCell()
                cell.Width = New RelativeWidth(10)
                cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                cell.Paddings.Vertical = 3
                cell.Paddings.Horizontal = 3
                cell.Alignment.Vertical = Siberix.Report.Alignment.Top
                Text = cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Text.Style = Stile_Testo_8
                Text.AddContent(Decimal.Parse(CStr(RigheDati.Current("QUANTITASCARTI"))).ToString("N0"))

                ' Prodotto is updated only after the row is written, so the comparison at the top
                ' of the next pass sees this row's code.
                Prodotto = RigheDati.Current("CODICEPRODOTTO").ToString()
                ' Only QUANTITA is summed; QUANTITASCARTI is shown per row but never totalled.
                TotaleProdotto += Decimal.Parse(CStr(RigheDati.Current("QUANTITA")))
                Contatore += 1
            End While
            ' Closes the last group, which has no following product change to trigger its total.
            ' The same two-row minimum applies.
            If Contatore > 1 Then GeneraDocumentoPDF_Body_Dati_TotaleProdotto(DBData, Table, TotaleProdotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An exception from any row, including a missing production order, stops the remaining
            ' rows. The flag makes GeneraStampa return an empty string without publishing.
            DatiIncompleti = True
        End Try
    End Sub
    Private Sub GeneraDocumentoPDF_Body_Dati_LineaProduzione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal LineaProduzione As String)
        Try
            'Imposta lo stile del testo
            Dim Stile_Testo_9 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim Background As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(224, 223, 224))

            Dim RowRiferimento As Siberix.Report.Table.IRow = Table.AddRow()

            ' Imposta la cella successiva
            Dim cell As Siberix.Report.Table.ICell = RowRiferimento.AddCell()
            cell.Background.Brush = Background
            cell.Width = New RelativeWidth(100)
            cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Text As Siberix.Report.Text.IText = cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = Stile_Testo_9
            Text.AddContent((LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the current row through the caller's enumerator without advancing it, so the caller's
    ''' loop position is unchanged.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Dati_Prodotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal RigheDati As System.Collections.IEnumerator)
        Try
            'Imposta lo stile del testo
            Dim Stile_Testo_9 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim Background As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(224, 223, 224))

            Dim RowRiferimento As Siberix.Report.Table.IRow = Table.AddRow()

            ' Imposta la cella successiva
            Dim cell As Siberix.Report.Table.ICell = RowRiferimento.AddCell()
            cell.Background.Brush = Background
            ' A single cell with relative width 100 takes the whole row, so the product heading
            ' spans all four columns.
            cell.Width = New RelativeWidth(100)
            cell.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Text As Siberix.Report.Text.IText = cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = Stile_Testo_9
            ' Shows the product code followed by its DESCRIZIONE from an_prod, looked up on the
            ' same connection.
            Text.AddContent((RigheDati.Current("CODICEPRODOTTO").ToString() & " - " & Utility.GetCodeValue(DBData, "an_prod", RigheDati.Current("CODICEPRODOTTO").ToString(), "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString())
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a row aligned with the data columns. The label goes in the first column and the
    ''' summed quantity in the third, under QUANTITA'; the order and scrap cells stay empty.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Dati_TotaleProdotto(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TotaleProdotto As Decimal)
        Try
            'Imposta lo stile del testo
            Dim Stile_Testo_9 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim Background As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(224, 223, 224))

            Dim RowTotale As Siberix.Report.Table.IRow = Table.AddRow()

            ' Imposta la cella successiva
            Dim cell As Siberix.Report.Table.ICell = RowTotale.AddCell()
            cell.Width = New RelativeWidth(50)
            cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Dim Text As Siberix.Report.Text.IText = cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Text.Style = Stile_Testo_9
            Text.AddContent("Totale: ")

            ' Imposta la cella successiva
            cell = RowTotale.AddCell()
            cell.Width = New RelativeWidth(30)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top

            ' Imposta la cella successiva
            cell = RowTotale.AddCell()
            cell.Width = New RelativeWidth(10)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            Text = cell.AddText()
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Far
            Text.Style = Stile_Testo_9
            ' TotaleProdotto is the sum of the parsed QUANTITA values of the group and uses the
            ' same N0 format as the rows. For example, 5 + 7 + 2 prints as 14.
            Text.AddContent(TotaleProdotto.ToString("N0"))

            ' Imposta la cella successiva
            cell = RowTotale.AddCell()
            cell.Width = New RelativeWidth(10)
            cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            cell.Paddings.Vertical = 3
            cell.Paddings.Horizontal = 3
            cell.Alignment.Vertical = Siberix.Report.Alignment.Top
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
