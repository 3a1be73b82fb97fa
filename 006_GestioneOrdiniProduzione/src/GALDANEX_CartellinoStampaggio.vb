' Builds a printable production-cycle card for one production order as a PDF file with
' Siberix.Report, filled from the company database over ODBC. The public GeneraStampa opens a
' connection from Login.DBAziendaString and hands it to the overload that takes an open
' connection. That overload creates the report, fills it through GeneraDocumentoPDF, publishes the
' file and returns Utility.CryptData of its path, or "" on failure. GeneraDocumentoPDF reads the
' order once, then adds one A4 section per copy with a header, a page-numbering footer and a data
' container holding an item/lot table and a phase sign-off table. The origin lots shown on the
' card are collected into one shared ArrayList by a recursive walk back from purchase lots through
' production orders and subcontracting supplier delivery rows. Header and footer errors are only
' logged, while order, lot and data errors are logged and rethrown, so the file is published only
' when every copy's data was built.
Imports Siberix.Report
Imports System.IO
Imports Siberix.Report.Section
Imports Siberix.Report.Text
Imports Siberix.Report.Table
Imports Siberix.Graphics

Public Class GALDANEX_CartellinoStampaggio
    ''' <summary>
    ''' Session data shared by every helper built in the constructor; its DBAziendaString gives the
    ''' connection string and its Utente is passed with every logged exception.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared helper for path building, logging, code-to-description lookups and the CryptData call
    ''' that produces GeneraStampa's return value.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Used by GeneraDocumentoPDF to read the order row once before any copy is added.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniProdotti As PWKernel.FunzioniProdotti

    ''' <summary>
    ''' All helpers receive the same login, so they share its session data.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
        FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
    End Sub

    '********************************************************************************************
    'Generazione documento PDF per la stampa
    '********************************************************************************************
    Public Function GeneraStampa(ByVal ChiaveOrdine As Integer, ByVal ChiaveLottoSelezionato As Integer, ByVal NumCopie As Integer, ByVal MescolaSelezionata As String) As String
        ' Created outside the Try so the Finally block can still check its state and close it when
        ' Open or report generation fails.
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The call has arguments, so it resolves to the connection overload below rather than
            ' reading the return value. That overload catches its own errors and returns "", so
            ' this Catch mainly sees failures in setting the connection string or opening it.
            GeneraStampa = GeneraStampa(DBData, ChiaveOrdine, ChiaveLottoSelezionato, NumCopie, MescolaSelezionata)

            DBData.Close()

        Catch ex As System.Exception

            Utility.LogRecord(ex, Login.Utente)
            GeneraStampa = ""

        Finally

            ' A State of 0 is ConnectionState.Closed. The connection is closed here only if it is
            ' still open, for example when an exception skipped the Close above.
            If DBData.State <> 0 Then
                DBData.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Takes a connection that must already be open and never closes it; the caller keeps
    ''' ownership. Returns the CryptData result of the published file's path, or "" when any step
    ''' fails, so callers must treat an empty string as failure.
    ''' </summary>
    Public Function GeneraStampa(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal ChiaveLottoSelezionato As Integer, ByVal NumCopie As Integer, ByVal MescolaSelezionata As String) As String

        Try
            Dim NomeReport As String
            Dim Path As String
            Dim PathFile As String
            Dim Report As Siberix.Report.Report

            ' The file name depends only on the order key. For example, order key 1234 gives
            ' "CartellinoStampaggio_1234.pdf", so printing the same order again targets the same
            ' path regardless of copies, lot or mix.
            NomeReport = "CartellinoStampaggio_" & ChiaveOrdine & ".pdf"
            ' The directory comes from CreatePath with the Cliente path type and "GENERIC". The
            ' file name is appended directly, so the returned directory is expected to end with a
            ' separator.
            Path = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Cliente, "GENERIC", "", "", 0, "") & NomeReport
            Report = New Siberix.Report.Report

            ' GeneraDocumentoPDF logs its errors and passes them on. A missing order or a
            ' failed section therefore reaches this Catch, and Publish does not run.
            Call GeneraDocumentoPDF(DBData, Report, ChiaveOrdine, ChiaveLottoSelezionato, NumCopie, MescolaSelezionata)

            ' Reached only when GeneraDocumentoPDF returned normally, so a published file always
            ' has every copy's data container.
            Report.Publish(Path, Siberix.Report.FileFormat.PDF)

            ' Only the path passes through CryptData. The PDF itself is the file just written by
            ' Publish.
            GeneraStampa = Utility.CryptData(Path)
        Catch ex As System.Exception

            Utility.LogRecord(ex, Login.Utente)
            GeneraStampa = ""

        End Try
    End Function

    ''' <summary>
    ''' Adds one section per copy to Report. Errors are logged and passed on.
    ''' </summary>
    Private Sub GeneraDocumentoPDF(ByRef DBData As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal ChiaveOrdine As Integer, ByVal ChiaveLottoSelezionato As Integer, ByVal NumCopie As Integer, ByVal MescolaSelezionata As String)


        ' The order row is read once and reused for every copy, so all copies show the same data.
        Try
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Dim Section As Siberix.Report.Section.ISection
            Dim Container As Siberix.Report.IContainer

            ' The order is read without notes (ModalitaRestituzioneNota.Nessuna) and with the
            ' False flag; only its key, date, product code, number and production line are used
            ' later.
            OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

            ' A key of zero or less means the order row was not found. The exception skips
            ' every copy, and no PDF is published.
            If OrdineProduzione.Chiave <= 0 Then
                Throw New System.Exception("er_OrdineProduzione")
            End If


            ' Each copy is a separate section. NumCopie = 3 gives three sections, each with its
            ' own header, footer and data container, while a NumCopie of 0 or less adds no
            ' sections at all.
            For i = 1 To NumCopie

                Section = Report.AddSection()
                Section.PageSize = PageSizes.A4
                Section.PageOrientation = PageOrientation.Portrait

                ' The header and footer helpers log and swallow their own errors, so a failure
                ' there leaves that copy without a header or footer but does not stop the loop.
                Call GeneraDocumentoPDF_Header(DBData, Section, OrdineProduzione)
                Call GeneraDocumentoPDF_Footer(Section)

                ' The data container is added after the header and footer. Any exception from the
                ' data builder ends the loop and skips all later copies.
                Container = Section.AddContainer("ContainerDati")
                Call GeneraDocumentoPDF_DatiDoc(DBData, Container, OrdineProduzione, ChiaveLottoSelezionato, MescolaSelezionata)

            Next

        Catch ex As System.Exception

            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Draws the repeating page header for one section: company name, address and locality read
    ''' from galdanex_detreport, an optional logo, and the card title. Errors are logged and not
    ''' rethrown, so the caller continues without a complete header.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Header(ByRef DBData As Odbc.OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione)
        Try

            Dim StileTestoHeaderR1 As Siberix.Report.Text.Style
            Dim StileTestoHeaderR2 As Siberix.Report.Text.Style
            Dim StileTestoTitolo As Siberix.Report.Text.Style

            Dim Header As Siberix.Report.Section.IHeader
            Dim Text As Siberix.Report.Text.IText

            ' Bold 8-point Arial for the company name, regular 8-point for address and locality,
            ' and bold 16-point for the title.
            StileTestoHeaderR1 = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            StileTestoHeaderR2 = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            StileTestoTitolo = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            Dim RagioneSociale As String = ""
            Dim Indirizzo As String = ""
            Dim Localita As String = ""
            Dim Query As String = ""
            Dim DatiAziendali As Odbc.OdbcDataReader
            Dim Command As Odbc.OdbcCommand

            ' The ODBC driver binds the single "?" placeholder by position, so the parameter name
            ' "DATA" given below does not affect the binding. Only rows dated on or before the
            ' order date are returned, oldest first.
            Query = "SELECT * FROM galdanex_detreport WHERE CODICEMODULO='HTPSCHEDACICLOPROD' AND DATA<=?"
            Query = Query & " ORDER BY DATA"

            Command = New Odbc.OdbcCommand(Query, DBData)
            Using Command
            Command.Parameters.AddWithValue("DATA", OrdineProduzione.DataOrdine)

            ' The reader and the command are each released when their Using block ends, before the
            ' header is drawn.
            DatiAziendali = Command.ExecuteReader
            Using DatiAziendali

            ' Each row overwrites the previous values, so the last row wins. With rows dated
            ' January and June and an order dated August, the June row supplies all three values;
            ' with no matching rows, all three stay empty.
            While DatiAziendali.Read
                ' A DBNull in these columns is read as an empty string.
                RagioneSociale = DatiAziendali("PARAMETRO1").ToString
                Indirizzo = DatiAziendali("PARAMETRO2").ToString
                Localita = DatiAziendali("PARAMETRO3").ToString
            End While

            DatiAziendali.Close()
            End Using
            End Using

            ' Repeat makes the header appear on every page of this section, and its height of 60
            ' reserves the space for the logo and text.
            Header = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60


            ' The logo path uses the SpecificClient path type, unlike the PDF output path. If
            ' LogoAzienda.png is not there, the header is drawn with text only.
            Dim LogoPath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.SpecificClient, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If File.Exists(LogoPath) Then
                Dim ImageLogo As New Siberix.Graphics.Image(LogoPath)
                'Se il Logo esiste
                Dim Image As Siberix.Report.IImage
                ' Placed at (10, 10) and forced to 110 by 73 regardless of the image's own size.
                Image = Header.AddImage(ImageLogo, 10, 10)
                Image.Width = New Siberix.Report.FixedWidth(110)
                Image.Height = New Siberix.Report.FixedHeight(73)
            End If

            ' Company name, address, separator and locality share the line at y = 20 at fixed x
            ' positions 200, 265, 310 and 320. Their placement does not depend on the text length.
            Text = Header.AddText(200, 20)
            Text.Style = StileTestoHeaderR1
            Text.Alignment = TextAlignment.Left
            Text.AddContent(RagioneSociale)

            Text = Header.AddText(265, 20)
            Text.Style = StileTestoHeaderR2
            Text.Alignment = TextAlignment.Left
            Text.AddContent(Indirizzo)

            Text = Header.AddText(310, 20)
            Text.Style = StileTestoHeaderR2
            Text.Alignment = TextAlignment.Left
            Text.AddContent(" - ")

            Text = Header.AddText(320, 20)
            Text.Style = StileTestoHeaderR2
            Text.Alignment = TextAlignment.Left
            Text.AddContent(Localita)

            ' The title sits on a second line at y = 35, aligned with the company name at x = 200.
            Text = Header.AddText(200, 35)
            Text.Style = StileTestoTitolo
            Text.Alignment = TextAlignment.Left
            Text.AddContent("SCHEDA CICLO DI PRODUZIONE")

        Catch ex As System.Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub

    ''' <summary>
    ''' Adds a repeating 20-unit footer and attaches page numbering to the section. Errors are
    ''' logged and not rethrown.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim StileTestoDefault As Siberix.Report.Text.Style
            Dim Footer As Siberix.Report.Section.IFooter
            Dim PageNumbering As Siberix.Report.Section.PageNumbering

            StileTestoDefault = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Footer = Section.AddFooter
            Footer.Repeat = True
            Footer.Height = 20

            ' The numbering object is attached to the section, not to the footer.
            PageNumbering = New Siberix.Report.Section.PageNumbering()

            ' "{0}" and "{1}" are filled in by the library, producing for example "Pagina 2 di 3".
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StileTestoDefault
            PageNumbering.OffsetY = -3
            ' Continue is False and SkipFirst is False, so numbering is not carried over from the
            ' previous copy's section, and it is shown on the first page too.
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering

        Catch ex As System.Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the body of one copy. It first works out the work centre and the mix code, then adds
    ''' a two-column table of order and lot fields and a table with one sign-off row per production
    ''' phase. Errors are logged and rethrown, which ends the copy loop and prevents publishing.
    ''' </summary>
    Private Sub GeneraDocumentoPDF_DatiDoc(ByRef DBData As Odbc.OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione, ByVal ChiaveLottoSelezionato As Integer, ByVal MescolaSelezionata As String)
        Try
            Dim StileTestoInt As Siberix.Report.Text.Style
            Dim StileTestoIntBold As Siberix.Report.Text.Style
            ' Local helpers are built here with the same login as the class fields.
            Dim RicercaFasediProduzione As New PWKernel.FunzioniOrdiniProduzione(Login)
            Dim RicercaProdotti As New PWKernel.FunzioniProdotti(Login)
            Dim CentroDiLavoro As String = ""
            Dim MescolaRicette As String = ""


            'RECUPERO IL CENTRO DI LAVORO DALLA SCHEDA CICLO DI PRODUZIONE
            Dim FasediProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = RicercaFasediProduzione.RecuperaFasediProduzioneStampaggioDaChiaveOrdine(DBData, OrdineProduzione.Chiave)
            ' A key of zero or less means no stamping phase was found. The work centre then stays
            ' empty and prints as a blank cell on "LI00" lines.
            If FasediProduzione.Chiave > 0 Then
                CentroDiLavoro = FasediProduzione.CentroDiLavoroPrevisto
            End If

            'Chiamo la funzine che restituisce le distinte dell'ordine
            Dim DistinteOrdineSeparati As ArrayList
            ' The full bill list is kept, because its count later decides whether origin lots are
            ' shown at all.
            DistinteOrdineSeparati = RicercaFasediProduzione.RecuperaDistinteOrdine(DBData, OrdineProduzione.Chiave, "")

            ' A blank or whitespace-only MescolaSelezionata means the mix is looked up. Any other
            ' value is used as given without checking it against the order's bills.
            If Trim(MescolaSelezionata) = "" Then
                ' Takes the first bill whose product type is "ME" and stops there. With bills A
                ' (not ME), B (ME) and C (ME), the mix is B; with no ME bill, the mix stays empty
                ' and the two mix rows are left out of the table.
                For Each DistinteOrdine As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In DistinteOrdineSeparati
                    ' A product read is done for each bill until the first match, so long bill
                    ' lists cost one lookup per bill before it.
                    If RicercaProdotti.PrelevaProdotto(DBData, DistinteOrdine.CodiceProdotto, False, False).TipoProdotto = "ME" Then
                        MescolaRicette = DistinteOrdine.CodiceProdotto
                        Exit For
                    End If
                Next
            Else
                MescolaRicette = MescolaSelezionata
            End If


            Dim Table As Siberix.Report.Table.ITable
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim Text As Siberix.Report.Text.IText

            ' StileTestoInt, 8-point, is used for labels. StileTestoIntBold is actually 12-point
            ' regular and is used for the values.
            StileTestoInt = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            StileTestoIntBold = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12), Siberix.Graphics.Brushes.Black)

            'PRIMA TABELLA CON INFORMAZIONI
            Table = Container.AddTable()
            ' The table fills the container width minus the 20-unit side spacings. Each row has
            ' two cells at 50% relative width.
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' Rows come in pairs: a label row whose cells have a top border, then a value row
            ' without one, so each label and value read as one boxed field. This pair leaves blank
            ' "Ora" and "Turno" fields to be filled in by hand.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StileTestoInt
            Text.AddContent("Ora : ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StileTestoInt
            Text.AddContent("Turno : ")

            ' A single space keeps the empty value row at the height of the 12-point style.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StileTestoIntBold
            Text.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StileTestoIntBold
            Text.AddContent(" ")

            ' This pair shows the item code and the order number under the "Codice Articolo" and
            ' "Lotto" labels.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StileTestoInt
            Text.AddContent("Codice Articolo : ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StileTestoInt
            Text.AddContent("Lotto : ")

            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StileTestoIntBold
            ' Values are centred, while labels are left-aligned.
            Text.AddContent(OrdineProduzione.CodiceProdotto)

            Cell = Row.AddCell()
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StileTestoIntBold
            Text.AddContent(OrdineProduzione.NumeroOrdine)

            ' The mix pair appears only when a mix code was given or found by the "ME" search
            ' above.
            If Trim(MescolaRicette) <> "" Then
                Row = Table.AddRow()
                Cell = Row.AddCell()
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(50)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Near
                Text.Style = StileTestoInt
                Text.AddContent("Mescola : ")

                Cell = Row.AddCell()
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(50)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Near
                Text.Style = StileTestoInt
                Text.AddContent("Lotto : ")

                ' The left value cell shows the code followed by its description from an_prod. For
                ' example, code M01 prints as "M01 - " plus that product's DESCRIZIONE; the right
                ' value cell is left blank.
                Row = Table.AddRow()
                Cell = Row.AddCell()
                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(50)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Center
                Text.Style = StileTestoIntBold
                ' The description comes from GetCodeValue, which looks the code up in the CODICE
                ' column of an_prod and returns the DESCRIZIONE column.
                Text.AddContent(MescolaRicette & " - " & Utility.GetCodeValue(DBData, "an_prod", MescolaRicette, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)

                Cell = Row.AddCell()
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(50)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Center
                Text.Style = StileTestoIntBold
                Text.AddContent(" ")

            End If

            ' The right label depends on the production line: "LI00" gets "Pressa", any other line
            ' gets "Lotto origine". The value cell below uses the same test, so the two checks
            ' must be changed together.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StileTestoInt
            Text.AddContent("Operatore : ")

            Cell = Row.AddCell()
            Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Near
            Text.Style = StileTestoInt
            If OrdineProduzione.LineaProduzione = "LI00" Then
                Text.AddContent("Pressa : ")
            Else
                Text.AddContent("Lotto origine : ")
            End If

            ' The operator value is always left blank to be filled in by hand.
            Row = Table.AddRow()
            Cell = Row.AddCell()
            Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StileTestoIntBold
            Text.AddContent(" ")

            Cell = Row.AddCell()
            Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
            Cell.Width = New RelativeWidth(50)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Alignment.Far
            Text = Cell.AddText()
            Text.Alignment.Horizontal = Alignment.Center
            Text.Style = StileTestoIntBold
            ' On "LI00" lines, the right value is the work centre of the stamping phase, or blank
            ' when none was found.
            If OrdineProduzione.LineaProduzione = "LI00" Then
                Text.AddContent(CentroDiLavoro)
            Else

                ' Origin lots are printed only for an order with exactly one bill. With zero or
                ' several bills, the cell stays empty.
                If DistinteOrdineSeparati.Count = 1 Then
                    ' A selected lot key takes priority: only that lot's internal lot code is
                    ' printed, and no lot tracing is done.
                    If ChiaveLottoSelezionato > 0 Then

                        Dim RicercaPreCollaudo As New PWKernel.FunzioniControlloQualita(Login)
                        Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto

                        ' A key of zero or less from this read means the selected lot was not
                        ' found, and the exception below ends this copy.
                        TestataLotto = RicercaPreCollaudo.RecuperaTestataLotto(DBData, ChiaveLottoSelezionato)

                        If TestataLotto.Chiave <= 0 Then
                            Throw New System.Exception("er_RecuperaTestataLotto")
                        End If
                        Text.AddContent(TestataLotto.LottoInterno)

                    Else


                        ' Collects the lots to print, in first-found order; the recursive helper
                        ' appends to this same list.
                        Dim ListaLottiMescola As New ArrayList

                        Dim FunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)
                        Dim ListaPrelieviPerProduzione As ArrayList
                        Dim GiacenzaLottoComponente As PWKernel.FunzioniControlloQualita.GiacenzaLotto
                        Dim RigagiacenzaLottoComponente As PWKernel.FunzioniControlloQualita.GiacenzaLotto
                        Dim RigaPrelievo As PWKernel.FunzioniControlloQualita.Prelievo

                        'Stamp il lotto mischia appena creato
                        ListaPrelieviPerProduzione = FunzioniControlloQualita.RecuperaPrelievi(DBData, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.LottoDiProduzione, DistinteOrdineSeparati.Item(0).Chiave, "TR", 0)

                        ' Each withdrawal is read from the "TR" store for the single bill (Item(0)
                        ' is valid because Count is 1). Semi-finished and supplier-subcontract
                        ' lots are printed directly, and purchase lots are traced back to the lots
                        ' they came from.
                        For Each RigaPrelievo In ListaPrelieviPerProduzione

                            GiacenzaLottoComponente = FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, RigaPrelievo.ChiaveLottoPrelievo)
                            If GiacenzaLottoComponente.Chiave <= 0 Then
                                Throw New System.Exception("er_RecuperaTestataLotto")
                            End If
                            ' The Contains check keeps a lot from being listed twice when several
                            ' withdrawals draw on it. Lots of any other type are neither listed
                            ' nor traced.
                            If GiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiSemilavorato OrElse GiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiProduzioneContoLavoroFornitore Then
                                If Not ListaLottiMescola.Contains(GiacenzaLottoComponente) Then
                                    ListaLottiMescola.Add(GiacenzaLottoComponente)
                                End If
                            ElseIf GiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiAcquistoFornitore OrElse GiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiAcquistoFornitoreContoLavoro Then
                                ' "TR" is passed on as the store used at every level of the trace.
                                Dim EsitoRicorsione As Boolean
                                EsitoRicorsione = GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiMescola, GiacenzaLottoComponente, "TR")
                                ' An exception here is caught at the end of this method,
                                ' logged and passed on to the caller. The rest of the first
                                ' table, and the whole phase table, are then never added,
                                ' and the PDF is not published.
                                If Not EsitoRicorsione Then
                                    Throw New System.Exception("er_GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto")
                                End If
                            End If
                        Next


                        ' A line break is added before every lot except the first. Lots L1, L2 and
                        ' L3 print as three lines with no trailing break; an empty list leaves the
                        ' cell with no content.
                        Dim Prima As Boolean
                        Prima = True
                        For Each RigagiacenzaLottoComponente In ListaLottiMescola
                            If Prima = False Then
                                Text.AddContent(Environment.NewLine)
                            End If
                            Text.AddContent(RigagiacenzaLottoComponente.LottoInterno)
                            Prima = False
                        Next

                    End If
                End If
            End If

            ''SECONDA TABELLA CON CICLO FASE E FASI
            Table = Container.AddTable()
            ' The second table is laid out like the first: full width with 20-unit side spacings
            ' and a light bottom border.
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Spacings.Top = 20
            Table.Spacings.Right = 20
            Table.Spacings.Left = 20
            Table.Spacings.Bottom = 5
            Table.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)

            ' Each phase of the order becomes one row. An order with no phases leaves this table
            ' without rows.
            Dim FaseCiclo As PWKernel.FunzioniOrdiniProduzione.FasediProduzione

            For Each FaseCiclo In RicercaFasediProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(DBData, OrdineProduzione.Chiave)

                ' Cell widths in a row add up to 100: description 50, SI 5, NO 5, spacer 3, Data
                ' 15, Firma 22.
                Row = Table.AddRow()
                Cell = Row.AddCell()

                Cell.Borders.Left = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)

                Cell.Width = New RelativeWidth(50)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Near
                Text.Style = StileTestoIntBold
                ' The phase code is printed as its description from an_prz_fasi, not as the code
                ' itself.
                Text.AddContent(Utility.GetCodeValue(DBData, "an_prz_fasi", FaseCiclo.CodiceFase, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)

                Cell = Row.AddCell()
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                ' The border is set on the text, not the cell, so "SI" and "NO" each appear boxed
                ' as a tick box inside their cell.
                Text.Borders.All = New Border(Siberix.Graphics.Pens.LightGray)

                Text.Alignment.Horizontal = Alignment.Center
                Text.Style = StileTestoIntBold
                Text.AddContent("SI")

                Cell = Row.AddCell()
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Borders.All = New Border(Siberix.Graphics.Pens.LightGray)
                Text.Alignment.Horizontal = Alignment.Center
                Text.Style = StileTestoIntBold
                Text.AddContent("NO")

                Cell = Row.AddCell()
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
                ' The 3% empty cell separates the tick boxes from the date field.
                Cell.Width = New RelativeWidth(3)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Center
                Text.Style = StileTestoIntBold
                Text.AddContent(" ")

                Cell = Row.AddCell()
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
                ' "Data" and "Firma" are printed as labels only; space is left for the date and
                ' signature to be written by hand.
                Cell.Width = New RelativeWidth(15)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Near
                Text.Style = StileTestoInt
                Text.AddContent("Data :")

                Cell = Row.AddCell()
                Cell.Borders.Right = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Top = New Border(Siberix.Graphics.Pens.LightGray)
                Cell.Borders.Bottom = New Border(Siberix.Graphics.Pens.LightGray)
                ' Only this last cell has a right border, closing each phase row.
                Cell.Width = New RelativeWidth(22)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Alignment.Far
                Text = Cell.AddText()
                Text.Alignment.Horizontal = Alignment.Near
                Text.Style = StileTestoInt
                Text.AddContent("Firma :")

            Next
        Catch ex As System.Exception

            Utility.LogRecord(ex, Login.Utente)
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Follows one purchase lot back to the lots it came from and appends semi-finished or
    ''' supplier-subcontract lots to ListaLottiRicevuti, which is shared across every level of the
    ''' trace. Purchase lots found on the way are followed by recursion. Returns True when the walk
    ''' finishes and False after logging any error, which callers turn into a thrown exception.
    ''' </summary>
    Private Function GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto(ByRef DBData As Odbc.OdbcConnection, ByRef ListaLottiRicevuti As ArrayList, ByVal GiacenzaLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto, ByVal MagazzinoTransitoProd As String) As Boolean
        Dim FunzioniControlloQualita As PWKernel.FunzioniControlloQualita
        Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto

        Try
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
            ' The lot header is read through ChiaveTestataLotto of the given stock entry, not its
            ' own key.
            TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, GiacenzaLotto.ChiaveTestataLotto)

            If TestataLotto.Chiave <= 0 Then
                Throw New System.Exception("er_RecuperaTestataLotto")
            End If

            ' Only two origin kinds are followed: a production order and a supplier delivery row.
            ' A lot with any other origin, or with a zero origin key, adds nothing and still
            ' returns True.
            If TestataLotto.TipoRiferimentoOrigine = PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Ordine_Produzione Then
                If TestataLotto.ChiaveTestataRiferimentoOrigine > 0 Then
                    Dim FunzioniOrdiniProduzione As New PWKernel.FunzioniOrdiniProduzione(Login)
                    Dim DistinteOrdine As ArrayList
                    Dim RigaDistinteOrdine As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine

                    ' Every bill of the origin order is scanned, unlike the top-level card, which
                    ' traces lots only when the order has exactly one bill.
                    DistinteOrdine = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, TestataLotto.ChiaveTestataRiferimentoOrigine, "")
                    For Each RigaDistinteOrdine In DistinteOrdine
                        Dim ListaPrelieviPerProduzione As ArrayList
                        Dim GiacenzaLottoComponente As PWKernel.FunzioniControlloQualita.GiacenzaLotto
                        Dim EsitoRicorsione As Boolean
                        Dim RigaPrelievo As PWKernel.FunzioniControlloQualita.Prelievo

                        ' Withdrawals are read from the MagazzinoTransitoProd store, passed down
                        ' unchanged from the first call ("TR" from the card builder).
                        ListaPrelieviPerProduzione = FunzioniControlloQualita.RecuperaPrelievi(DBData, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.LottoDiProduzione, RigaDistinteOrdine.Chiave, MagazzinoTransitoProd, 0)

                        For Each RigaPrelievo In ListaPrelieviPerProduzione

                            GiacenzaLottoComponente = FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, RigaPrelievo.ChiaveLottoPrelievo)
                            If GiacenzaLottoComponente.Chiave <= 0 Then
                                Throw New System.Exception("er_RecuraGiacenzaLottoComponente")
                            End If
                            'se il tipo lotto è diverso da cliente acq esco altrimenti andrò in ricorzione
                            If GiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiSemilavorato OrElse GiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiProduzioneContoLavoroFornitore Then
                                ' The list is shared by reference with the caller, so this
                                ' Contains check also skips lots already found at other levels of
                                ' the trace.
                                If Not ListaLottiRicevuti.Contains(GiacenzaLottoComponente) Then
                                    ListaLottiRicevuti.Add(GiacenzaLottoComponente)
                                End If
                                'Aggiungo alla lista lotti ricevuti
                            ElseIf GiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiAcquistoFornitore Then
                                ' Purchase lots and subcontract purchase lots are handled in
                                ' separate branches with the same call, so both recurse with the
                                ' same list and store.
                                EsitoRicorsione = GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiRicevuti, GiacenzaLottoComponente, MagazzinoTransitoProd)
                                If Not EsitoRicorsione Then
                                    Throw New System.Exception("er_GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto")
                                End If
                            ElseIf GiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiAcquistoFornitoreContoLavoro Then
                                EsitoRicorsione = GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiRicevuti, GiacenzaLottoComponente, MagazzinoTransitoProd)
                                If Not EsitoRicorsione Then
                                    Throw New System.Exception("er_GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto")
                                End If
                            End If

                        Next
                    Next


                End If
            ElseIf TestataLotto.TipoRiferimentoOrigine = PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.RigaDDT_Fornitore Then
                ' A zero or negative delivery-row key leaves nothing to follow, and the method
                ' returns True.
                If TestataLotto.ChiaveRigaRiferimentoOrigine > 0 Then
                    Dim FunzioniDDTFornitore As PWKernel.FunzioniDDTFornitore
                    Dim RigaDDTFornitore As PWKernel.FunzioniDDTFornitore.RigaDDT

                    FunzioniDDTFornitore = New PWKernel.FunzioniDDTFornitore(Login)
                    ' A key of zero or less means the delivery row was not found. That error is
                    ' caught at the end of this method, which then returns False.
                    RigaDDTFornitore = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(DBData, TestataLotto.ChiaveRigaRiferimentoOrigine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                    If RigaDDTFornitore.Chiave <= 0 Then
                        Throw New System.Exception("er_RecuperaRigaDDTFornitore")
                    End If

                    ' Only delivery rows for supplier-subcontract orders lead further back,
                    ' through the materials sent to the supplier. Other order types add no lots.
                    If RigaDDTFornitore.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Conto_lavoro_fornitore Then
                        If RigaDDTFornitore.ChiaveRigaOrdine > 0 Then
                            Dim FunzioniOrdiniContoLavoro As PWKernel.FunzioniOrdiniContoLavoro
                            Dim RigaOrdineContoLavoro As PWKernel.FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
                            Dim DistinteRiga As ArrayList
                            Dim DistintaRiga As PWKernel.FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro
                            Dim ListaPrelieviPerContoLavoro As ArrayList

                            FunzioniOrdiniContoLavoro = New PWKernel.FunzioniOrdiniContoLavoro(Login)
                            ' The True flag is passed so the row is read together with its
                            ' DistinteRiga list, which is read right below.
                            RigaOrdineContoLavoro = FunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBData, RigaDDTFornitore.ChiaveRigaOrdine, True, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                            If RigaOrdineContoLavoro.Chiave <= 0 Then
                                Throw New System.Exception("er_RecuperaRigaOrdineContoLavoro")
                            End If

                            ' Each bill of the subcontract row is scanned for withdrawals of the
                            ' PrelievoSemilavoratoFornitore kind.
                            DistinteRiga = RigaOrdineContoLavoro.DistinteRiga
                            For Each DistintaRiga In DistinteRiga
                                ' Here the row's Fornitore is passed as the fourth argument in
                                ' place of MagazzinoTransitoProd.
                                ListaPrelieviPerContoLavoro = FunzioniControlloQualita.RecuperaPrelievi(DBData, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.PrelievoSemilavoratoFornitore, DistintaRiga.Chiave, RigaOrdineContoLavoro.Fornitore, 0)
                                For Each RigaPrelievo As PWKernel.FunzioniControlloQualita.Prelievo In ListaPrelieviPerContoLavoro
                                    Dim RigagiacenzaLottoComponente As PWKernel.FunzioniControlloQualita.GiacenzaLotto
                                    RigagiacenzaLottoComponente = FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, RigaPrelievo.ChiaveLottoPrelievo)
                                    If RigagiacenzaLottoComponente.Chiave <= 0 Then
                                        Throw New System.Exception("er_RecuraGiacenzaLottoComponente")
                                    End If
                                    ' Found lots are sorted by the same rules as in the
                                    ' production-order branch: listed directly, recursed into, or
                                    ' ignored.
                                    If RigagiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiSemilavorato OrElse RigagiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiProduzioneContoLavoroFornitore Then
                                        If Not ListaLottiRicevuti.Contains(RigagiacenzaLottoComponente) Then
                                            ListaLottiRicevuti.Add(RigagiacenzaLottoComponente)
                                        End If
                                    ElseIf RigagiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiAcquistoFornitore Then
                                        Dim EsitoRicorsione As Boolean
                                        EsitoRicorsione = GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiRicevuti, RigagiacenzaLottoComponente, MagazzinoTransitoProd)
                                        If Not EsitoRicorsione Then
                                            Throw New System.Exception("er_GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto")
                                        End If
                                    ElseIf RigagiacenzaLottoComponente.TipoLotto = PWKernel.FunzioniControlloQualita.TipoLotto.LottoDiAcquistoFornitoreContoLavoro Then
                                        Dim EsitoRicorsione As Boolean
                                        EsitoRicorsione = GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto(DBData, ListaLottiRicevuti, RigagiacenzaLottoComponente, MagazzinoTransitoProd)
                                        If Not EsitoRicorsione Then
                                            Throw New System.Exception("er_GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto")
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If


                End If
            End If

            ' Set only after every branch finishes, so any exception, including a failed recursive
            ' call turned into one, leaves the result at False.
            GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto = True

        Catch ex As System.Exception

            Utility.LogRecord(ex, Login.Utente)
            ' The error is logged at each level it passes through. Each caller that gets False
            ' then throws and logs its own exception.
            GeneraDocumentoPDF_RecuperaLottoRicevutoClienteAcquisto = False

        End Try
    End Function

End Class
