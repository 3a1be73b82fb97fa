' Builds a pro-forma invoice as a PDF file with the Siberix report library and returns the
' encrypted path of the published file. GeneraStampa opens one ODBC connection, reads the invoice
' header and picks the label language from the original holder's country. It then calls PDF, which
' sets up the A4 section (header band, footer with page numbers, optional background) and hands a
' container to PDF_Body. PDF_Body nests the customer block, the line table and the totals inside
' one outer table, and passes a Hashtable from the line pass to the totals pass, keyed by VAT code
' and summing taxable amounts. The Language field is shared by every helper and must be set before
' any of them runs. Each helper catches and logs its own exceptions, so a failing step leaves a
' gap in the document instead of stopping the build.
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

''' <summary>
''' Builds the pro-forma invoice PDF for one login. Language is held per instance and replaced by
''' every GeneraStampa call. All other members are private steps run from GeneraStampa.
''' </summary>
Public Class CYVINOR_FatturaProforma
    ''' <summary>
    ''' Supplies DBAziendaString for the connection and Utente for every LogRecord call. The same
    ''' value is also handed to each PWKernel helper built in the constructor.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Shared helper for this class. Every path, label dictionary, code-to-description lookup, date
    ''' check, string validation, log entry and the final CryptData call go through this one
    ''' instance.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Stays Nothing until GeneraStampa assigns it. Every label in the helpers is read with
    ''' ContainsKey and Item on this field, so no helper may run before that assignment. The private
    ''' helpers are reached only through GeneraStampa, after the assignment.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    Private IndirizzoDictionary As String
    ' Funzioni PW
    Private FunzioniFattureProforma As PWKernel.FunzioniFattureProforma
    ''' <summary>
    ''' Reads registry records (AnagraficaElementi), single addresses and exemption declarations.
    ''' Header, body and line helpers all read through this one instance and the connection they are
    ''' given.
    ''' </summary>
    Private FunzioniElementi As PWKernel.FunzioniElementi
    '

    Public Sub New(ByVal LoginValue As StrutturaLogin, ByVal IndirizzoDictionaryValue As String)
        ' IndirizzoDictionary is kept for GetDictionary when the label language is loaded.
        Me.Login = LoginValue
        ' Login is assigned on the previous line because this constructor and the two below read
        ' the field, not the parameter. Reordering them would pass Nothing to TelnoVan and to the
        ' PWKernel helpers.
        Me.Utility = New TelnoVan.TelnoVan(Login)
        Me.IndirizzoDictionary = IndirizzoDictionaryValue

        ' Inizializzo le funzioni
        FunzioniFattureProforma = New PWKernel.FunzioniFattureProforma(Login)
        ' These two helpers live as long as this object. FunzioniProdotti is created fresh inside
        ' PDF_Body_RigheDoc_Dati each time it runs, and FunzioniModalitaPagamento inside
        ' PDF_Body_Footer.
        FunzioniElementi = New PWKernel.FunzioniElementi(Login)
        '
    End Sub

