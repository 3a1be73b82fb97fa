' Builds a landscape A4 PDF form for one quality-control record of a lot and returns the result of
' Utility.CryptData on the published file's path, or an empty string when anything fails. The
' GeneraStampa overload that takes only a key opens the two ODBC connections from Login and hands
' them to the second overload, which names the file, calls GeneraDocumentoPDF and publishes.
' GeneraDocumentoPDF resolves the control record, the lot header and the production order row,
' then adds the versioned page header, the page-number footer and the data container that
' GeneraDocumentoPDF_Body fills. The body draws a one-row intestazione table and then a main table
' whose repeating header and per-sample blocks all walk ListaAnalisi in the same order and keep
' only entries at level CO01, so each value column lines up under its header. The width left for
' the trailing filler cell is computed in GeneraDocumentoPDF_Body_Header and reaches
' GeneraDocumentoPDF_Body_Body through the body's local variables.
Imports TelnoVan
Imports PWKernel
Imports System.Data.Odbc

''' <summary>
''' The fields are set only in the constructor and never changed afterwards, and each GeneraStampa
''' call builds its own Report, so one instance can produce several prints for the same login.
''' </summary>
Public Class GALDANEX_ModuloControlloControllo

    ''' <summary>
    ''' Login supplies both connection strings and the Utente value that every catch block passes to
    ''' Utility.LogRecord.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita

    ''' <summary>
    ''' All three helpers are built from the same login structure, so path creation, logging and
    ''' every lookup work against the login given here.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
    End Sub

    ''' <summary>
    ''' Convenience entry point that owns its connections: it opens them, delegates to the overload
    ''' taking connections and closes them again. The return value is the encrypted path on success
    ''' and an empty string on any failure.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveControllo As Integer) As String
        Dim DBData As New OdbcConnection
        Dim DBSys As New OdbcConnection


        Try
            ' DBData uses the company database string and carries every data lookup. DBSys uses
            ' Login.DBString and is used only by the page-header helper in GeneraDocumentoPDF.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            ' The overload called here catches its own exceptions and returns an empty string, so
            ' Ris can be empty even though this Try never reaches its Catch.
            Dim Ris As String = GeneraStampa(DBData, DBSys, ChiaveControllo)

            ' Closing here on the normal path leaves the Finally checks with nothing to do,
            ' because both states are already Closed.
            DBData.Close()
            DBSys.Close()

            Return Ris

        Catch ex As Exception
            ' This Catch mainly sees failures from setting or opening the connections, for example
            ' a wrong connection string; the caller then gets an empty string.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            ' Finally runs on both paths. If DBData opened but DBSys.Open threw, DBData would
            ' otherwise stay open; the State checks close only what is still open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try

    End Function

    ''' <summary>
    ''' The caller owns both connections: they must already be open, and this method never closes
    ''' them. Any failure during lookup, layout or publishing is logged and turned into an empty
    ''' string.
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByVal ChiaveControllo As Integer) As String
        Try
            ' The name depends only on the key, for example key 42 gives ModuloControllo_42.pdf,
            ' so printing the same control again always targets the same file name.
            Dim FileName As String = "ModuloControllo_" & ChiaveControllo & ".pdf"
            ' The file name is appended directly to the folder returned by CreatePath for the
            ' generic path type, so that folder string has to end with a path separator for the
            ' full name to land inside it.
            Dim FullFileName As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PercorsoGenerico, "GENERIC", "", "", 0, "") + FileName
            ' A fresh Report per call keeps sections from earlier prints out of this document.
            Dim Report As New Siberix.Report.Report

            ' GeneraDocumentoPDF logs its own exceptions and rethrows them. When a lookup fails,
            ' Publish below is skipped and the catch returns "".
            GeneraDocumentoPDF(DBData, DBSys, Report, ChiaveControllo)

            ' Publish runs only when GeneraDocumentoPDF returned normally, so a missing control,
            ' lot, order or combination never produces a file.
            Report.Publish(FullFileName, Siberix.Report.FileFormat.PDF)


            ' Callers receive whatever Utility.CryptData makes of the full path, not the plain
            ' path, and must hand it back through the matching routine to locate the file.
            Return Utility.CryptData(FullFileName)

        Catch ex As Exception
            ' An empty string is the only failure signal this method gives; the exception details
            ' are available only through the log.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Adds one A4 landscape section holding the header, the page-number footer and the data
    ''' container. Exceptions are logged and rethrown.
    ''' </summary>
    Private Sub GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef DBSys As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal ChiaveControllo As Integer)
        Try
            Dim Pagina As Siberix.Report.Section.ISection

            ' The section is added before any lookup, so a failed lookup leaves the Report holding
            ' an empty section; this is harmless because Publish is then skipped.
            Pagina = Report.AddSection()
            Pagina.PageSize = Siberix.Report.PageSizes.A4
            Pagina.PageOrientation = Siberix.Report.PageOrientation.Landscape


            ' The chain control record, lot header, order row treats a Chiave of zero or below as
            ' not found and throws a coded message, which the outer GeneraStampa turns into an
            ' empty result.
            Dim ControlloLotto As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti = FunzioniControlloQualita.RecuperaControlloQualitaLotti(DBData, ChiaveControllo)
            If ControlloLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaControlloQualitaLotti")
            ' The lot header is reached through the control record's ChiaveTestataLotto, not
            ' through the key passed in by the caller.
            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, ControlloLotto.ChiaveTestataLotto)
            If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")

            Dim OrdineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione


            ' Only lots whose origin is a production order are supported; any other origin type
            ' throws er_ TipoRiferimentoOrigine and no PDF is produced.
            If TestataLotto.TipoRiferimentoOrigine = PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineProduzione Then
                ' The lot header's ChiaveTestataRiferimentoOrigine is used as the key of the
                ' production-order row; the order's DataOrdine then selects the form version
                ' below, and its key selects the press-mould-compound combination in the body.
                OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, TestataLotto.ChiaveTestataRiferimentoOrigine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
            Else
                Throw New Exception("er_ TipoRiferimentoOrigine")
            End If



            ' The title is fixed; only the subtitle varies, taken from the version table.
            Dim Titolo As String = "MODULO DI REGISTRAZIONE CONTROLLO"
            Dim SottoTitolo As String = ""

            Dim TestoSottoTitolo As String = ""
            Dim Daversione As String = ""
            Dim Aversione As String = ""

            ' Picks form-version rows for module code HTPMODCONTROLCONT dated on or before the
            ' order date, oldest first. OdbcCommand placeholders are positional, so the name @DATA
            ' is ignored and only the order of AddWithValue calls matters.
            Dim SQLDatiVersione As String = "SELECT * FROM galdanex_detreport WHERE CODICEMODULO='HTPMODCONTROLCONT' AND DATA<=?"
            SQLDatiVersione += " ORDER BY DATA"
            Dim CmdExt As New OdbcCommand(SQLDatiVersione, DBData)
            CmdExt.Parameters.AddWithValue("@DATA", OrdineProduzione.DataOrdine)
            Dim Rec As OdbcDataReader = CmdExt.ExecuteReader

            Try
                ' Each row overwrites the three values, so the last row read, which is the newest
                ' version not later than the order date, wins. With versions dated before the
                ' order and one dated after, the newest of the earlier ones is used and the later
                ' one is never read.
                While Rec.Read
                    TestoSottoTitolo = Rec("PARAMETRO1")   'SottoTitolo
                    Daversione = Rec("PARAMETRO2")    'Data da
                    Aversione = Rec("PARAMETRO3")     'Data a
                End While
            Finally
                ' Closing the reader in Finally frees DBData for the lookups that follow, even
                ' when reading a row throws.
                Rec.Close()
            End Try

            ' For subtitle text T with range A to B the result is T, four spaces, A, " - ", B.
            ' With no matching version row all three parts are empty and the subtitle is only the
            ' spaces and the dash.
            SottoTitolo = TestoSottoTitolo + "    " + Daversione + " - " + Aversione


            Dim ReportTestata As New PWKernel.Report(Login)
            ' The shared header helper reads from DBSys, the only place this file uses that
            ' connection.
            Call ReportTestata.GALDANEX_Header_O(DBSys, Pagina, Titolo, "", SottoTitolo, "", True)

            ' The footer and page numbering go on the section itself; the data container is added
            ' afterwards and receives the whole form body.
            GeneraDocumentoPDF_Footer(Pagina)
            Dim ContainerDati As Siberix.Report.IContainer = Pagina.AddContainer("ContainerDati")
            ' Exceptions from the body, including a missing combination or compound lot, propagate
            ' here and are rethrown below.
            GeneraDocumentoPDF_Body(DBData, ContainerDati, ControlloLotto, OrdineProduzione)

        Catch ex As Exception
            ' The exception is logged here and again by the calling GeneraStampa; rethrowing is
            ' what makes that caller skip Publish and return an empty string.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Adds a 20-point footer repeated on every page and sets the section's page numbering. Any
    ''' exception is only logged, so the rest of the report is still built without page numbers.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            ' Arial 8 in black keeps the page number smaller than the body text.
            Dim TestoPaginazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            ' Repeat makes the footer appear on every page of the section, not only the first.
            Footer.Repeat = True
            Footer.Height = 20 'altezza del footer in punti


            Dim Paginazione As New Siberix.Report.Section.PageNumbering

            ' The library fills {0} with the current page and {1} with the total, so page 2 of 5
            ' reads Pagina 2 di 5.
            Paginazione.Template = "Pagina {0} di {1}"
            Paginazione.Style = TestoPaginazione
            Paginazione.OffsetY = -3
            Paginazione.Continue = False
            Paginazione.SkipFirst = False
            Section.PageNumbering = Paginazione


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the press-mould-compound combination and the analysis and sample lists, draws the
    ''' intestazione table, then builds the main table through GeneraDocumentoPDF_Body_Header and
    ''' GeneraDocumentoPDF_Body_Body. Exceptions are logged and rethrown so the PDF is not
    ''' published.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            ' Light grey with red, green and blue all at 226 is the shading used for header cells
            ' throughout the file.
            Dim SofBrush As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(226, 226, 226))

            Dim TitleStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)
            Dim NormalStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim SmallStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            ' The order key is passed as a string. A missing combination throws and aborts the
            ' whole print, even though only the press name from it is printed.
            Dim Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_DaChiaveOrdine(DBData, CStr(OrdineProduzione.Chiave))
            If Combinazione.Chiave <= 0 Then Throw New Exception("er_ CombinazionePresseStampiMescoleSuOrdine")

            ' Both lists are fetched once and the same instances go to the header and the body
            ' builders; the column layout depends on both walking ListaAnalisi in the same order.
            Dim ListaAnalisi As ArrayList = FunzioniControlloQualita.RecuperaListaAnalisiControlloQualitaLotti(DBData, Controllo.Chiave)
            Dim ListaCampioni As ArrayList = FunzioniControlloQualita.RecuperaListaCampioniControlloQualitaLotti(DBData, Controllo.Chiave)
            Dim Stampo As String = If(Combinazione.Stampo, "")
            Dim Pressa As String = If(Combinazione.Pressa, "")
            Dim Mescola As String = If(Combinazione.Mescola, "")

            ' The intestazione builder only logs its own errors, so a failure there leaves a
            ' partial first table while the rest of the form is still produced.
            GeneraDocumentoPDF_Body_Intestazione(DBData, Container, Controllo, OrdineProduzione, Combinazione)

            ' These are only starting values: GeneraDocumentoPDF_Body_Header resets them and
            ' writes the reduced WidthUltimaCella back through its ByRef parameters.
            Dim WidthPrimaCella As Integer = 8
            Dim WidthCelle As Integer = 10
            Dim WidthUltimaCella As Integer = 100

            ' Main table at full relative width; the left and bottom borders here, together with
            ' each cell's top and right borders, make up the grid.
            Dim Table As Siberix.Report.Table.ITable = Container.AddTable
            Table.Width = New Siberix.Report.RelativeWidth(100.0F)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)


            ' The Integer locals go to ByRef Decimal parameters, so Visual Basic copies the
            ' Header's final values back into them on return. With four CO01 analyses
            ' WidthUltimaCella comes back as 100 minus 8 minus 40, which is 52.
            GeneraDocumentoPDF_Body_Header(DBData, Table, Controllo, OrdineProduzione, ListaAnalisi, ListaCampioni, WidthCelle, WidthPrimaCella, WidthUltimaCella)

            ' Body_Body receives the widths by value, already reduced by the Header, so every
            ' sample block ends with the same filler width as the header rows.
            GeneraDocumentoPDF_Body_Body(DBData, Table, Controllo, OrdineProduzione, ListaAnalisi, ListaCampioni, WidthCelle, WidthPrimaCella, WidthUltimaCella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Draws a single row of three label and value pairs: article code, order number under the
    ''' Lotto label, and press. Exceptions are only logged, so the main table is still drawn if this
    ''' row fails.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Intestazione(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione,
                                                      ByVal Combinazione As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine)
        Try
            Dim SofBrush As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(226, 226, 226))

            Dim TitleStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)
            Dim NormalStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim SmallStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim Stampo As String = If(Combinazione.Stampo, "")
            ' Turning Nothing into an empty string keeps AddContent from receiving a missing press
            ' name; only Pressa of these three is printed.
            Dim Pressa As String = If(Combinazione.Pressa, "")
            Dim Mescola As String = If(Combinazione.Mescola, "")


            ' Same spacings as the main table, so both tables share left and right margins of 20.
            Dim Table As Siberix.Report.Table.ITable = Container.AddTable
            Table.Width = New Siberix.Report.RelativeWidth(100.0F)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim Cella As Siberix.Report.Table.ICell = Row.AddCell
            ' Label cells carry a left border and value cells do not; together with the top and
            ' right borders this draws the boxes of the single row.
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            ' Each pair takes 8 for the label and 25.3 for the value, so the three pairs add up to
            ' 99.9 of the 100 relative width.
            Cella.Width = New Siberix.Report.RelativeWidth(8)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Siberix.Report.Text.IText = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = TitleStyle
            Text.AddContent("Articolo : ")

            Cella = Row.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(25.3)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = TitleStyle
            ' The article cell shows the order row's product code.
            Text.AddContent(OrdineProduzione.CodiceProdotto)

            Cella = Row.AddCell
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(8)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = TitleStyle
            Text.AddContent("Lotto : ")

            Cella = Row.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(25.3)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = TitleStyle
            ' The cell under the Lotto label is filled with the order row's NumeroOrdine.
            Text.AddContent(OrdineProduzione.NumeroOrdine)

            Cella = Row.AddCell
            Cella.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(8)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = TitleStyle
            Text.AddContent("Pressa : ")

            Cella = Row.AddCell
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(25.3)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = TitleStyle
            ' The press name comes from the combination fetched in GeneraDocumentoPDF_Body.
            Text.AddContent(Pressa)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the main table's repeating header with one cell holding a nested three-row table:
    ''' analysis names, target value with tolerances, and sampling frequency. It also computes the
    ''' filler width through the ByRef width parameters. Exceptions are only logged, so a failure
    ''' leaves an incomplete header while the body is still drawn.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Header(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione,
                                               ByVal ListaAnalisi As ArrayList, ByVal ListaCampioni As ArrayList, ByRef WidthCelle As Decimal, ByRef WidthPrimaCella As Decimal, ByRef WidthUltimaCella As Decimal)
        Try
            Dim SofBrush As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(226, 226, 226))
            Dim TitleStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)
            Dim NormalStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim SmallStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)
            ' The widths are reset here whatever the caller passed, so the values set in
            ' GeneraDocumentoPDF_Body have no effect on the layout.
            WidthPrimaCella = 8
            WidthCelle = 10
            WidthUltimaCella = 100

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' Repeat copies this header onto every page the main table spans, so column names stay
            ' visible next to each sample block.
            Header.Repeat = True
            Dim Cella As Siberix.Report.Table.ICell = Header.AddCell
            ' All three header rows live in a table nested inside this one cell, which lets them
            ' use their own column widths.
            Dim Table As Siberix.Report.Table.ITable = Cella.AddTable
            Table.Spacings.All = 0
            Dim Row As Siberix.Report.Table.IRow = Table.AddRow
            Dim CellaDicitura As Siberix.Report.Table.ICell = Row.AddCell
            CellaDicitura.Background.Brush = SofBrush
            CellaDicitura.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
            ' The first column's 8 is taken out of the 100 remaining for the filler.
            WidthUltimaCella -= WidthPrimaCella
            CellaDicitura.Paddings.Vertical = 3
            CellaDicitura.Paddings.Horizontal = 3
            CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim Text As Siberix.Report.Text.IText = CellaDicitura.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = NormalStyle
            Text.AddContent("Controllo")
            ' First row: one shaded cell per analysis at level CO01. A Nothing entry becomes a new
            ' default instance and gets a column only if that instance's LivelloAnalisi equals
            ' CO01.
            For Each Element In ListaAnalisi
                Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                If Element Is Nothing Then
                    Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                Else
                    Analisi = CType(Element, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                End If
                If Analisi.LivelloAnalisi = "CO01" Then
                    Cella = Row.AddCell
                    Cella.Background.Brush = SofBrush
                    Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                    ' Every CO01 column takes another 10 from the filler. The rows stay aligned
                    ' only while this literal 10 matches WidthCelle, which is also 10.
                    WidthUltimaCella -= 10
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = NormalStyle
                    Text.AddContent(Analisi.Descrizione)
                End If
            Next
            ' The filler pads the row to 100. With nine columns the filler is 100 minus 8 minus
            ' 90, which is 2; with ten or more WidthUltimaCella is zero or negative, no filler is
            ' added and the columns add up to 108 or more.
            If WidthUltimaCella > 0 Then
                Cella = Row.AddCell
                Cella.Background.Brush = SofBrush
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
            End If
            ' Second row: target value and tolerances per analysis. It uses the same CO01 filter
            ' and the same order as the first row, so each cell sits under its own name.
            Row = Table.AddRow
            Cella = Row.AddCell
            Cella.Background.Brush = SofBrush
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = SmallStyle
            ' The first column of this row is left blank on purpose; only the analysis columns
            ' carry values.
            Text.AddContent("")
            For Each Element In ListaAnalisi
                Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                If Element Is Nothing Then
                    Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                Else
                    Analisi = CType(Element, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                End If
                If Analisi.LivelloAnalisi = "CO01" Then
                    Cella = Row.AddCell
                    Cella.Background.Brush = SofBrush
                    Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = SmallStyle
                    ' Numeric targets use "N" plus NumeroDecimali with the current culture's
                    ' separators. For example, ValoreBase 12.5 with one decimal prints as 12.5,
                    ' and a second line follows for the tolerances.
                    If Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.Numerico Then
                        Text.AddContent(Analisi.ValoreBase.ToString("N" & Analisi.NumeroDecimali))
                        Text.AddContent(Environment.NewLine)
                        ' A zero tolerance is omitted. A positive one gets an explicit plus sign;
                        ' a negative one keeps its own minus sign. Tolerances of -0.2 and +0.3
                        ' with one decimal print as -0.2 +0.3.
                        If Analisi.TolleranzaNegativa <> 0 Then
                            If Analisi.TolleranzaNegativa > 0 Then
                                Text.AddContent("+" & Analisi.TolleranzaNegativa.ToString("N" & Analisi.NumeroDecimali))
                            Else
                                Text.AddContent(Analisi.TolleranzaNegativa.ToString("N" & Analisi.NumeroDecimali))
                            End If
                        End If
                        If Analisi.TolleranzaPositiva <> 0 Then
                            If Analisi.TolleranzaPositiva > 0 Then
                                Text.AddContent(" +" & Analisi.TolleranzaPositiva.ToString("N" & Analisi.NumeroDecimali))
                            Else
                                Text.AddContent(" " & Analisi.TolleranzaPositiva.ToString("N" & Analisi.NumeroDecimali))
                            End If
                        End If
                    ElseIf Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.Tempo Then
                        ' Time targets are stored in seconds and shown as a TimeSpan, so 90 prints
                        ' as 00:01:30 and a tolerance of -30 as -00:00:30. Any other
                        ' TipoRilevazione leaves this cell empty.
                        Text.AddContent(TimeSpan.FromSeconds(Analisi.ValoreBase).ToString())
                        Text.AddContent(Environment.NewLine)
                        If Analisi.TolleranzaNegativa <> 0 Then
                            If Analisi.TolleranzaNegativa > 0 Then
                                Text.AddContent("+" & TimeSpan.FromSeconds(Analisi.TolleranzaNegativa).ToString())
                            Else
                                Text.AddContent(TimeSpan.FromSeconds(Analisi.TolleranzaNegativa).ToString())
                            End If
                        End If
                        If Analisi.TolleranzaPositiva <> 0 Then
                            If Analisi.TolleranzaPositiva > 0 Then
                                Text.AddContent(" +" & TimeSpan.FromSeconds(Analisi.TolleranzaPositiva).ToString())
                            Else
                                Text.AddContent(" " & TimeSpan.FromSeconds(Analisi.TolleranzaPositiva).ToString())
                            End If
                        End If
                    End If
                End If
            Next
            ' The same filler width is used on every row so the three header rows end at the same
            ' edge.
            If WidthUltimaCella > 0 Then
                Cella = Row.AddCell
                Cella.Background.Brush = SofBrush
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
            End If
            ' Third row: how often each analysis is to be sampled.
            Row = Table.AddRow
            Cella = Row.AddCell
            Cella.Background.Brush = SofBrush
            Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Cella.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = SmallStyle
            Text.AddContent("Frequenza")
            For Each Element In ListaAnalisi
                Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                If Element Is Nothing Then
                    Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                Else
                    Analisi = CType(Element, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                End If
                If Analisi.LivelloAnalisi = "CO01" Then
                    Cella = Row.AddCell
                    Cella.Background.Brush = SofBrush
                    Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    Cella.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                    Cella.Paddings.Vertical = 3
                    Cella.Paddings.Horizontal = 3
                    Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = Cella.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = SmallStyle
                    ' A non-blank DescrizioneFrequenza overrides the text built from the Frequenza
                    ' enum; a Nothing description counts as blank.
                    If If(Analisi.DescrizioneFrequenza, "").Trim <> "" Then
                        Text.AddContent(Analisi.DescrizioneFrequenza)
                    Else
                        ' Only the listed frequency values produce text; any other value leaves
                        ' the cell empty.
                        Select Case Analisi.Frequenza
                            Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.InizioProduzione
                                Text.AddContent("Inizio produzione")
                            Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.CambioScatola
                                Text.AddContent("Cambio scatola")
                            Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.FineProduzione
                                Text.AddContent("Fine produzione")
                            Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.CicloProduzione
                                Text.AddContent("Ciclo produzione")
                            Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.PezziOre
                                ' Counts use N0, so PezziPzH 500 and OrePzH 2 print as 500pz / 2H,
                                ' with group separators from the current culture on larger counts.
                                Text.AddContent(Analisi.PezziPzH.ToString("N0") + "pz / " + Analisi.OrePzH.ToString("N0") + "H")
                            Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.InizioProduzione_CambioScatola
                                Text.AddContent("Inizio produzione + Cambio scatola")
                            Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.InizioProduzione_PezziOre
                                Text.AddContent("Inizio produzione + " + Analisi.PezziPzH.ToString("N0") + "pz / " + Analisi.OrePzH.ToString("N0") + "H")
                            Case PWKernel.FunzioniControlloQualita.FrequenzaAnalisi.InizioProduzione_CambioScatola_PezziOre
                                Text.AddContent("Inizio produzione + Cambio scatola + " + Analisi.PezziPzH.ToString("N0") + "pz / " + Analisi.OrePzH.ToString("N0") + "H")
                        End Select
                    End If
                End If
            Next
            If WidthUltimaCella > 0 Then
                Cella = Row.AddCell
                Cella.Background.Brush = SofBrush
                Cella.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                Cella.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' For each sample, adds one main-table row holding a nested table of six rows: measured value,
    ''' outcome, compound lot, date, signature and an empty note line. The columns follow the same
    ''' CO01 filter and order as the header. The widths arrive already reduced by
    ''' GeneraDocumentoPDF_Body_Header.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Body_Body(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal Controllo As PWKernel.FunzioniControlloQualita.ControlloQualitaLotti, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione,
                                               ByVal ListaAnalisi As ArrayList, ByVal ListaCampioni As ArrayList, ByVal WidthCelle As Decimal, ByVal WidthPrimaCella As Decimal, ByVal WidthUltimaCella As Decimal)
        ' The Try wraps the whole loop over samples. An exception on any sample, such as
        ' Boolean.Parse on an unexpected text or a missing compound lot, ends the loop and is
        ' rethrown, so no incomplete table is published.
        Try
            Dim SofBrush As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(226, 226, 226))
            Dim TitleStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)
            Dim NormalStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9), Siberix.Graphics.Brushes.Black)
            Dim SmallStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            ' A Nothing sample becomes a new default instance, and its measurements are then
            ' looked up with that instance's Chiave.
            For Each Element In ListaCampioni
                Dim Campione As PWKernel.FunzioniControlloQualita.CampioneControlloQualitaLotti
                If Element Is Nothing Then
                    Campione = New PWKernel.FunzioniControlloQualita.CampioneControlloQualitaLotti
                Else
                    Campione = CType(Element, PWKernel.FunzioniControlloQualita.CampioneControlloQualitaLotti)
                End If
                ' One database query per sample; the result is searched linearly for each analysis
                ' column in every one of the six rows.
                Dim ListaRilevazioniCampione As ArrayList = FunzioniControlloQualita.RecuperaListaRilevazioniCampioneControlloQualitaLotti(DBData, Campione.Chiave)

                ' The main-table row and its nested table are added before the check below, so a
                ' sample with no measurement for any CO01 analysis still leaves an empty row in
                ' the main table.
                Dim Row As Siberix.Report.Table.IRow = TablePrincipale.AddRow
                Dim Cella As Siberix.Report.Table.ICell = Row.AddCell
                Dim TableCampione As Siberix.Report.Table.ITable = Cella.AddTable
                TableCampione.Width = New Siberix.Report.RelativeWidth(100)
                ' KeepSolid is set on each sample's nested table so that the library treats its
                ' six rows as a single block.
                TableCampione.KeepSolid = True

                ' ContieneDati turns true as soon as any CO01 analysis has at least one
                ' measurement on this sample; the inner Exit For stops only the scan of that
                ' analysis.
                Dim ContieneDati As Boolean = False
                For Each ElementAnalisi In ListaAnalisi
                    Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                    If ElementAnalisi Is Nothing Then
                        Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                    Else
                        Analisi = CType(ElementAnalisi, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                    End If
                    If Analisi.LivelloAnalisi = "CO01" Then
                        For Each ElementRilevazione In ListaRilevazioniCampione
                            Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            If ElementRilevazione Is Nothing Then
                                Rilevazione = New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            Else
                                Rilevazione = CType(ElementRilevazione, PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti)
                            End If
                            If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                ContieneDati = True
                                Exit For
                            End If
                        Next
                    End If
                Next


                ' Each of the six rows repeats the same pattern: label cell of width
                ' WidthPrimaCella, one cell of WidthCelle per CO01 analysis, then a filler when
                ' WidthUltimaCella is positive.
                If ContieneDati = True Then
                    'la prima riga contiene la dicitura
                    Dim TableRow As Siberix.Report.Table.IRow = TableCampione.AddRow
                    Dim CellaDicitura As Siberix.Report.Table.ICell = TableRow.AddCell
                    CellaDicitura.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellaDicitura.Paddings.Vertical = 3
                    CellaDicitura.Paddings.Horizontal = 3
                    CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Dim Text As Siberix.Report.Text.IText = CellaDicitura.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = SmallStyle
                    Text.AddContent("Rilevazione")
                    For Each ElementAnalisi In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        If ElementAnalisi Is Nothing Then
                            Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        Else
                            Analisi = CType(ElementAnalisi, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                        End If
                        If Analisi.LivelloAnalisi = "CO01" Then
                            ' When nothing matches, RilevazioneTrovata stays this freshly created
                            ' instance and the Chiave > 0 test below decides whether the cell gets
                            ' content.
                            Dim RilevazioneTrovata As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            For Each ElementRilevazione In ListaRilevazioniCampione
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                If ElementRilevazione Is Nothing Then
                                    Rilevazione = New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                Else
                                    Rilevazione = CType(ElementRilevazione, PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti)
                                End If
                                ' No Exit For here, so when a sample holds several measurements
                                ' for the same analysis, the last one in the list is shown.
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneTrovata = Rilevazione
                                End If
                            Next
                            CellaDicitura = TableRow.AddCell
                            CellaDicitura.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellaDicitura.Paddings.Vertical = 3
                            CellaDicitura.Paddings.Horizontal = 3
                            CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellaDicitura.AddText
                            Text.Style = SmallStyle
                            ' Numeric and time values are right-aligned, Boolean results centred,
                            ' anything else left-aligned as raw text.
                            If RilevazioneTrovata.Chiave > 0 Then
                                If Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.Numerico Then
                                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                                    ' The measured value uses the analysis's NumeroDecimali,
                                    ' matching the target printed in the header.
                                    Text.AddContent(RilevazioneTrovata.ValoreNumerico.ToString("N" & Analisi.NumeroDecimali))
                                ElseIf Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.BooleanoOkNO Then
                                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                                    ' Parsed True prints OK and False prints X.
                                    If Boolean.Parse(RilevazioneTrovata.ValoreText) = True Then
                                        Text.AddContent("OK")
                                    Else
                                        Text.AddContent("X")
                                    End If
                                ElseIf Analisi.TipoRilevazione = PWKernel.FunzioniControlloQualita.TipoRilevazione.Tempo Then
                                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                                    ' Measured times are seconds shown as a TimeSpan, like the
                                    ' header target: 3600 prints as 01:00:00.
                                    Text.AddContent(TimeSpan.FromSeconds(RilevazioneTrovata.ValoreNumerico).ToString())
                                Else
                                    ' Any other measurement type prints ValoreText unchanged.
                                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                    Text.AddContent(RilevazioneTrovata.ValoreText)
                                End If
                            End If
                        End If
                    Next
                    ' The filler keeps this row as wide as the header rows.
                    If WidthUltimaCella > 0 Then
                        CellaDicitura = TableRow.AddCell
                        CellaDicitura.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    'la seconda contiene l'esito
                    TableRow = TableCampione.AddRow
                    ' Second row: the outcome of each measurement. This row and the ones below
                    ' have no top border, so the block reads as one box under the first row.
                    CellaDicitura = TableRow.AddCell
                    CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellaDicitura.Paddings.Vertical = 3
                    CellaDicitura.Paddings.Horizontal = 3
                    CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellaDicitura.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = SmallStyle
                    Text.AddContent("Esito")
                    For Each ElementAnalisi In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        If ElementAnalisi Is Nothing Then
                            Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        Else
                            Analisi = CType(ElementAnalisi, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                        End If
                        If Analisi.LivelloAnalisi = "CO01" Then
                            Dim RilevazioneTrovata As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            For Each ElementRilevazione In ListaRilevazioniCampione
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                If ElementRilevazione Is Nothing Then
                                    Rilevazione = New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                Else
                                    Rilevazione = CType(ElementRilevazione, PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti)
                                End If
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneTrovata = Rilevazione
                                End If
                            Next
                            CellaDicitura = TableRow.AddCell
                            CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellaDicitura.Paddings.Vertical = 3
                            CellaDicitura.Paddings.Horizontal = 3
                            CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellaDicitura.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            Text.Style = SmallStyle
                            If RilevazioneTrovata.Chiave > 0 Then
                                ' Outcomes with derogation print the same text as the plain ones:
                                ' both positive kinds give OK and both negative kinds give
                                ' NEGATIVO. Any other value leaves the cell empty.
                                Select Case RilevazioneTrovata.Esito
                                    Case PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.POSITIVO
                                        Text.AddContent("OK")
                                    Case PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.POSITIVOCONDEROGA
                                        Text.AddContent("OK")
                                    Case PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.NEGATIVO
                                        Text.AddContent("NEGATIVO")
                                    Case PWKernel.FunzioniControlloQualita.EsitoRilevazioneCampione.NEGATIVOCONDEROGA
                                        Text.AddContent("NEGATIVO")
                                End Select
                            End If
                        End If
                    Next
                    If WidthUltimaCella > 0 Then
                        CellaDicitura = TableRow.AddCell
                        CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    'la terza contiene il numero del lotto mescola
                    TableRow = TableCampione.AddRow
                    ' Third row: the compound lot each measurement refers to.
                    CellaDicitura = TableRow.AddCell
                    CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellaDicitura.Paddings.Vertical = 3
                    CellaDicitura.Paddings.Horizontal = 3
                    CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellaDicitura.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = SmallStyle
                    Text.AddContent("n. lotto mescola")
                    For Each ElementAnalisi In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        If ElementAnalisi Is Nothing Then
                            Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        Else
                            Analisi = CType(ElementAnalisi, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                        End If
                        If Analisi.LivelloAnalisi = "CO01" Then
                            Dim RilevazioneTrovata As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            For Each ElementRilevazione In ListaRilevazioniCampione
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                If ElementRilevazione Is Nothing Then
                                    Rilevazione = New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                Else
                                    Rilevazione = CType(ElementRilevazione, PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti)
                                End If
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneTrovata = Rilevazione
                                End If
                            Next
                            CellaDicitura = TableRow.AddCell
                            CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellaDicitura.Paddings.Vertical = 3
                            CellaDicitura.Paddings.Horizontal = 3
                            CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellaDicitura.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            Text.Style = SmallStyle
                            ' The lot header is read only when the measurement names an origin
                            ' lot. Each such cell costs one database lookup, and a lookup that
                            ' finds nothing throws and aborts the whole print through the rethrow
                            ' below.
                            If RilevazioneTrovata.Chiave > 0 AndAlso RilevazioneTrovata.ChiaveTestataLottoOrigine > 0 Then
                                Dim LottoPP As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, RilevazioneTrovata.ChiaveTestataLottoOrigine)
                                If LottoPP.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")
                                ' The cell shows the origin lot's LottoInterno.
                                Text.AddContent(LottoPP.LottoInterno)
                            End If
                        End If
                    Next
                    If WidthUltimaCella > 0 Then
                        CellaDicitura = TableRow.AddCell
                        CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    'la quarta contiene la data di compilazione
                    TableRow = TableCampione.AddRow
                    ' Fourth row: when each measurement was recorded.
                    CellaDicitura = TableRow.AddCell
                    CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellaDicitura.Paddings.Vertical = 3
                    CellaDicitura.Paddings.Horizontal = 3
                    CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellaDicitura.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = SmallStyle
                    Text.AddContent("Data")
                    For Each ElementAnalisi In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        If ElementAnalisi Is Nothing Then
                            Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        Else
                            Analisi = CType(ElementAnalisi, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                        End If
                        If Analisi.LivelloAnalisi = "CO01" Then
                            Dim RilevazioneTrovata As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            For Each ElementRilevazione In ListaRilevazioniCampione
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                If ElementRilevazione Is Nothing Then
                                    Rilevazione = New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                Else
                                    Rilevazione = CType(ElementRilevazione, PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti)
                                End If
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneTrovata = Rilevazione
                                End If
                            Next
                            CellaDicitura = TableRow.AddCell
                            CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellaDicitura.Paddings.Vertical = 3
                            CellaDicitura.Paddings.Horizontal = 3
                            CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellaDicitura.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            Text.Style = SmallStyle
                            ' The creation timestamp is printed as day, month, year, hours and
                            ' minutes only when Utility.IsDate accepts its yyyyMMdd form;
                            ' otherwise the cell stays empty.
                            If RilevazioneTrovata.Chiave > 0 AndAlso Utility.IsDate(RilevazioneTrovata.DataOraCreazione.ToString("yyyyMMdd")) Then
                                Text.AddContent(RilevazioneTrovata.DataOraCreazione.ToString("dd/MM/yyyy HH:mm"))
                            End If
                        End If
                    Next
                    If WidthUltimaCella > 0 Then
                        CellaDicitura = TableRow.AddCell
                        CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    'la quinta contiene la firma
                    TableRow = TableCampione.AddRow
                    ' Fifth row: the name of the employee who recorded each measurement.
                    CellaDicitura = TableRow.AddCell
                    CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellaDicitura.Paddings.Vertical = 3
                    CellaDicitura.Paddings.Horizontal = 3
                    CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellaDicitura.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = SmallStyle
                    Text.AddContent("Firma")
                    For Each ElementAnalisi In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        If ElementAnalisi Is Nothing Then
                            Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        Else
                            Analisi = CType(ElementAnalisi, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                        End If
                        If Analisi.LivelloAnalisi = "CO01" Then
                            Dim RilevazioneTrovata As New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                            For Each ElementRilevazione In ListaRilevazioniCampione
                                Dim Rilevazione As PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                If ElementRilevazione Is Nothing Then
                                    Rilevazione = New PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti
                                Else
                                    Rilevazione = CType(ElementRilevazione, PWKernel.FunzioniControlloQualita.RilevazioneCampioneControlloQualitaLotti)
                                End If
                                If Rilevazione.ChiaveAnalisi = Analisi.Chiave Then
                                    RilevazioneTrovata = Rilevazione
                                End If
                            Next
                            CellaDicitura = TableRow.AddCell
                            CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellaDicitura.Paddings.Vertical = 3
                            CellaDicitura.Paddings.Horizontal = 3
                            CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellaDicitura.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = SmallStyle
                            ' A Nothing DipendenteCreazione is treated as blank, so unsigned
                            ' measurements leave the cell empty without a lookup.
                            If RilevazioneTrovata.Chiave > 0 AndAlso If(RilevazioneTrovata.DipendenteCreazione, "").Trim <> "" Then
                                ' The employee code is looked up in an_enti by CODICE and its
                                ' RAGIONE is printed; concatenating an empty string turns a
                                ' Nothing result into empty text.
                                Text.AddContent((Utility.GetCodeValue(DBData, "an_enti", RilevazioneTrovata.DipendenteCreazione, "CODICE", "RAGIONE", True, Nothing, "", -1) & "").ToString())
                            End If
                        End If
                    Next
                    If WidthUltimaCella > 0 Then
                        CellaDicitura = TableRow.AddCell
                        CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If

                    'la sesta contiene la nota
                    TableRow = TableCampione.AddRow
                    ' Sixth row: an empty line for handwritten notes. Its cells carry bottom
                    ' borders that close off the sample's box.
                    CellaDicitura = TableRow.AddCell
                    CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaDicitura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                    CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthPrimaCella)
                    CellaDicitura.Paddings.Vertical = 3
                    CellaDicitura.Paddings.Horizontal = 3
                    CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    Text = CellaDicitura.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = SmallStyle
                    ' A single space keeps the first cell holding text while showing nothing.
                    Text.AddContent(" ")
                    For Each ElementAnalisi In ListaAnalisi
                        Dim Analisi As PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        If ElementAnalisi Is Nothing Then
                            Analisi = New PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti
                        Else
                            Analisi = CType(ElementAnalisi, PWKernel.FunzioniControlloQualita.AnalisiControlloQualitaLotti)
                        End If
                        If Analisi.LivelloAnalisi = "CO01" Then
                            ' Each analysis column gets an empty bordered cell, so the note line
                            ' spans the same columns as the rows above.
                            CellaDicitura = TableRow.AddCell
                            CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellaDicitura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                            CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthCelle)
                            CellaDicitura.Paddings.Vertical = 3
                            CellaDicitura.Paddings.Horizontal = 3
                            CellaDicitura.Alignment.Vertical = Siberix.Report.Alignment.Middle
                            Text = CellaDicitura.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                            Text.Style = SmallStyle
                        End If
                    Next
                    ' The filler also gets the bottom border so the closing line runs across the
                    ' full width.
                    If WidthUltimaCella > 0 Then
                        CellaDicitura = TableRow.AddCell
                        CellaDicitura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellaDicitura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
                        CellaDicitura.Width = New Siberix.Report.RelativeWidth(WidthUltimaCella)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Logging and rethrowing sends the failure up through GeneraDocumentoPDF_Body and
            ' GeneraDocumentoPDF, so Publish is skipped and the caller receives an empty string.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

End Class