#Region "Funzioni Comuni"
    ''' <summary>
    ''' Builds the PDF for invoice ChiaveFattura and returns the file name without its folder.
    ''' Returns "" when anything in this method throws, after logging it. Failures inside PDF and
    ''' its helpers are logged where they happen and do not reach here, so a file can still be
    ''' published with parts missing.
    ''' </summary>
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Il valore restituito è il nome della risorsa generata
        Dim NomeRisorsa As String

        ' One connection serves every helper. All reads happen while PDF builds the report, before
        ' the Close that follows Publish.
        Dim DBAzienda As New Odbc.OdbcConnection

        ' Everything from opening the connection to encrypting the path sits in this one Try. A
        ' throw at any step goes to the Catch, which logs it and returns "", whatever work was
        ' already done.
        Try
            ' Apro la connessione al db
            DBAzienda.ConnectionString = Login.DBAziendaString
            ' A bad connection string or an unreachable server throws here. The Finally then sees
            ' a Closed state and skips the second Close.
            DBAzienda.Open()

            ' The header is fetched once and passed by value to PDF and on to every body helper.
            ' Its Chiave, NumeroFattura, DataFattura, Totale, Valuta and payment fields drive the
            ' whole document, and nothing below reloads it.
            Dim TestataFatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBAzienda, ChiaveFattura)
            ' A Chiave of zero or less means the header was not found. Throwing sends control to
            ' the Catch, so no file is written and "" is returned.
            If TestataFatturaProforma.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaProforma")

            ' The original holder is loaded here with SoloPrincipale only to choose the language.
            ' PDF_Body_Intestazione loads the same holder again with TuttiEccetto for the
            ' destination block, so the two reads use different address modes.
            Dim AnagraficaElementoIntestatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBAzienda, _
                                                                                                            TestataFatturaProforma.IntestatarioOriginale, _
                                                                                                            FunzioniElementi.ModalitaRecuperoindirizzi.SoloPrincipale)

            ' Carico la lingua dall'anagrafica dell'intestatario originale
            If AnagraficaElementoIntestatario.Nazione = 0 OrElse AnagraficaElementoIntestatario.Nazione = 82 Then
                ' A Nazione of 0 or 82 selects LNG_IT, and any other value falls to LNG_EN. For
                ' example, a holder whose Nazione is still 0 gets Italian labels. The dictionary
                ' is replaced on each call, so a reused instance never keeps the previous
                ' invoice's language.
                Me.Language = Utility.GetDictionary(StrutturaLogin.LNG_IT, IndirizzoDictionary, "application")
            Else
                ' Both branches read the same IndirizzoDictionary with the "application" section.
                ' Only the language constant differs.
                Me.Language = Utility.GetDictionary(StrutturaLogin.LNG_EN, IndirizzoDictionary, "application")
            End If
            '

            NomeRisorsa = "FTP_" & TestataFatturaProforma.NumeroFattura & "_" & TestataFatturaProforma.DataFattura & ".pdf"

            ' The same GENERIC folder holds the optional Header.png, Footer.png and Background.png
            ' read while the PDF is built.
            Dim NomeFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGenericFolder, "GENERIC") & NomeRisorsa
            ' A new Report per call. PDF fills it, then Publish writes it. The file name is built
            ' just above as "FTP_" plus NumeroFattura, "_" and DataFattura, so invoice 15 with
            ' DataFattura D becomes FTP_15_D.pdf inside the GENERIC folder.
            Dim Report As New Siberix.Report.Report

            '***** Creazione del PDF
            ' Risorsa
            PDF(DBAzienda, Report, TestataFatturaProforma)

            ' Reached even when PDF or one of its helpers logged an error, because those errors
            ' are caught below this level.
            Report.Publish(NomeFile, Siberix.Report.FileFormat.PDF)


            ' Closed here before returning. The Finally check on State keeps this from running
            ' twice.
            DBAzienda.Close()

            ' CryptData is applied to NomeFile, the full path with its folder, not to the bare
            ' NomeRisorsa. Callers receive that encrypted full path.
            Return Utility.CryptData(NomeFile)

        Catch Ex As Exception
            ' The exception is logged together with the current user from Login.Utente. The same
            ' call pattern ends every helper in this class.
            Utility.LogRecord(Ex, Login.Utente)
            ' Assigning to the function name sets the return value. The Finally still runs, and
            ' then the function returns "".
            GeneraStampa = ""
        Finally
            ' Closes the connection when an exception left it open. On success it was already
            ' closed above, and the state check skips a second Close.
            If Not IsNothing(DBAzienda) AndAlso DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds one section to Report and fills it in a fixed order: header band, footer band and page
    ''' numbering, optional background, then a container handed to PDF_Body. Any exception is logged
    ''' and swallowed, so GeneraStampa still publishes whatever was added before the failure.
    ''' </summary>
    Private Sub PDF(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)
        ' The whole page setup shares this Try. A throw before the container is added means
        ' PDF_Body never runs and the published file has no body.
        Try
            ' Creo la sezione
            Dim Section As Siberix.Report.Section.ISection = Report.AddSection
            ' The fixed widths used later (647 for the header and footer images, 575 for the
            ' footer table) are measured against this A4 portrait page.
            Section.PageSize = Siberix.Report.PageSizes.A4
            Section.PageOrientation = Siberix.Report.PageOrientation.Portrait
            '***** Inizio creazione pagina
            '*****

            ' Carica l'header
            PDF_Header(Section)

            ' Carica il footer
            PDF_Footer(Section)

            ' Inserisco l'immagine di "background" del documento
            ' Se esiste il file background.png nella cartella "Generic" ad un livello inferiore
            ' a quello radice del sito, lo carica e lo mette come sfondo del documento.
            Dim ImageBackground As Siberix.Graphics.Image = Nothing
            ' Image, ImageBackgroundResized, FullPageImageBackground and Graphic are declared
            ' outside the If. They are set only when Background.png exists and are not used
            ' otherwise.
            Dim Image As System.Drawing.Image
            Dim ImageBackgroundResized As System.Drawing.Image
            Dim FullPageImageBackground As System.Drawing.Rectangle
            Dim Graphic As System.Drawing.Graphics
            ' Without Background.png the page has no background, and nothing is logged.
            Dim ImgBackgroundAbsolutePath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGenericFolder, "GENERIC") & "Background.png"
            ' When the file is missing, Section.PageBackground is never set and the page keeps the
            ' section's default.
            If File.Exists(ImgBackgroundAbsolutePath) Then

                ' The second argument applies any color management data embedded in the file.
                Image = System.Drawing.Image.FromFile(ImgBackgroundAbsolutePath, True)

                ' The background is stretched to 800 × 840 pixels whatever its own size or aspect
                ' ratio. The bitmap copies the source PixelFormat, and GDI+ cannot draw on an
                ' indexed pixel format. For such a file the exception is logged and the page body
                ' is never added.
                ImageBackgroundResized = New System.Drawing.Bitmap(800, 840, Image.PixelFormat)
                ' Graphic draws onto the 800 × 840 bitmap. The three quality settings below only
                ' affect how the source pixels are resampled into it.
                Graphic = System.Drawing.Graphics.FromImage(ImageBackgroundResized)
                Graphic.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                Graphic.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                Graphic.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
                FullPageImageBackground = New System.Drawing.Rectangle(0, 0, 800, 840)
                ' DrawImage scales the whole source into the rectangle. A 1600 × 840 image is
                ' squeezed to half its width, and a 400 × 420 one is doubled in both directions.
                Graphic.DrawImage(Image, FullPageImageBackground)

                ' The Siberix image wraps the resized GDI+ bitmap, not the original file. Any
                ' change to the 800 × 840 size therefore changes what is embedded.
                ImageBackground = New Siberix.Graphics.Image(ImageBackgroundResized)
                ' The background is embedded as JPEG, which has no alpha channel, so transparent
                ' areas of Background.png are not kept transparent.
                ImageBackground.Preferences.Compressor = New Siberix.Graphics.Image.Compressors.JPEGCompressor

                ' The page background is drawn with this brush. The brush holds the resized image,
                ' and its scale is adjusted next.
                Dim TextureBackground As New Siberix.Graphics.TextureBrush(ImageBackground)
                ' Only the horizontal axis is scaled: 800 × 0.75 = 600 units wide, while the
                ' height stays 840.
                TextureBackground.ScaleX = 0.75
                ' Set on the section, so every page of this section shows the same background.
                Section.PageBackground = New Siberix.Report.Background(TextureBackground)
            End If

            ' Creo il container
            Dim Container As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")


            ' Corpo principale
            PDF_Body(DBData, Container, TestataFatturaProforma)

            '*****
            '***** Fine creazione pagina
        Catch Ex As Exception
            ' Logging here covers failures in header, footer and background setup, and in adding
            ' the container. PDF_Body logs its own failures.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the repeating header band. When GENERIC\Header.png exists it is placed at the band's
    ''' top left. Failures are logged and the section simply has no header content.
    ''' </summary>
    Private Sub PDF_Header(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim CompanyStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StandardStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            ' Each call adds a header to the section. PDF calls this once per section.
            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader
            ' The header repeats on every page. Without Header.png it is an empty band 60 high.
            Header.Repeat = True
            Header.Height = 60


            ' The path comes from the same CreatePath call and folder as the background and footer
            ' images, so all three files must sit side by side.
            Dim AbsPath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGenericFolder, "GENERIC") & "Header.png"
            If File.Exists(AbsPath) Then

                ' Loaded directly from the file with no resampling, unlike the background, which
                ' is redrawn into a fixed bitmap first.
                Dim Image As New Siberix.Graphics.Image(AbsPath)
                Dim RectangleImage As Siberix.Report.IImage
                ' Coordinates 0, 0 pin the image to the band's top left. The size is then forced
                ' by the two properties below.
                RectangleImage = Header.AddImage(Image, 0, 0)
                ' Header.png is drawn at the top left and forced to 647 × 85 whatever its own
                ' size.
                RectangleImage.Height = New Siberix.Report.FixedHeight(85)
                RectangleImage.Width = New Siberix.Report.FixedWidth(647)
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the repeating footer band with an optional image and the "Pagina x di y" numbering.
    ''' Failures are logged and leave the footer incomplete.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection)
        Try
            Dim StandardStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            ' The footer repeats on every page. It is a 575-wide table with a light-gray rule on
            ' top, an optional Footer.png and the page numbers.
            Footer.Repeat = True
            Footer.Height = 70

            ' A one-row, one-cell table holds the footer image. The numbering is set on the
            ' section, not in this table.
            Dim TableFooter As Siberix.Report.Table.ITable = Footer.AddTable(10, 0)
            ' Fixed at 575 units, independent of the section width.
            TableFooter.Width = New Siberix.Report.FixedWidth(575)
            TableFooter.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Dim RowFooter As Siberix.Report.Table.IRow = TableFooter.AddRow
            ' The only cell of the footer table. The image, when present, is added here.
            Dim CellFooter As Siberix.Report.Table.ICell = RowFooter.AddCell

            Dim AbsPath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PathGenericFolder, "GENERIC") & "Footer.png"
            If File.Exists(AbsPath) Then

                Dim Image As New Siberix.Graphics.Image(AbsPath)
                Dim RectangleImage As Siberix.Report.IImage
                ' Added to the cell, not to the band, so it follows the table's layout and top
                ' rule.
                RectangleImage = CellFooter.AddImage(Image)
                RectangleImage.Height = New Siberix.Report.FixedHeight(85)
                RectangleImage.Width = New Siberix.Report.FixedWidth(647)
            End If

            ' Piede con solo numerazione
            Dim PageNumbering As New Siberix.Report.Section.PageNumbering
            ' {0} is the current page and {1} the total number of pages. The text stays Italian
            ' whatever language was chosen.
            PageNumbering.Template = "Pagina {0} di {1}"
            ' Uses StandardStyle, Arial 8 regular in black, defined at the top of this method.
            PageNumbering.Style = StandardStyle
            ' OffsetY is 14. It positions the numbering text, set apart from the footer table.
            PageNumbering.OffsetY = 14
            PageNumbering.Continue = False
            ' With SkipFirst False the first page is numbered too.
            PageNumbering.SkipFirst = False
            ' The numbering belongs to the section, so it covers every page of this section
            ' whether or not Footer.png exists.
            Section.PageNumbering = PageNumbering

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters. PDF_Body_RigheDoc fills ListaImponibili, and PDF_Body_Footer reads it
    ''' afterwards to build the VAT summary and totals.
    ''' </summary>
    Private Sub PDF_Body(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)
        ' A throw anywhere below is logged here. Helpers that already ran keep their rows, and the
        ' rest of the body is left out.
        Try
            ' Outer table of the body. Its first row holds a nested table that receives the
            ' customer block and the line rows. PDF_Body_Footer appends its totals rows directly
            ' to this outer table.
            Dim Table As Siberix.Report.Table.ITable = Container.AddTable
            ' The table spans the full container width, with 20 points of spacing at the top, left
            ' and right.
            Table.Width = New Siberix.Report.RelativeWidth(100)
            Table.Spacings.Top = 20
            Table.Spacings.Left = 20
            Table.Spacings.Right = 20

            ' Lista degli imponibili (accumulatore di righe dell'importo)
            Dim ListaImponibili As New Hashtable

            ' Cella per contenere il tutto
            Dim RowHeader As Siberix.Report.Table.IRow = Table.AddRow
            ' This single cell wraps TableHeader. Wrapping lets the customer block be the nested
            ' table's repeating header while the lines become its rows.
            Dim CellHeader As Siberix.Report.Table.ICell = RowHeader.AddCell
            ' PDF_Body_Intestazione writes into this table's Header, and PDF_Body_RigheDoc adds a
            ' row to it holding the line table.
            Dim TableHeader As Siberix.Report.Table.ITable = CellHeader.AddTable

            ' Carico l'anagrafica con tutti gli indirizzi
            Dim IntestatarioFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, _
                                                                                        TestataFatturaProforma.ClienteFatturazione, _
                                                                                        FunzioniElementi.ModalitaRecuperoindirizzi.UnoSpecifico, _
                                                                                        True, True)
            ' An empty Codice means the billing customer was not found. Throwing skips the whole
            ' body, so the page keeps only the header, footer and background.
            If IntestatarioFatturazione.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            '

            ' Intestazione
            PDF_Body_Intestazione(DBData, TableHeader, TestataFatturaProforma)

            ' Corpo
            PDF_Body_RigheDoc(DBData, TableHeader, TestataFatturaProforma, ListaImponibili, IntestatarioFatturazione)

            ' Piede
            PDF_Body_Footer(Table, DBData, TestataFatturaProforma, ListaImponibili, IntestatarioFatturazione)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the customer block inside the header of TablePrincipale with Repeat set, so it prints
    ''' again on every page. The first row holds the title, number and date, plus the addressee. The
    ''' second holds the codes, the shipping fields and the destination.
    ''' </summary>
    Private Sub PDF_Body_Intestazione(ByRef DBData As OdbcConnection, ByRef TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma)
        ' Any failure, including an unknown customer, is logged and only this block is lost. The
        ' caller goes on to the lines and totals.
        Try
            ' This is the billing customer with one specific address. Cliente below is the
            ' original holder, loaded with the TuttiEccetto mode. If either has an empty Codice,
            ' the whole block is skipped.
            Dim IntestatarioFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaProforma.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.UnoSpecifico, True, True)
            If IntestatarioFatturazione.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            ' Stili utilizzati nell'intestazione
            Dim StileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileContenitoreGrassetto As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileContenitore As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StilePiccolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            '

            ' Elementi generici
            Dim Cliente As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaProforma.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.TuttiEccetto, True, True)
            If Cliente.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            '

            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            Header.Repeat = True
            ' One header cell wraps a two-row table. Both rows must keep widths adding to 100 so
            ' the columns fill the cell.
            Dim CellHeader As Siberix.Report.Table.ICell = Header.AddCell
            Dim TableHeader As Siberix.Report.Table.ITable = CellHeader.AddTable

            ' Preambolo con solo titolo
            Dim RowTitolo As Siberix.Report.Table.IRow = TableHeader.AddRow
            ' First row, first of three cells: title, number and date stacked in their own table.
            Dim CellTitolo As Siberix.Report.Table.ICell = RowTitolo.AddCell
            ' First-row widths are 40 + 20 + 40 = 100.
            CellTitolo.Width = New Siberix.Report.RelativeWidth(40)
            ' A nested table with three rows: title, number and date. The number and date rows
            ' split 20 for the label and 80 for the value.
            Dim TableEstremoSinistro As Siberix.Report.Table.ITable = CellTitolo.AddTable

            ' Titolo - FATTURA PROFORMA
            Dim RowEstremoSinistroTitolo As Siberix.Report.Table.IRow = TableEstremoSinistro.AddRow
            ' A single cell of width 100 holds the title.
            Dim CellEstremoSinistroTitolo As Siberix.Report.Table.ICell = RowEstremoSinistroTitolo.AddCell()
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            Dim TextTitolo As Siberix.Report.Text.IText = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileTitolo
            ' The fallback here is readable Italian text, while the code and shipping labels below
            ' fall back to their own keys.
            If Language.ContainsKey("scammdoc_fatturaproforma") Then TextTitolo.AddContent(Language.Item("scammdoc_fatturaproforma")) Else TextTitolo.AddContent("FATTURA PROFORMA")
            ' Preambolo con contraente, oggetto e data
            ' Estremo sinistro: Numero datati
            RowEstremoSinistroTitolo = TableEstremoSinistro.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            ' The label cell of the number row. Its value cell follows at width 80.
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(20)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            ' Falls back to the literal "Numero" when the key is missing.
            If Language.ContainsKey("scammdoc_numero") Then TextTitolo.AddContent(Language.Item("scammdoc_numero")) Else TextTitolo.AddContent("Numero")
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(80)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitore
            ' NumeroFattura is printed as stored, with no formatting.
            TextTitolo.AddContent(TestataFatturaProforma.NumeroFattura)
            '
            RowEstremoSinistroTitolo = TableEstremoSinistro.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(20)
            ' Top padding 2 instead of 5 keeps the date close to the number. Bottom padding 5
            ' gives the block space before the second row.
            CellEstremoSinistroTitolo.Paddings.Top = 2
            CellEstremoSinistroTitolo.Paddings.Left = 5
            CellEstremoSinistroTitolo.Paddings.Bottom = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            ' Falls back to the literal "Data".
            If Language.ContainsKey("scammdoc_data") Then TextTitolo.AddContent(Language.Item("scammdoc_data")) Else TextTitolo.AddContent("Data")
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(80)
            CellEstremoSinistroTitolo.Paddings.Top = 2
            CellEstremoSinistroTitolo.Paddings.Left = 5
            CellEstremoSinistroTitolo.Paddings.Bottom = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            ' The date value uses the bold style, while the number value above uses the plain
            ' StileContenitore.
            TextTitolo.Style = StileContenitoreGrassetto
            ' DataFattura is expected as yyyyMMdd. The "/" in the output format is replaced by the
            ' current culture's date separator. A value IsDate rejects prints as a blank.
            If Utility.IsDate(TestataFatturaProforma.DataFattura) Then TextTitolo.AddContent(Date.ParseExact(TestataFatturaProforma.DataFattura, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")) Else TextTitolo.AddContent(" ")

            ' Estremo destro: intestatario e indirizzo
            CellTitolo = RowTitolo.AddCell
            ' The middle cell holds only the fixed salutation, aligned right and bottom so it sits
            ' next to the addressee name.
            CellTitolo.Width = New Siberix.Report.RelativeWidth(20)
            CellTitolo.Paddings.Top = 5
            CellTitolo.Paddings.Left = 5
            TextTitolo = CellTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            ' Fixed Italian text, printed whatever language was chosen.
            TextTitolo.AddContent("Spettabile")
            CellTitolo = RowTitolo.AddCell
            CellTitolo.Width = New Siberix.Report.RelativeWidth(40)
            ' The variable is reused for the right-hand table. The left table is complete by now,
            ' so nothing more is added to it.
            TableEstremoSinistro = CellTitolo.AddTable
            '
            RowEstremoSinistroTitolo = TableEstremoSinistro.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            ' The billing customer's RagioneSociale, bold. The address follows in its own row.
            TextTitolo.AddContent(IntestatarioFatturazione.RagioneSociale)
            RowEstremoSinistroTitolo = TableEstremoSinistro.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            CellEstremoSinistroTitolo.Paddings.Bottom = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitore
            ' Only the first address of the billing customer is printed. With none, only the
            ' company name appears. The text starts with a newline, then "Via, Civico", then "CAP
            ' Localita Provincia", then the country description.
            If IntestatarioFatturazione.Indirizzi.Count > 0 Then
                ' Which address sits at index 0 depends on what PrelevaAnagraficaElementi loaded
                ' in UnoSpecifico mode. This code only reads the first entry.
                Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = CType(IntestatarioFatturazione.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                Dim IndirizzoDestinatario As String = ""
                ' Via and Civico are joined with ", " and each part is printed even when empty, so
                ' a missing Civico still leaves a trailing comma.
                IndirizzoDestinatario &= Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
                IndirizzoDestinatario &= Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                ' The country code is looked up in an_nazioni. Adding "" turns a Nothing result
                ' into an empty string.
                IndirizzoDestinatario &= Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE") & ""
                ' The whole multi-line address goes into one text element, so it wraps and breaks
                ' as a single block.
                TextTitolo.AddContent(IndirizzoDestinatario)
            End If

            ' Estremo sinistro
            RowTitolo = TableHeader.AddRow
            ' Second row, left cell: customer code, VAT number and fiscal code, each a bold label
            ' over a plain value.
            CellTitolo = RowTitolo.AddCell
            ' Second-row widths are 30 + 30 + 40 = 100. Borders are set only on the outer edges,
            ' so the three cells read as one box.
            CellTitolo.Width = New Siberix.Report.RelativeWidth(30)
            CellTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitolo.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Six rows alternate label and value. Label rows use top padding 5 and value rows 2,
            ' so each value sits close to its label.
            Dim TableDestinatario As Siberix.Report.Table.ITable = CellTitolo.AddTable
            '
            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            ' When the key is missing, the fallback is the key itself, so a missing translation
            ' shows the key text in the PDF.
            If Language.ContainsKey("scammdoc_codicecliente") Then TextTitolo.AddContent(Language.Item("scammdoc_codicecliente")) Else TextTitolo.AddContent("scammdoc_codicecliente")

            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 2
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitore
            ' Codice cannot be empty here, because an empty one threw at the top of this method.
            TextTitolo.AddContent(IntestatarioFatturazione.Codice)

            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            If Language.ContainsKey("scammdoc_partitaiva") Then TextTitolo.AddContent(Language.Item("scammdoc_partitaiva")) Else TextTitolo.AddContent("scammdoc_partitaiva")

            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 2
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitore
            ' PartitaIVA is printed as stored. An empty value leaves the row with nothing in it.
            TextTitolo.AddContent(IntestatarioFatturazione.PartitaIVA)

            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            If Language.ContainsKey("scammdoc_codicefiscale") Then TextTitolo.AddContent(Language.Item("scammdoc_codicefiscale")) Else TextTitolo.AddContent("scammdoc_codicefiscale")

            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 2
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitore
            ' CodiceFiscale is printed as stored, with the same empty-value behaviour as the VAT
            ' number.
            TextTitolo.AddContent(IntestatarioFatturazione.CodiceFiscale)

            ' Centrale
            CellTitolo = RowTitolo.AddCell
            ' Middle cell of the second row. It has top and bottom borders only, because its left
            ' and right edges are drawn by the neighbouring cells.
            CellTitolo.Width = New Siberix.Report.RelativeWidth(30)
            CellTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Reuses TableDestinatario for the middle column. The left column's table is already
            ' complete.
            TableDestinatario = CellTitolo.AddTable
            '
            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            ' Shipping method label. When the key is missing, the key text itself is printed.
            If Language.ContainsKey("scammdoc_modalitaspedizione") Then TextTitolo.AddContent(Language.Item("scammdoc_modalitaspedizione")) Else TextTitolo.AddContent("scammdoc_modalitaspedizione")

            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 2
            CellEstremoSinistroTitolo.Paddings.Left = 5
            CellEstremoSinistroTitolo.Paddings.Bottom = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitore
            ' An empty ModalitaSpedizione prints a blank. Otherwise its description is looked up
            ' by code.
            If TestataFatturaProforma.ModalitaSpedizione <> "" Then TextTitolo.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFatturaProforma.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True).ToString) Else TextTitolo.AddContent(" ")
            '
            '
            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            ' Delivery method label, with the same key-as-fallback rule.
            If Language.ContainsKey("scammdoc_modalitaconsegna") Then TextTitolo.AddContent(Language.Item("scammdoc_modalitaconsegna")) Else TextTitolo.AddContent("scammdoc_modalitaconsegna")

            RowEstremoSinistroTitolo = TableDestinatario.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 2
            CellEstremoSinistroTitolo.Paddings.Left = 5
            CellEstremoSinistroTitolo.Paddings.Bottom = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitore
            ' An empty ModalitaConsegna prints a blank.
            If TestataFatturaProforma.ModalitaConsegna <> "" Then TextTitolo.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFatturaProforma.ModalitaConsegna, "CODICE", "DESCRIZIONE", True).ToString) Else TextTitolo.AddContent(" ")


            ' Estremo destro: destinazione
            CellTitolo = RowTitolo.AddCell
            ' Right cell of the second row, the destination. It has top, bottom and right borders,
            ' which close the box.
            CellTitolo.Width = New Siberix.Report.RelativeWidth(40)
            CellTitolo.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitolo.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitolo.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Three rows: the destination label, the holder's name in bold, then the full address
            ' text.
            Dim TableSpedizione As Siberix.Report.Table.ITable = CellTitolo.AddTable
            '
            RowEstremoSinistroTitolo = TableSpedizione.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            If Language.ContainsKey("scammdoc_indirizzodestinazione") Then TextTitolo.AddContent(Language.Item("scammdoc_indirizzodestinazione")) Else TextTitolo.AddContent("scammdoc_indirizzodestinazione")

            RowEstremoSinistroTitolo = TableSpedizione.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 5
            CellEstremoSinistroTitolo.Paddings.Left = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitoreGrassetto
            ' The original holder's name, in bold. The address text below begins with the same
            ' name, so it appears twice in this column.
            TextTitolo.AddContent(Cliente.RagioneSociale)
            ' Riempimento dell'indirizzo
            RowEstremoSinistroTitolo = TableSpedizione.AddRow
            CellEstremoSinistroTitolo = RowEstremoSinistroTitolo.AddCell
            CellEstremoSinistroTitolo.Width = New Siberix.Report.RelativeWidth(100)
            CellEstremoSinistroTitolo.Paddings.Top = 2
            CellEstremoSinistroTitolo.Paddings.Left = 5
            CellEstremoSinistroTitolo.Paddings.Bottom = 5
            TextTitolo = CellEstremoSinistroTitolo.AddText
            TextTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitolo.Alignment.Vertical = Siberix.Report.Alignment.Bottom
            TextTitolo.Style = StileContenitore
            ' A non-empty IndirizzoAlternativo replaces the original holder's own address as the
            ' destination.
            If TestataFatturaProforma.IndirizzoAlternativo <> "" Then

                ' Ho un indirizzo specifico...
                Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, TestataFatturaProforma.IndirizzoAlternativo)
                Dim IndirizzoDestinatario As String = ""
                ' The destination text starts with the company name, while the addressee block
                ' above starts with a blank line.
                IndirizzoDestinatario &= Cliente.RagioneSociale
                IndirizzoDestinatario &= Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
                IndirizzoDestinatario &= Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                IndirizzoDestinatario &= Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE") & ""
                TextTitolo.AddContent(IndirizzoDestinatario)
            Else
                ' Without an alternative address, the destination is the first address loaded for
                ' the original holder.
                Dim Indirizzo As PWKernel.FunzioniElementi.AnagraficaIndirizzo = CType(If(Cliente.Indirizzi.Count > 0, Cliente.Indirizzi(0), Nothing), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                ' Same layout as the alternative branch: name, street line, postal line, then
                ' country description.
                Dim IndirizzoDestinatario As String = ""
                IndirizzoDestinatario &= Cliente.RagioneSociale
                IndirizzoDestinatario &= Environment.NewLine & Indirizzo.Via & ", " & Indirizzo.Civico
                IndirizzoDestinatario &= Environment.NewLine & Indirizzo.CAP & " " & Indirizzo.Localita & " " & Indirizzo.Provincia
                IndirizzoDestinatario &= Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", Indirizzo.Nazione, "CODICE", "DESCRIZIONE") & ""
                TextTitolo.AddContent(IndirizzoDestinatario)
            End If

        Catch Ex As Exception
            ' Logging here also covers a lookup failure in either destination branch. Rows already
            ' added stay in the header.
            Utility.LogRecord(Ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a row to the nested table that holds the line table, fills it through three helpers,
    ''' then closes the grid with one bordered empty row. ListaImponibili comes back filled for
    ''' PDF_Body_Footer.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ListaImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' A failure is logged here. The totals still run afterwards with whatever ListaImponibili
        ' holds by then.
        Try
            ' Righe del documento
            Dim RowRigheFattura As Siberix.Report.Table.IRow = TablePrincipale.AddRow
            Dim CellRigheFattura As Siberix.Report.Table.ICell = RowRigheFattura.AddCell
            ' The header, data rows, divider and closing row all attach to this table.
            Dim TableRigheFattura As Siberix.Report.Table.ITable = CellRigheFattura.AddTable
            ' Vertical spacing of 3 separates the rows of the line table.
            TableRigheFattura.Spacings.Vertical = 3
            ' The top border draws the rule above the blue column header.
            TableRigheFattura.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            ' Grafica
            PDF_Body_RigheDoc_Header(TableRigheFattura)
            ' Dati
            PDF_Body_RigheDoc_Dati(DBData, TableRigheFattura, TestataFatturaProforma, ListaImponibili, Intestatario)
            ' Attaches the page-break divider to the same table as the lines, so it appears where
            ' those lines continue.
            PDF_Body_RigheDOc_Divider(TableRigheFattura)

            '***** Fine righe

            Dim Row As Siberix.Report.Table.IRow = TableRigheFattura.AddRow
            ' The closing row has seven cells with the widths 50, 5, 10, 10, 10, 10, 5. Their
            ' bottom borders draw the line under the last data row.
            Dim Cell As Siberix.Report.Table.ICell = Row.AddCell
            Cell.Width = New Siberix.Report.RelativeWidth(50)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The first cell holds only a group containing a stretcher. The other six cells are
            ' empty and carry only borders.
            Dim Group As Siberix.Report.IGroup = Cell.AddGroup
            Dim Stretcher As Siberix.Report.IStretcher = Group.AddStretcher
            CellRigheFattura = Row.AddCell
            CellRigheFattura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Width = New Siberix.Report.RelativeWidth(5)
            CellRigheFattura = Row.AddCell
            CellRigheFattura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Width = New Siberix.Report.RelativeWidth(10)
            CellRigheFattura = Row.AddCell
            CellRigheFattura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Width = New Siberix.Report.RelativeWidth(10)
            CellRigheFattura = Row.AddCell
            CellRigheFattura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Width = New Siberix.Report.RelativeWidth(10)
            CellRigheFattura = Row.AddCell
            CellRigheFattura.Width = New Siberix.Report.RelativeWidth(10)
            CellRigheFattura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura = Row.AddCell
            CellRigheFattura.Width = New Siberix.Report.RelativeWidth(5)
            CellRigheFattura.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellRigheFattura.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
        Catch Ex As Exception
            ' A throw in the closing row is logged. The lines already added stay in place.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Column header of the line table. The widths 50, 5, 10, 10, 10, 10, 5 add up to 100. Every
    ''' row added to this table uses the same split so the vertical borders line up.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        ' Builds the single header row of the line table with a blue fill and black borders. A
        ' failure is logged and the table simply has no column titles.
        Try
            ' Stili utilizzati nelle righe
            Dim StileIntestazione As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' The fill colour is RGB 128, 191, 231, used for all seven header cells.
            Dim ColoreIntestazione As New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(128, 191, 231))
            '

            ' Intestazione - Articolo
            Dim Header As Siberix.Report.Table.IHeader = TablePrincipale.Header
            ' The column header repeats on each page the line table reaches.
            Header.Repeat = True
            ' One header cell wraps a nested table with zero spacing, so the seven title cells
            ' touch and their borders join.
            Dim CellHeader As Siberix.Report.Table.ICell = Header.AddCell
            Dim TableHeader As Siberix.Report.Table.ITable = CellHeader.AddTable
            TableHeader.Spacings.All = 0
            Dim RowIntestazione As Siberix.Report.Table.IRow = TableHeader.AddRow
            Dim CellIntestazione As Siberix.Report.Table.ICell = RowIntestazione.AddCell
            CellIntestazione.Background.Brush = ColoreIntestazione
            CellIntestazione.Width = New Siberix.Report.RelativeWidth(50)
            ' Only this first cell has a left border. Every other cell adds just a right border,
            ' so the vertical lines are not drawn twice.
            CellIntestazione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Paddings.Vertical = 3
            CellIntestazione.Paddings.Horizontal = 3
            CellIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TextIntestazione As Siberix.Report.Text.IText = CellIntestazione.AddText
            TextIntestazione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextIntestazione.Style = StileIntestazione
            ' Falls back to the literal "articolo".
            If Language.ContainsKey("scammdoc_articolo") Then TextIntestazione.AddContent(Language.Item("scammdoc_articolo")) Else TextIntestazione.AddContent("articolo")

            ' Unità di misura
            CellIntestazione = RowIntestazione.AddCell
            CellIntestazione.Background.Brush = ColoreIntestazione
            CellIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Width = New Siberix.Report.RelativeWidth(5)
            CellIntestazione.Paddings.Vertical = 3
            CellIntestazione.Paddings.Horizontal = 3
            CellIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextIntestazione = CellIntestazione.AddText
            TextIntestazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextIntestazione.Style = StileIntestazione
            ' Fixed text, not read from Language.
            TextIntestazione.AddContent("um")


            ' Qtà
            CellIntestazione = RowIntestazione.AddCell
            CellIntestazione.Background.Brush = ColoreIntestazione
            CellIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Width = New Siberix.Report.RelativeWidth(10)
            CellIntestazione.Paddings.Vertical = 3
            CellIntestazione.Paddings.Horizontal = 3
            CellIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextIntestazione = CellIntestazione.AddText
            TextIntestazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextIntestazione.Style = StileIntestazione
            ' Falls back to the literal "quantità".
            If Language.ContainsKey("scammdoc_quantita") Then TextIntestazione.AddContent(Language.Item("scammdoc_quantita")) Else TextIntestazione.AddContent("quantità")

            ' Prezzo
            CellIntestazione = RowIntestazione.AddCell
            CellIntestazione.Background.Brush = ColoreIntestazione
            CellIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Width = New Siberix.Report.RelativeWidth(10)
            CellIntestazione.Paddings.Vertical = 3
            CellIntestazione.Paddings.Horizontal = 3
            CellIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextIntestazione = CellIntestazione.AddText
            TextIntestazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextIntestazione.Style = StileIntestazione
            ' Falls back to the literal "prezzo".
            If Language.ContainsKey("scammdoc_prezzo") Then TextIntestazione.AddContent(Language.Item("scammdoc_prezzo")) Else TextIntestazione.AddContent("prezzo")

            ' Sconti
            CellIntestazione = RowIntestazione.AddCell
            CellIntestazione.Background.Brush = ColoreIntestazione
            CellIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Width = New Siberix.Report.RelativeWidth(10)
            CellIntestazione.Paddings.Vertical = 3
            CellIntestazione.Paddings.Horizontal = 3
            CellIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextIntestazione = CellIntestazione.AddText
            TextIntestazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextIntestazione.Style = StileIntestazione
            ' Falls back to the literal "sconti".
            If Language.ContainsKey("scammdoc_sconti") Then TextIntestazione.AddContent(Language.Item("scammdoc_sconti")) Else TextIntestazione.AddContent("sconti")

            ' Importo netto
            CellIntestazione = RowIntestazione.AddCell
            CellIntestazione.Background.Brush = ColoreIntestazione
            CellIntestazione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Width = New Siberix.Report.RelativeWidth(10)
            CellIntestazione.Paddings.Vertical = 3
            CellIntestazione.Paddings.Horizontal = 3
            CellIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextIntestazione = CellIntestazione.AddText
            TextIntestazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextIntestazione.Style = StileIntestazione
            ' Falls back to the literal "importo netto".
            If Language.ContainsKey("scammdoc_importonetto") Then TextIntestazione.AddContent(Language.Item("scammdoc_importonetto")) Else TextIntestazione.AddContent("importo netto")

            ' Codice iva
            CellIntestazione = RowIntestazione.AddCell
            CellIntestazione.Background.Brush = ColoreIntestazione
            CellIntestazione.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellIntestazione.Width = New Siberix.Report.RelativeWidth(5)
            CellIntestazione.Paddings.Vertical = 3
            CellIntestazione.Paddings.Horizontal = 3
            CellIntestazione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextIntestazione = CellIntestazione.AddText
            TextIntestazione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextIntestazione.Style = StileIntestazione
            ' Falls back to the literal "iva".
            If Language.ContainsKey("scammdoc_iva") Then TextIntestazione.AddContent(Language.Item("scammdoc_iva")) Else TextIntestazione.AddContent("iva")
            '
            Header.Repeat = True
        Catch Ex As Exception
            ' Logging here leaves the line table without its column header. The data rows are
            ' still added by the caller.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the reference row that opens a group of lines sharing the same reference and date.
    ''' The six other cells carry only borders, so the columns continue through the row.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_Riferimenti(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        ' A failure is logged and no reference row appears. The caller still prints the line that
        ' follows.
        Try
            ' Regular plus Italic, then Bold set below, gives bold italic Arial 8 for the whole
            ' reference row.
            Dim StileAggiuntiva As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Regular + Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            ' Attribuisco anche il grassetto allo stile corsivo
            StileAggiuntiva.Font.Bold = True
            ' Costruzione della riga dati che contiene il riferimento

            Dim RighePrincipale As Siberix.Report.Table.IRow

            ' DESCRIZIONE RIFERIMENTO
            RighePrincipale = Table.AddRow
            ' Top padding 8 against bottom 3 adds space above each reference row, separating one
            ' group of lines from the previous one.
            Dim CellDescrizione As Siberix.Report.Table.ICell = RighePrincipale.AddCell
            CellDescrizione.Width = New Siberix.Report.RelativeWidth(50)
            CellDescrizione.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescrizione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescrizione.Paddings.Top = 8
            CellDescrizione.Paddings.Bottom = 3
            CellDescrizione.Paddings.Horizontal = 3
            CellDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TextCellDescrizione As Siberix.Report.Text.IText = CellDescrizione.AddText
            TextCellDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextCellDescrizione.Style = StileAggiuntiva
            Dim DescrizioneRiferimento As String = ""
            ' A Nothing or blank reference still adds the row, with empty text. The date is
            ' appended only together with a reference.
            If Not (RigaFattura.Riferimenti Is Nothing OrElse RigaFattura.Riferimenti.Trim = "") Then
                ' The reference text passes through Utility.ValidateString before it is printed.
                DescrizioneRiferimento &= Utility.ValidateString(RigaFattura.Riferimenti, TelnoVan.TelnoVan.MatchType.UnoOalfanumerico)
                ' The space added here plus the leading space of " del " leaves two spaces before
                ' "del". A reference "ABC" with no valid date prints "ABC " with a trailing space.
                DescrizioneRiferimento &= " "
                If Utility.IsDate(RigaFattura.DataRiferimenti) Then
                    ' DataRiferimenti must be yyyyMMdd and is added only when IsDate accepts it.
                    DescrizioneRiferimento &= " del " & Date.ParseExact(RigaFattura.DataRiferimenti, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If
            ' The text is added even when it is empty, so the row still takes up its padding.
            TextCellDescrizione.AddContent(DescrizioneRiferimento)

            '
            CellDescrizione = RighePrincipale.AddCell
            CellDescrizione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescrizione.Width = New Siberix.Report.RelativeWidth(5)
            CellDescrizione.Paddings.Vertical = 3
            CellDescrizione.Paddings.Horizontal = 3
            CellDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextCellDescrizione = CellDescrizione.AddText
            TextCellDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextCellDescrizione.Style = StileAggiuntiva

            ' A single space keeps this cell's text non-empty. The four cells after it add "".
            TextCellDescrizione.AddContent(" ")
            '
            CellDescrizione = RighePrincipale.AddCell
            CellDescrizione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescrizione.Width = New Siberix.Report.RelativeWidth(10)
            CellDescrizione.Paddings.Vertical = 3
            CellDescrizione.Paddings.Horizontal = 3
            CellDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextCellDescrizione = CellDescrizione.AddText
            TextCellDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCellDescrizione.Style = StileAggiuntiva

            TextCellDescrizione.AddContent("")
            '
            CellDescrizione = RighePrincipale.AddCell
            CellDescrizione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescrizione.Width = New Siberix.Report.RelativeWidth(10)
            CellDescrizione.Paddings.Vertical = 3
            CellDescrizione.Paddings.Horizontal = 3
            CellDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextCellDescrizione = CellDescrizione.AddText
            TextCellDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCellDescrizione.Style = StileAggiuntiva

            TextCellDescrizione.AddContent("")
            ' Prezzo agg
            CellDescrizione = RighePrincipale.AddCell
            CellDescrizione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescrizione.Width = New Siberix.Report.RelativeWidth(10)
            CellDescrizione.Paddings.Vertical = 3
            CellDescrizione.Paddings.Horizontal = 3
            CellDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextCellDescrizione = CellDescrizione.AddText
            TextCellDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCellDescrizione.Style = StileAggiuntiva

            TextCellDescrizione.AddContent("")

            ' Importo
            CellDescrizione = RighePrincipale.AddCell
            CellDescrizione.Width = New Siberix.Report.RelativeWidth(10)
            CellDescrizione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescrizione.Paddings.Vertical = 3
            CellDescrizione.Paddings.Horizontal = 3
            CellDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextCellDescrizione = CellDescrizione.AddText
            TextCellDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCellDescrizione.Style = StileAggiuntiva

            TextCellDescrizione.AddContent("")

            ' Iva
            CellDescrizione = RighePrincipale.AddCell
            CellDescrizione.Width = New Siberix.Report.RelativeWidth(5)
            CellDescrizione.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellDescrizione.Paddings.Vertical = 3
            CellDescrizione.Paddings.Horizontal = 3
            CellDescrizione.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TextCellDescrizione = CellDescrizione.AddText
            TextCellDescrizione.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCellDescrizione.Style = StileAggiuntiva

            TextCellDescrizione.AddContent("")
            '

        Catch Ex As Exception
            ' Logging here covers a failing ValidateString or date parse.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Prints, in this order: the header notes, then each line with its reference row and line
    ''' notes, then the tail notes, then the exemption row. Taxables are accumulated into
    ''' ElencoImponibili along the way.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal TestataFatturaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Created outside the Try, so a failing constructor is not caught here. It is caught by
        ' PDF_Body instead, which skips the totals too.
        Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Login)
        Try
            ' StileDati is plain Arial 8 for notes and line values. StileTotaleRighe is bold Arial
            ' 8, used only for the exemption note.
            Dim StileDati As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileTotaleRighe As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Regular + Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim TextCell As Siberix.Report.Text.IText

            ' Engine: Devo ciclare come nella query originale per prelevare e visualizzare i dati.
            ' Note di testata
            Dim ElencoNoteTestata As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFatturaProforma.Chiave, _
                                                                                                       PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.COMPLETA, PWKernel.FunzioniCommenti.NoteDaRecuperare.SOLOUNIVOCHE)
            ' Shared by the header-note and tail-note loops. Each iteration reassigns it.
            Dim NotaCorrente As PWKernel.FunzioniCommenti.Nota
            ' In teoria le note vengono mostrate sulla prima riga, che si suppone debba esistere,
            ' perciò non predispongo accorgimenti per stampare le note con una tabella fissa.
            For Each Nota As Object In ElencoNoteTestata
                ' An element of any other type throws InvalidCastException. The method's Catch
                ' then drops all lines, tail notes and the exemption row.
                NotaCorrente = CType(Nota, PWKernel.FunzioniCommenti.Nota)
                ' A header note needs POSIZIONE equal to "TESTATA" (case-sensitive, after Trim)
                ' and FATTURA equal to "true" in any case. Adding "" turns a missing value into an
                ' empty string, so such notes are skipped instead of failing.
                If (NotaCorrente.CampiCodice("POSIZIONE") & "").trim = "TESTATA" AndAlso (NotaCorrente.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    ' Nelle note di testata non si mostra la descrizione del prodotto
                    Row = Table.AddRow
                    ' Header-note row. The note cell has a left border but no right one, so the
                    ' line between the article and UM columns is not drawn on this row.
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextCell.Style = StileDati

                    ' Plain AddContent, so markup in the note text prints as written.
                    TextCell.AddContent(NotaCorrente.Nota)

                    ' Unità di misura
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    ' Quantita
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    ' Prezzo
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    ' Sconti
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    ' Importo
                    Cell = Row.AddCell()
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    ' Iva
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                End If
            Next
            ' Lista delle righe

            Dim ReferenceRiferimento As String = ""
            ' Starting from "" and 0 means a first line with an empty reference and
            ' DataRiferimenti 0 opens with no reference row. Any other first line gets one.
            Dim ReferenceData As Integer = 0

            ' The reference grouping below only compares each line with the one just before it. If
            ' the returned order puts lines of one reference apart, that reference prints once per
            ' run. For references A, A, B, A, four lines give three reference rows.
            Dim ElencoRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFatturaProforma.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NONE)
            Dim RigaFattura As PWKernel.FunzioniFattureProforma.RigaFatturaProforma
            For Each Riga As Object In ElencoRighe
                ' Riga è una istanza del tipo riga
                RigaFattura = CType(Riga, PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
                ' Codici comuni a tutte le tipoligie di riga.

                ' Per imporre la nota di riferimento prima di ogni riga
                ' Se il riferimento corrente è identico a quello precedente non lo visualizzo
                If RigaFattura.Riferimenti <> ReferenceRiferimento OrElse RigaFattura.DataRiferimenti <> ReferenceData Then
                    ' Stampa il riferimento
                    PDF_Body_RigheDoc_Dati_Riferimenti(Table, RigaFattura)
                End If
                ' Updated for every line, Nota lines included, so a Nota line with a new reference
                ' still starts a new group.
                ReferenceRiferimento = RigaFattura.Riferimenti
                ' DataRiferimenti is kept in an Integer, so the comparison above is numeric on the
                ' yyyyMMdd value.
                ReferenceData = RigaFattura.DataRiferimenti
                '

                If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then
                    ' Nota lines skip this whole data row. Their content appears only through the
                    ' notes printed by PDF_Body_RigheDoc_Dati_RigaDettagliata.
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    ' Product code 23 plus customer code 27 makes the 50 of the article column.
                    Cell.Width = New Siberix.Report.RelativeWidth(23)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextCell.Style = StileDati
                    '
                    TextCell.AddContent(RigaFattura.Prodotto)

                    ' The customer's own product code goes here, to the right of the internal
                    ' code, when one exists.
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(27)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    TextCell = Cell.AddText
                    TextCell.Style = StileDati
                    '
                    ' Carico il codice del cliente
                    Dim AnaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, RigaFattura.Prodotto, RigaFattura.CodiceIntestatario, RigaFattura.DataFattura)
                    ' A Chiave above zero means a reference record was found for this product,
                    ' holder code and invoice date. Otherwise the cell stays empty.
                    If AnaProdotto.Chiave > 0 Then

                        Dim VostroCodiceProdotto As String = ""
                        If Language.ContainsKey("Scammdoc_vostrocodice") Then
                            VostroCodiceProdotto = Language.Item("Scammdoc_vostrocodice")
                        Else
                            VostroCodiceProdotto = "vs. codice: "
                        End If

                        ' The label is followed by ": " and the customer's code.
                        VostroCodiceProdotto &= ": " & AnaProdotto.CodiceReferenzaProdotto & ""
                        ' Added into the text created for the 27-wide cell, so the customer code
                        ' wraps inside that cell.
                        TextCell.AddContent(VostroCodiceProdotto)

                    Else
                        ' An empty string keeps the cell's structure when no customer code exists.
                        TextCell.AddContent("")
                    End If

                    ' UM
                    Cell = Row.AddCell
                    ' The unit cell is created for every non-note line so the grid keeps its seven
                    ' columns, even when no text is added.
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    ' The unit of measure prints only on Merce lines. Other types leave the cell
                    ' empty.
                    If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Merce Then
                        TextCell = Cell.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
                        TextCell.Style = StileDati
                        TextCell.AddContent(RigaFattura.UnitaMisura)
                    End If

                    ' Qta
                    Cell = Row.AddCell
                    ' Quantity cell, right-aligned like the other numeric columns.
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then
                        TextCell = Cell.AddText
                        TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                        TextCell.Style = StileDati
                        ' N0 prints no decimals, so a fractional quantity appears rounded. Under
                        ' .NET Framework formatting, 2.5 prints as 3.
                        TextCell.AddContent(RigaFattura.Quantita.ToString("N0"))
                    End If

                    ' Prezzo
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TextCell.Style = StileDati
                    ' The unit price is shown with five decimals, while amounts use two.
                    TextCell.AddContent(RigaFattura.Prezzo.ToString("N5"))


                    'Sconto in cascata
                    Cell = Row.AddCell
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TextCell.Style = StileDati
                    ' Non-zero discounts are joined with commas, each with two decimals in the
                    ' current culture. Example: 10 and 5 give "10.00%,5.00%". If Sconto1 is zero
                    ' but Sconto2 is not, the text starts with it, as in "5.00%".
                    Dim Sconto As String = ""
                    ' Each discount is added only when it is non-zero. Three zero discounts leave
                    ' the cell empty.
                    If RigaFattura.Sconto1 <> 0 Then
                        Sconto &= RigaFattura.Sconto1.ToString("N") & "%"
                    End If
                    If RigaFattura.Sconto2 <> 0 Then
                        Sconto &= If(Sconto = "", "", ",") & RigaFattura.Sconto2.ToString("N") & "%"
                    End If
                    If RigaFattura.Sconto3 <> 0 Then
                        Sconto &= If(Sconto = "", "", ",") & RigaFattura.Sconto3.ToString("N") & "%"
                    End If
                    TextCell.AddContent(Sconto)

                    ' Importo
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    TextCell.Style = StileDati

                    ' Nota lines never reach this point, so in practice only the two branches
                    ' inside this If are used.
                    If RigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Variazione OrElse _
                            RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VariazioneSconto Then
                            ' Variazione and VariazioneSconto lines show the discounted value as
                            ' it is, with no multiplication by the quantity.
                            TextCell.AddContent(Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2).ToString("N"))
                        Else
                            ' Other line types show the discounted unit price times the quantity,
                            ' rounded to 2 places with Math.Round's default halves-to-even rule.
                            ' Example: 0.5625 × 2 = 1.125, printed 1.12 and not 1.13.
                            TextCell.AddContent(Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita, 2).ToString("N"))
                        End If
                    Else
                        TextCell.AddContent(Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2).ToString("N"))
                    End If

                    ' Iva
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Paddings.Top = 5
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    TextCell.Style = StileDati
                    ' The VAT code prints as stored. It is also the key used to group taxables
                    ' below.
                    TextCell.AddContent(RigaFattura.CodiceIva)

                    ' Aggiungo al contenitore un elemento dell'imponibile se non è stato ancora inserito, altrimenti sommo.
                    If ElencoImponibili.ContainsKey(RigaFattura.CodiceIva) Then
                        ' Item returns Object, and the assignment turns it back into Decimal at
                        ' run time.
                        Dim CurrentImponibile As Decimal = ElencoImponibili.Item(RigaFattura.CodiceIva)
                        ' In the taxable total only Merce and Servizio lines are multiplied by the
                        ' quantity. Any other type adds its discounted value once. This test is
                        ' written apart from the one used for the printed amount above, so
                        ' changing one does not change the other.
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Merce OrElse _
                                 RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio Then
                            ' Each line is rounded before it is added, not the sum. Two Merce
                            ' lines with a discounted total of 0.125 each add 0.12 + 0.12 = 0.24,
                            ' not 0.25, because Math.Round here rounds halves to even.
                            CurrentImponibile += Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita, 2)
                        Else
                            ' Non-Merce, non-Servizio lines add their discounted value once. For
                            ' example, a Variazione line worth 10.00 adds 10.00 whatever its
                            ' quantity.
                            CurrentImponibile += Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2)
                        End If
                        ' The value is boxed in the Hashtable, so the new Decimal must be written
                        ' back. Adding to CurrentImponibile alone does not change the stored
                        ' entry.
                        ElencoImponibili.Item(RigaFattura.CodiceIva) = CurrentImponibile
                    Else
                        ' First line seen for this VAT code. The Hashtable's default equality
                        ' decides when two codes match, so a code spelled differently forms its
                        ' own summary row.
                        Dim ImportoRiga As Decimal = 0
                        If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Merce OrElse _
                                 RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio Then
                            ' The same rule as the accumulation branch: Merce and Servizio are
                            ' multiplied by Quantita, other types are not.
                            ImportoRiga = Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave) * RigaFattura.Quantita, 2)
                        Else
                            ImportoRiga = Math.Round(FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, RigaFattura.Chiave), 2)
                        End If
                        ' Add is safe here only because ContainsKey was false just above. A second
                        ' Add with the same key would throw.
                        ElencoImponibili.Add(RigaFattura.CodiceIva, ImportoRiga)
                    End If
                    '

                End If

                ' Runs for every line, Nota lines included, so line notes always follow their
                ' line.
                PDF_Body_RigheDoc_Dati_RigaDettagliata(Table, RigaFattura)
            Next
            ' Note di coda
            Dim Primo As Boolean = True
            ' Reuses the note list fetched before the lines, so header and tail notes come from
            ' one query.
            For Each Nota As Object In ElencoNoteTestata
                NotaCorrente = CType(Nota, PWKernel.FunzioniCommenti.Nota)
                ' Same test as the header notes, with POSIZIONE "FONDO". The list is the one
                ' fetched before the lines.
                If (NotaCorrente.CampiCodice("POSIZIONE") & "").trim = "FONDO" AndAlso (NotaCorrente.CampiCodice("FATTURA") & "").ToString.Trim.ToLower = "true" Then
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New Siberix.Report.RelativeWidth(50)
                    Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    ' Only the first tail note gets a top padding of 50. It sets the tail notes
                    ' apart from the last line, and Primo stops the extra space from repeating.
                    If Primo Then
                        Cell.Paddings.Top = 50
                        Cell.Paddings.Bottom = 3
                        Primo = False
                    Else
                        Cell.Paddings.Vertical = 3
                    End If

                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                    TextCell = Cell.AddText
                    TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextCell.Style = StileDati

                    ' Tail notes are plain text, like the header notes.
                    TextCell.AddContent(NotaCorrente.Nota)

                    ' Unità di misura
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(5)

                    ' Quantita
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    ' Prezzo
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    ' Sconti
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    Cell.Width = New Siberix.Report.RelativeWidth(10)

                    ' Importo
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(10)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                    ' Iva
                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New Siberix.Report.RelativeWidth(5)
                    Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                End If
            Next

            Dim DichiarazioneIVA As PWKernel.FunzioniElementi.DichiarazioneEsenzione
            ' A positive EsenzioneIVA is the key of a linked exemption declaration. Its note
            ' prints as a bold row after the tail notes when the declaration's Codice is above
            ' zero. The -1 branch adds nothing.
            If TestataFatturaProforma.EsenzioneIVA > 0 Then
                ' Dichiarazione di esenzione collegata
                DichiarazioneIVA = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBData, TestataFatturaProforma.EsenzioneIVA)
            ElseIf TestataFatturaProforma.EsenzioneIVA = -1 Then
                ' Esenzione senza collegamento
            End If
            ' The exemption row is printed when the declaration's Codice is above zero. Its note
            ' uses bold StileTotaleRighe.
            If DichiarazioneIVA.Codice > 0 Then
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextCell.Style = StileTotaleRighe
                ' DichiarazioneIVA.Nota fills the 50-wide first cell. The remaining six cells
                ' carry only borders.
                TextCell.AddContent(DichiarazioneIVA.Nota)

                ' Unità di misura
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                ' Quantita
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                ' Prezzo
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                ' Sconti
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                ' Importo
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(10)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

                ' Iva
                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Width = New Siberix.Report.RelativeWidth(5)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            End If
            '*** Fine loop
            '***

        Catch Ex As Exception
            ' A throw anywhere here is logged. The rows added before it stay, and ElencoImponibili
            ' keeps whatever it held at that point.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints one row per line note whose RIPORTASUFATTURA field says true. It is called for every
    ''' line right after that line's data row.
    ''' </summary>
    Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef Table As Siberix.Report.Table.ITable, ByVal RigaFatturaProforma As PWKernel.FunzioniFattureProforma.RigaFatturaProforma)
        Try
            ' Italic Arial 7 makes line notes smaller than the line data, which uses Arial 8.
            Dim StileDati As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7, Siberix.Graphics.FontStyle.Italic), Siberix.Graphics.Brushes.Black)
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim TextCell As Siberix.Report.Text.IText

            ' Lettura delle note
            For Each Nota As Object In RigaFatturaProforma.ListaNote
                ' A note of another type throws InvalidCastException and is logged. The notes
                ' already printed for this line stay.
                Dim NotaCorrente As PWKernel.FunzioniCommenti.Nota = CType(Nota, PWKernel.FunzioniCommenti.Nota)

                ' Solo le note da riportare in fattura
                If (NotaCorrente.CampiCodice("RIPORTASUFATTURA") & "").Trim <> "true" Then
                    ' The test is case-sensitive on the trimmed text: only "true" passes, and
                    ' "True" or "TRUE" skip the note. The FATTURA test for header notes lowercases
                    ' the text first.
                    Continue For
                End If

                ' Each kept note gets its own row, so several notes for one line stack in the
                ' order ListaNote holds them.
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New Siberix.Report.RelativeWidth(50)
                Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                ' Right padding 3 matches the other rows. Only the left padding differs.
                Cell.Paddings.Right = 3
                ' A left padding of 8 instead of 3 indents line notes under their line.
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                TextCell = Cell.AddText
                TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextCell.Style = StileDati
                ' Line notes go through AddRichContent, so markup in the note text is interpreted.
                ' Header and tail notes are added as plain text.
                TextCell.AddRichContent(NotaCorrente.Nota)

                ' Unità di misura
                Cell = Row.AddCell
                ' The six remaining cells are empty and bordered, so the column grid continues
                ' through note rows.
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)

                ' Quantita
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                ' Prezzo
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                ' Sconti
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                ' Importo
                Cell = Row.AddCell()
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(10)

                ' Iva
                Cell = Row.AddCell
                Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                Cell.Width = New Siberix.Report.RelativeWidth(5)
            Next

        Catch Ex As Exception
            ' A failure here loses this line's notes only. The next line is still printed.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the divider of the line table: a "continua" banner followed by the same boxes as the
    ''' totals footer, with blanks in place of values. Shown at a page break, it keeps the bottom of
    ''' each page matching the last page's layout.
    ''' </summary>
    Private Sub PDF_Body_RigheDOc_Divider(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            ' Stili utilizzati nelle righe
            Dim StileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' StileDiDati is plain Arial 8 for the banner and the blank cells. StileSostituzioni,
            ' bold Arial 12, holds the places of the large totals.
            Dim StileDiDati As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim StileSostituzioni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            '

            Dim Divider As Siberix.Report.Table.IDivider = TablePrincipale.Divider
            Divider.Inner = True
            ' One divider cell wraps a nested table with zero spacing and padding. Its rows mirror
            ' those PDF_Body_Footer appends.
            Dim CellDivider As Siberix.Report.Table.ICell = Divider.AddCell()
            Dim TableDivider As Siberix.Report.Table.ITable = CellDivider.AddTable
            TableDivider.Spacings.All = 0
            TableDivider.Paddings.All = 0
            Dim RowDivider As Siberix.Report.Table.IRow = TableDivider.AddRow
            ' The banner cell has only a top border, which draws the rule closing the lines above
            ' it.
            Dim CellTotale As Siberix.Report.Table.ICell = RowDivider.AddCell
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TextTotale As Siberix.Report.Text.IText = CellTotale.AddText
            TextTotale.Style = StileDiDati
            TextTotale.Alignment = Siberix.Report.TextAlignment.Center
            ' Fixed Italian text, printed whatever language was chosen.
            TextTotale.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            RowDivider = TableDivider.AddRow
            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' The first of four 12-wide heading cells. It carries the left border for the row.
            CellTotale.Width = New Siberix.Report.RelativeWidth(12)
            CellTotale.Paddings.Vertical = 3
            CellTotale.Paddings.Horizontal = 3
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextTotale = CellTotale.AddText
            TextTotale.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTotale.Style = StileTitolo
            ' Falls back to the key, like every label in the totals boxes.
            If Language.ContainsKey("scammdoc_importo") Then TextTotale.AddContent(Language.Item("scammdoc_importo")) Else TextTotale.AddContent("scammdoc_importo")

            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Width = New Siberix.Report.RelativeWidth(12)
            CellTotale.Paddings.Vertical = 3
            CellTotale.Paddings.Horizontal = 3
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextTotale = CellTotale.AddText
            TextTotale.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_sconto") Then TextTotale.AddContent(Language.Item("scammdoc_sconto")) Else TextTotale.AddContent("scammdoc_sconto")
            '
            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Width = New Siberix.Report.RelativeWidth(12)
            CellTotale.Paddings.Vertical = 3
            CellTotale.Paddings.Horizontal = 3
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextTotale = CellTotale.AddText
            TextTotale.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_spesevarie") Then TextTotale.AddContent(Language.Item("scammdoc_spesevarie")) Else TextTotale.AddContent("scammdoc_spesevarie")
            '
            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Width = New Siberix.Report.RelativeWidth(12)
            CellTotale.Paddings.Vertical = 3
            CellTotale.Paddings.Horizontal = 3
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextTotale = CellTotale.AddText
            TextTotale.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_speseincasso") Then TextTotale.AddContent(Language.Item("scammdoc_speseincasso")) Else TextTotale.AddContent("scammdoc_speseincasso")

            '
            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Widths are 12 × 4 + 52 = 100, the same as the totals row in PDF_Body_Footer.
            CellTotale.Width = New Siberix.Report.RelativeWidth(52)
            CellTotale.Paddings.Vertical = 0
            CellTotale.Paddings.Horizontal = 0
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' The VAT-summary headings split 40, 20 and 40, the same as the summary rows in
            ' PDF_Body_Footer.
            Dim TableTotale As Siberix.Report.Table.ITable = CellTotale.AddTable
            Dim RowTotale As Siberix.Report.Table.IRow = TableTotale.AddRow
            Dim CellTitoloTotale As Siberix.Report.Table.ICell = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            Dim TextTitoloTotale As Siberix.Report.Text.IText = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_imponibile") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_imponibile")) Else TextTitoloTotale.AddContent("scammdoc_imponibile")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_aliquota") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_aliquota")) Else TextTitoloTotale.AddContent("scammdoc_aliquota")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_imposta") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_imposta")) Else TextTitoloTotale.AddContent("scammdoc_imposta")

            ' The second row holds blank values under the headings. A single space keeps each
            ' cell's height.
            RowDivider = TableDivider.AddRow

            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Width = New Siberix.Report.RelativeWidth(12)
            CellTotale.Paddings.Vertical = 3
            CellTotale.Paddings.Horizontal = 3
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextTotale = CellTotale.AddText
            TextTotale.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTotale.Style = StileDiDati
            ' The text is a space, not empty, so the row keeps a text line's height.
            TextTotale.AddContent(" ")

            '
            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Width = New Siberix.Report.RelativeWidth(12)
            CellTotale.Paddings.Vertical = 3
            CellTotale.Paddings.Horizontal = 3
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextTotale = CellTotale.AddText
            TextTotale.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTotale.Style = StileDiDati
            TextTotale.AddContent(" ")
            '
            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Width = New Siberix.Report.RelativeWidth(12)
            CellTotale.Paddings.Vertical = 3
            CellTotale.Paddings.Horizontal = 3
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextTotale = CellTotale.AddText
            TextTotale.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTotale.Style = StileDiDati
            TextTotale.AddContent(" ")
            '
            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)

            CellTotale.Width = New Siberix.Report.RelativeWidth(12)
            CellTotale.Paddings.Vertical = 3
            CellTotale.Paddings.Horizontal = 3
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextTotale = CellTotale.AddText
            TextTotale.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextTotale.Style = StileDiDati
            TextTotale.AddContent(" ")
            '
            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Width = New Siberix.Report.RelativeWidth(52)
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' Nested table for the blank VAT-summary rows that follow.
            TableTotale = CellTotale.AddTable

            ' These two blank rows match the two-row minimum that PDF_Body_Footer gives the VAT
            ' summary, so the boxes have the same height on a continued page and on the last page.
            For i As Integer = 0 To 1
                RowTotale = TableTotale.AddRow
                CellTitoloTotale = RowTotale.AddCell
                CellTitoloTotale.Paddings.Vertical = 3
                CellTitoloTotale.Paddings.Horizontal = 3
                CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
                TextTitoloTotale = CellTitoloTotale.AddText
                TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextTitoloTotale.Style = StileDiDati
                TextTitoloTotale.AddContent(" ")

                CellTitoloTotale = RowTotale.AddCell
                CellTitoloTotale.Paddings.Vertical = 3
                CellTitoloTotale.Paddings.Horizontal = 3
                CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
                TextTitoloTotale = CellTitoloTotale.AddText
                TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextTitoloTotale.Style = StileDiDati
                TextTitoloTotale.AddContent(" ")

                CellTitoloTotale = RowTotale.AddCell
                CellTitoloTotale.Paddings.Vertical = 3
                CellTitoloTotale.Paddings.Horizontal = 3
                CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
                TextTitoloTotale = CellTitoloTotale.AddText
                TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextTitoloTotale.Style = StileDiDati
                TextTitoloTotale.AddContent(" ")
            Next

            ' The third row holds the payment box and the totals box, with the same borders as the
            ' last page.
            RowDivider = TableDivider.AddRow

            CellTotale = RowDivider.AddCell
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Payment box 48 plus totals box 52 makes 100, as in PDF_Body_Footer.
            CellTotale.Width = New Siberix.Report.RelativeWidth(48)
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableTotale = CellTotale.AddTable

            ' The labels match the footer. The payment value is filled on the last page but stays
            ' blank here.
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_pagamento") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_pagamento")) Else TextTitoloTotale.AddContent("scammdoc_pagamento")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_vostrabanca") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_vostrabanca")) Else TextTitoloTotale.AddContent("scammdoc_vostrabanca")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            ' scammdoc_iban appears twice, once under each bank label, as in the footer.
            If Language.ContainsKey("scammdoc_iban") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_iban")) Else TextTitoloTotale.AddContent("scammdoc_iban")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            '
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_nostrabanca") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_nostrabanca")) Else TextTitoloTotale.AddContent("scammdoc_nostrabanca")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            '
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_iban") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_iban")) Else TextTitoloTotale.AddContent("scammdoc_iban")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            '
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(100)
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            ' The instalments heading spans the full width of the payment box.
            If Language.ContainsKey("scammdoc_scadenze") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_scadenze")) Else TextTitoloTotale.AddContent("scammdoc_scadenze")

            '
            RowTotale = TableTotale.AddRow
            ' These two rows stand in for the dates row and the amounts row of the instalments,
            ' each with one 20-wide blank cell.
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            '
            CellTotale = RowDivider.AddCell
            ' Totals box of 52. Its top and bottom borders line up with the payment box.
            CellTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTotale.Width = New Siberix.Report.RelativeWidth(52)
            CellTotale.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableTotale = CellTotale.AddTable
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            ' Top padding 10 on the heading and bottom padding 10 on the value row frame each
            ' figure, as on the last page.
            CellTitoloTotale.Paddings.Top = 10
            CellTitoloTotale.Paddings.Bottom = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(50)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_totaleimponibile") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_totaleimponibile")) Else TextTitoloTotale.AddContent("scammdoc_totaleimponibile")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 10
            CellTitoloTotale.Paddings.Bottom = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(50)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_totaleimposta") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_totaleimposta")) Else TextTitoloTotale.AddContent("scammdoc_totaleimposta")

            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 3
            CellTitoloTotale.Paddings.Bottom = 10
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(50)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            ' The value cells print a space in bold 12 point. This reserves the height the real
            ' totals take on the last page.
            TextTitoloTotale.Style = StileSostituzioni
            TextTitoloTotale.AddContent(" ")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 3
            CellTitoloTotale.Paddings.Bottom = 10
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(50)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileSostituzioni
            TextTitoloTotale.AddContent(" ")

            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 10
            CellTitoloTotale.Paddings.Bottom = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(100)
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileTitolo
            ' The total-due heading spans the full width of the totals box, with a rule above it.
            If Language.ContainsKey("scammdoc_totaleapagare") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_totaleapagare")) Else TextTitoloTotale.AddContent("scammdoc_totaleapagare")

            '
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 3
            CellTitoloTotale.Paddings.Bottom = 10
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(100)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileSostituzioni
            TextTitoloTotale.AddContent(" ")


        Catch Ex As Exception
            ' A failure here leaves the divider partly built. The lines themselves are not
            ' affected.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the totals after the last line: a row of amount headings, a row with the total and
    ''' the VAT summary, and a row with payment, banks, instalments and the totals box.
    ''' </summary>
    Private Sub PDF_Body_Footer(ByRef Table As Siberix.Report.Table.ITable, ByRef DBData As OdbcConnection, ByVal TestataFatturaVenditaProforma As PWKernel.FunzioniFattureProforma.TestataFatturaProforma, ByVal ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        ' Descrizione della tabella:
        ' Prima parte: Divider
        '   Totale imponibile | Totale imposta
        '       Imponibile   |  aliquota | imposta
        '
        Dim StileTitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
        ' The styles are created outside the Try. A failure here would reach PDF_Body's Catch, not
        ' this one.
        Dim StileSostituzioni As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
        Dim StileDiDati As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
        Dim StileNote As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)
        ' A failure anywhere below, including a bad instalment date, is logged. The rows not yet
        ' added, such as the totals box, are missing from the last page.
        Try
            Dim Row As Siberix.Report.Table.IRow
            Dim Cell As Siberix.Report.Table.ICell
            Dim TextCell As Siberix.Report.Text.IText

            ' Totale
            Row = Table.AddRow
            ' First totals row: four 12-wide headings plus a 52-wide cell that holds the
            ' VAT-summary headings.
            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            ' Widths 12, 12, 12, 12 and 52 must match the divider built in
            ' PDF_Body_RigheDOc_Divider.
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StileTitolo
            ' Same labels and fallbacks as the divider, so the divider and the footer read the
            ' same.
            If Language.ContainsKey("scammdoc_importo") Then TextCell.AddContent(Language.Item("scammdoc_importo")) Else TextCell.AddContent("scammdoc_importo")

            '
            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StileTitolo
            If Language.ContainsKey("scammdoc_sconto") Then TextCell.AddContent(Language.Item("scammdoc_sconto")) Else TextCell.AddContent("scammdoc_sconto")


            '
            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StileTitolo
            If Language.ContainsKey("scammdoc_spesevarie") Then TextCell.AddContent(Language.Item("scammdoc_spesevarie")) Else TextCell.AddContent("scammdoc_spesevarie")

            '
            '
            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StileTitolo
            If Language.ContainsKey("scammdoc_speseincasso") Then TextCell.AddContent(Language.Item("scammdoc_speseincasso")) Else TextCell.AddContent("scammdoc_speseincasso")

            'spc
            Cell = Row.AddCell
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(52)
            Cell.Paddings.Vertical = 0
            Cell.Paddings.Horizontal = 0
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' Nested table for the summary headings, split 40, 20 and 40.
            Dim TableTotale As Siberix.Report.Table.ITable = Cell.AddTable

            Dim RowTotale As Siberix.Report.Table.IRow = TableTotale.AddRow
            Dim CellTitoloTotale As Siberix.Report.Table.ICell = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            Dim TextTitoloTotale As Siberix.Report.Text.IText = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_imponibile") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_imponibile")) Else TextTitoloTotale.AddContent("scammdoc_imponibile")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_aliquota") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_aliquota")) Else TextTitoloTotale.AddContent("scammdoc_aliquota")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_imposta") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_imposta")) Else TextTitoloTotale.AddContent("scammdoc_imposta")

            '
            ' Prima sezione: imponibili
            Row = Table.AddRow
            '
            Cell = Row.AddCell
            ' Second row. The amount cell carries the left border for this row.
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' Decimal.Parse throws FormatException on text it cannot read in the current culture.
            ' That lands in this method's Catch, and everything after this cell is missing.
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StileDiDati
            ' The amount column shows the header Totale, the same value as the total-taxable box
            ' below.
            TextCell.AddContent(Decimal.Parse(TestataFatturaVenditaProforma.Totale).ToString("N2"))
            '
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StileDiDati
            ' The discount and expense cells are left blank here.
            TextCell.AddContent(" ")
            '
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StileDiDati
            TextCell.AddContent(" ")
            '
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(12)
            Cell.Paddings.Vertical = 3
            Cell.Paddings.Horizontal = 3
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TextCell = Cell.AddText
            TextCell.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextCell.Style = StileDiDati
            TextCell.AddContent(" ")
            '
            '
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(52)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' Summary rows are added to this nested table, one per VAT code.
            TableTotale = Cell.AddTable

            ' Counts the summary rows added. The padding test after the loop reads it.
            Dim ElementoDivider As Integer = 0
            ' Collects the rounded tax of each code. The total-tax box, the instalment calculation
            ' and the total due all read it, so it must be complete before they run.
            Dim TotaleIva As Decimal = 0
            ' An empty Hashtable adds no rows and leaves ElementoDivider at 0. The box then shows
            ' only its headings, and no padding row is added.
            If Not ElencoImponibili Is Nothing Then
                ' Enumerating a Hashtable yields DictionaryEntry items, with the VAT code as key
                ' and the summed taxable as value. The order is not the order in which codes first
                ' appeared on the lines, so summary rows can print in any order.
                For Each ElementoImponibile As Object In ElencoImponibili
                    ' ElementoImponibile is typed Object, so value and key are read late-bound
                    ' from the DictionaryEntry at run time.
                    Dim ImportoImponibile As Decimal = ElementoImponibile.value
                    ' The rate is the ALIQUOTA column of an_assogiva for this VAT code.
                    Dim AliquotaImponibile As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", ElementoImponibile.key, "CODICE", "ALIQUOTA")
                    ' Tax for each VAT code is the taxable divided by 100, times the rate, rounded
                    ' to 2 places with halves away from zero. Example: 123.45 at 22 gives 27.159,
                    ' printed 27.16, and 0.25 at 10 gives 0.025, printed 0.03. Line amounts use
                    ' Math.Round with no mode, which rounds halves to even, so the two roundings
                    ' differ on exact halves.
                    Dim Imposta As Decimal = Math.Round((ImportoImponibile / 100) * AliquotaImponibile, 2, MidpointRounding.AwayFromZero)
                    ' Each code's rounded tax is added, so TotaleIva is a sum of rounded figures
                    ' and not the rounded sum.
                    TotaleIva += Imposta
                    '
                    RowTotale = TableTotale.AddRow
                    CellTitoloTotale = RowTotale.AddCell
                    CellTitoloTotale.Paddings.Vertical = 3
                    CellTitoloTotale.Paddings.Horizontal = 3
                    CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
                    TextTitoloTotale = CellTitoloTotale.AddText
                    TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextTitoloTotale.Style = StileDiDati
                    ' The summed taxable, formatted with "N", which gives two decimals and group
                    ' separators in the current culture.
                    TextTitoloTotale.AddContent(ImportoImponibile.ToString("N"))

                    CellTitoloTotale = RowTotale.AddCell
                    CellTitoloTotale.Paddings.Vertical = 3
                    CellTitoloTotale.Paddings.Horizontal = 3
                    CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
                    TextTitoloTotale = CellTitoloTotale.AddText
                    TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextTitoloTotale.Style = StileDiDati
                    ' The middle column, headed by the scammdoc_aliquota label, shows the VAT code
                    ' key itself. The ALIQUOTA value read above is used only in the calculation.
                    TextTitoloTotale.AddContent(ElementoImponibile.key.ToString)

                    CellTitoloTotale = RowTotale.AddCell
                    CellTitoloTotale.Paddings.Vertical = 3
                    CellTitoloTotale.Paddings.Horizontal = 3
                    CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                    CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
                    TextTitoloTotale = CellTitoloTotale.AddText
                    TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextTitoloTotale.Style = StileDiDati
                    ' A zero tax leaves the cell empty, as for a code whose rate is 0.
                    If Imposta <> 0 Then TextTitoloTotale.AddContent(Imposta.ToString("N"))

                    ' Counted only after the row is complete, so a code whose lookup throws is not
                    ' counted.
                    ElementoDivider += 1
                Next
            End If
            ' Con un solo imponibile aggiungo una riga vuota
            If ElementoDivider = 1 Then
                ' With exactly one code, one blank row brings the box to two rows. This matches
                ' the two blank rows of the divider. With two or more codes nothing is added, and
                ' with none the box stays at its heading.
                RowTotale = TableTotale.AddRow
                CellTitoloTotale = RowTotale.AddCell
                CellTitoloTotale.Paddings.Vertical = 3
                CellTitoloTotale.Paddings.Horizontal = 3
                CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
                TextTitoloTotale = CellTitoloTotale.AddText
                TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextTitoloTotale.Style = StileDiDati
                TextTitoloTotale.AddContent(" ")

                CellTitoloTotale = RowTotale.AddCell
                CellTitoloTotale.Paddings.Vertical = 3
                CellTitoloTotale.Paddings.Horizontal = 3
                CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
                TextTitoloTotale = CellTitoloTotale.AddText
                TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextTitoloTotale.Style = StileDiDati
                TextTitoloTotale.AddContent(" ")

                CellTitoloTotale = RowTotale.AddCell
                CellTitoloTotale.Paddings.Vertical = 3
                CellTitoloTotale.Paddings.Horizontal = 3
                CellTitoloTotale.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
                CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
                TextTitoloTotale = CellTitoloTotale.AddText
                TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextTitoloTotale.Style = StileDiDati
                TextTitoloTotale.AddContent(" ")
            End If
            ' Campo vuoto

            Row = Table.AddRow

            ' Third row: payment box of 48 with all four borders. The 52-wide totals box is
            ' appended to the same row further down.
            Cell = Row.AddCell
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Left = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(48)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            ' The nested table holds the payment, bank, IBAN and instalment rows, in that order.
            TableTotale = Cell.AddTable

            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_pagamento") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_pagamento")) Else TextTitoloTotale.AddContent("scammdoc_pagamento")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            ' A Nothing or whitespace payment method prints a blank. Otherwise its description is
            ' looked up by code.
            If (TestataFatturaVenditaProforma.ModalitaPagamento Is Nothing OrElse TestataFatturaVenditaProforma.ModalitaPagamento.Trim = "") Then
                TextTitoloTotale.AddContent(" ")
            Else
                ' The description is looked up in an_modpag by CODICE. Appending "" turns a
                ' Nothing result into an empty string.
                TextTitoloTotale.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFatturaVenditaProforma.ModalitaPagamento, "CODICE", "DESCRIZIONE", True) & "")
            End If

            'DES TABELLA
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_vostrabanca") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_vostrabanca")) Else TextTitoloTotale.AddContent("scammdoc_vostrabanca")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            ' The bank values are blank. Only the labels are filled in this box.
            TextTitoloTotale.AddContent(" ")

            'DES TABELLA
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_iban") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_iban")) Else TextTitoloTotale.AddContent("scammdoc_iban")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            '
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_nostrabanca") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_nostrabanca")) Else TextTitoloTotale.AddContent("scammdoc_nostrabanca")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")


            '
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(40)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_iban") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_iban")) Else TextTitoloTotale.AddContent("scammdoc_iban")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(60)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileDiDati
            TextTitoloTotale.AddContent(" ")

            '
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Vertical = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(100)
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_scadenze") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_scadenze")) Else TextTitoloTotale.AddContent("scammdoc_scadenze")

            '
            Dim GestioneScadenze As New PWKernel.FunzioniModalitaPagamento(Login)
            ' Instalments saved with the invoice are used when present. Otherwise they are
            ' calculated from the payment method.
            Dim ListaScadenze As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFatturaVenditaProforma.Chiave)
            ' A Nothing list or an empty one both fall to the calculated branch.
            If Not ListaScadenze Is Nothing AndAlso ListaScadenze.Count > 0 Then
                ' Ho dati salvati: una riga con le date e una con gli importi (rata + iva)
                RowTotale = TableTotale.AddRow
                ' One row carries the dates and the next the amounts. Cell i of both rows belongs
                ' to instalment i. Each cell is 20 wide, so five cells fill the width.
                For Each Scadenza As Object In ListaScadenze
                    ' The first pass over the list prints the dates. The second pass below prints
                    ' the amounts, so cell i of each row belongs to the same instalment.
                    Dim ScadenzaGenerica As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = CType(Scadenza, PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                    CellTitoloTotale = RowTotale.AddCell
                    CellTitoloTotale.Paddings.Vertical = 3
                    CellTitoloTotale.Paddings.Horizontal = 3
                    CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
                    TextTitoloTotale = CellTitoloTotale.AddText
                    TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextTitoloTotale.Style = StileDiDati
                    ' DataScadenza must be yyyyMMdd. ParseExact throws on anything else, and the
                    ' exception skips the rest of the footer, including the totals box.
                    TextTitoloTotale.AddContent( _
                        Date.ParseExact(ScadenzaGenerica.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Next
                ' The amounts row is built from the same list in the same order as the dates row.
                RowTotale = TableTotale.AddRow
                For Each Scadenza As Object In ListaScadenze
                    Dim ScadenzaGenerica As PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma = CType(Scadenza, PWKernel.FunzioniFattureProforma.ScadenzaFatturaProforma)
                    CellTitoloTotale = RowTotale.AddCell
                    CellTitoloTotale.Paddings.Vertical = 3
                    CellTitoloTotale.Paddings.Horizontal = 3
                    CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
                    TextTitoloTotale = CellTitoloTotale.AddText
                    TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextTitoloTotale.Style = StileDiDati
                    ' Each amount is the stored instalment, its taxable part plus its VAT part. Example:
                    ' 500.00 + 110.00 is stored and printed as 610.00.
                    TextTitoloTotale.AddContent(ScadenzaGenerica.Importo.ToString("N"))
                Next
            Else
                ' Devo calcolarle

                Dim TotImponibileFattura As Decimal = TestataFatturaVenditaProforma.Totale

                ' Calcolo delle scadenze
                Dim ElencoScadenze As ArrayList = GestioneScadenze.CalcoloScadenze(DBData, _
                                                                TestataFatturaVenditaProforma.DataFattura, _
                                                                TestataFatturaVenditaProforma.ModalitaPagamento, _
                                                                TestataFatturaVenditaProforma.Totale, _
                                                                TotaleIva, _
                                                                Intestatario.AttributiFinanziari, _
                                                                0, 0)

                ' CalcoloScadenze receives the header Totale and the TotaleIva summed above. The
                ' summary loop must therefore run first, because moving this block earlier would
                ' pass zero VAT. The last two arguments are both 0.
                RowTotale = TableTotale.AddRow
                For Each Scadenza As Object In ElencoScadenze
                    ' The calculated instalments use the Scadenza type from
                    ' FunzioniModalitaPagamento, not the stored ScadenzaFatturaProforma type.
                    Dim ScadenzaGenerica As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(Scadenza, PWKernel.FunzioniModalitaPagamento.Scadenza)
                    CellTitoloTotale = RowTotale.AddCell
                    CellTitoloTotale.Paddings.Vertical = 3
                    CellTitoloTotale.Paddings.Horizontal = 3
                    CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
                    TextTitoloTotale = CellTitoloTotale.AddText
                    TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextTitoloTotale.Style = StileDiDati
                    TextTitoloTotale.AddContent( _
                        Date.ParseExact(ScadenzaGenerica.DataScadenza, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
                Next
                RowTotale = TableTotale.AddRow
                For Each Scadenza As Object In ElencoScadenze
                    Dim ScadenzaGenerica As PWKernel.FunzioniModalitaPagamento.Scadenza = CType(Scadenza, PWKernel.FunzioniModalitaPagamento.Scadenza)
                    CellTitoloTotale = RowTotale.AddCell
                    CellTitoloTotale.Paddings.Vertical = 3
                    CellTitoloTotale.Paddings.Horizontal = 3
                    CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(20)
                    TextTitoloTotale = CellTitoloTotale.AddText
                    TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    TextTitoloTotale.Style = StileDiDati
                    ' Each amount is the instalment plus its VAT share. For example, ValoreRata
                    ' 500.00 and ValoreIva 110.00 print as 610.00.
                    TextTitoloTotale.AddContent((ScadenzaGenerica.ValoreRata + ScadenzaGenerica.ValoreIva).ToString("N"))
                Next
            End If
            '
            Cell = Row.AddCell
            ' Appended to the third row after the payment cell. Widths 48 + 52 fill the row.
            Cell.Borders.Right = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Borders.Bottom = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell.Width = New Siberix.Report.RelativeWidth(52)
            Cell.Alignment.Vertical = Siberix.Report.Alignment.Top
            TableTotale = Cell.AddTable
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            ' Top padding 10 on the heading row and bottom padding 10 on the value row frame the
            ' two figures.
            CellTitoloTotale.Paddings.Top = 10
            CellTitoloTotale.Paddings.Bottom = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(50)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_totaleimponibile") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_totaleimponibile")) Else TextTitoloTotale.AddContent("scammdoc_totaleimponibile")

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 10
            CellTitoloTotale.Paddings.Bottom = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(50)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_totaleimposta") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_totaleimposta")) Else TextTitoloTotale.AddContent("scammdoc_totaleimposta")

            '
            RowTotale = TableTotale.AddRow
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 3
            CellTitoloTotale.Paddings.Bottom = 10
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(50)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileSostituzioni
            ' The total taxable printed here is the header Totale, not the sum of the
            ' ElencoImponibili entries, so this figure and the summary rows come from different
            ' sources.
            TextTitoloTotale.AddContent(Decimal.Parse(TestataFatturaVenditaProforma.Totale).ToString("N2"))

            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 3
            CellTitoloTotale.Paddings.Bottom = 10
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(50)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileSostituzioni
            ' TotaleIva is the sum of the per-code taxes, each rounded first. Example: 0.05 at 10
            ' (0.005 → 0.01) plus 0.05 at 4 (0.002 → 0.00) gives 0.01.
            TextTitoloTotale.AddContent(Decimal.Parse(TotaleIva).ToString("N2"))

            '
            RowTotale = TableTotale.AddRow
            ' The total-due heading spans both columns, with a rule above it.
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 10
            CellTitoloTotale.Paddings.Bottom = 3
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(100)
            CellTitoloTotale.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileTitolo
            If Language.ContainsKey("scammdoc_totaleapagare") Then TextTitoloTotale.AddContent(Language.Item("scammdoc_totaleapagare")) Else TextTitoloTotale.AddContent("scammdoc_totaleapagare")

            '
            RowTotale = TableTotale.AddRow
            ' The value row uses StileSostituzioni, bold Arial 12, like the two figures above.
            CellTitoloTotale = RowTotale.AddCell
            CellTitoloTotale.Paddings.Top = 3
            CellTitoloTotale.Paddings.Bottom = 10
            CellTitoloTotale.Paddings.Horizontal = 3
            CellTitoloTotale.Width = New Siberix.Report.RelativeWidth(100)
            TextTitoloTotale = CellTitoloTotale.AddText
            TextTitoloTotale.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextTitoloTotale.Style = StileSostituzioni
            ' The total due is the header Totale plus the VAT computed in this method from the
            ' summary. No stored grand total is read. Example: Totale 1000.00 with one code at 22
            ' gives TotaleIva 220.00, printed as Valuta followed by 1,220.00, with separators from
            ' the current culture.
            TextTitoloTotale.AddContent(TestataFatturaVenditaProforma.Valuta & " " & Decimal.Parse(TestataFatturaVenditaProforma.Totale + TotaleIva).ToString("N2"))

        Catch Ex As Exception
            ' Logging here ends the footer. Rows already appended stay in the published PDF.
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

#End Region
End Class
