' Builds the repeating page headers and footers that reports in this partial Report class attach
' to a Siberix ISection. Each function creates its own text styles, places images and text at
' fixed coordinates and returns the header or footer it added. Several variants read letterhead
' data through FunzioniPegasoWeb.RecuperaIntestazioneAzienda on the given ODBC connection for
' Login.Azienda, and throw when its Codice is blank. Images come from the folder returned by
' Utility.CreatePath and are simply left out when the file is absent. Every function catches any
' exception, logs it with Login.Utente and returns Nothing, so callers must test the result.
Imports System.Data.Odbc
Imports TelnoVan
Imports Siberix.Report
Imports Siberix.Report.Section
Imports Siberix.Report.Table
Imports Siberix.Report.Text

Partial Public Class Report


#Region "modelli proposti da Torravex"
    ''' <summary>
    ''' Adds a repeating footer to Section, then places the sales-conditions text in a section
    ''' container named "ContainerFooter" instead of on the Footer object, and returns that footer.
    ''' The text sits in one bordered cell of a table nested inside another table.
    ''' </summary>
    Public Function Torravex_Footer_V(ByRef Section As ISection) As Section.IFooter
        Try

            Dim Funzioni As New FunzioniElementi(Login)

            ' 5-point Arial is the only style used here and keeps the long text block small.
            Dim Normal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)

            'inizializzo footer
            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True

            'contenitore del footer
            Dim Continer As IContainer = Section.AddContainer("ContainerFooter")
            ' The outer table gets 20-point side spacing and 1-point top spacing, and its single
            ' full-width cell holds the inner table that carries the text.
            Dim table_riga As ITable = Continer.AddTable()
            table_riga.Spacings.Top = 1
            table_riga.Spacings.Left = 20
            table_riga.Spacings.Right = 20

            Dim Row_1 As IRow = table_riga.AddRow()
            Dim Cell_descr As ICell = Row_1.AddCell() 'imposto size = 100% per evitare andare a capo nel testo
            Cell_descr.Width = New RelativeWidth(100)
            Cell_descr.Paddings.Vertical = 5
            Cell_descr.Alignment.Vertical = Alignment.Middle
            Dim Table_desc As ITable = Cell_descr.AddTable()

            Dim Row_3 As IRow = Table_desc.AddRow()
            Dim Cell_3 As ICell = Row_3.AddCell() 'imposto size = 100% per evitare andare a capo nel testo
            ' Only the inner cell has a border on all four sides, so the frame hugs the text
            ' rather than the outer spacing.
            Cell_3.Borders.All = New Siberix.Report.Border(Siberix.Graphics.Pens.Black)
            Cell_3.Width = New RelativeWidth(100)
            Cell_3.Paddings.Vertical = 5
            Cell_3.Paddings.Horizontal = 3
            Cell_3.Alignment.Vertical = Alignment.Middle
            Dim Text_3 As IText = Cell_3.AddText
            Text_3.Style = Normal
            Text_3.Alignment = TextAlignment.Left
            ' The single Environment.NewLine splits the text into two paragraphs; everything else
            ' wraps inside the cell width.
            Text_3.AddContent("Ai sensi della legge 883 del 26/11/1973 si dichiara che non vengono indicate le composizioni degli articoli esposti in fattura, in quanto tutta la merce da noi commercializzata è singolamente etichettata." & System.Environment.NewLine & "CONDIZIONI DI VENDITA: La merce viaggia a rischio del committente anche se venuta franca di porto. -In caso di ritardo o mancata consegna il compratore ha solo diritto di annullare il residuo ordine senza alcuna altra domanda. I termini di consegna.ammettono la tolleranza di 15 giorni e verrà ritenuto accettato l'invio con qualunque ritardo quando nessuna lettera raccomandata abbia denunciato l'annullamento. -L'importo è assunto salvo ogni conseguenza da fatti che possono turbare la regolaritàdella produzione come ad esempio: scioperi, penuria di materie prime, ecc. in questi casi i termini di consegna e la relativa tolleranza s'inttendono prorogati. -Il venditore si riserva la facoltà di applicare ai prezzi quelle eventuali variazioni che dovesseroverificarsi nel corso della fornitura per aumento di materia prima manodopera e contributi. -Il ritardo nei pagamenti dà facoltà alla detta venditrice di stornare l'ordine e produce la perdita dello sconto. -Inoltre autorizza la stessa ad addebitare interessi dimora ad un tasso pari al prime-rate maggiorato del 5%. -Eventuali contestazioni inerenti la qualità della merce od eventuali vizi, verranno accettate solo se sollevate entro il termine di 8 giorni dal ritiro o consegna della merce stessa. In caso di contestaziones'intende eletto in qualunque caso il Foro di Milano.")

            Return Footer

        Catch er As Exception
            ' Any failure, including one from AddFooter or AddContainer, is logged under the
            ' current user and turned into Nothing.
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "modelli GALDANEX"
    ''' <summary>
    ''' Builds a 60-point repeating header in columns: the logo and optional certificate badge at
    ''' the left, Titolo1 and Sottotitolo1 at x 150, Titolo2 and Sottotitolo2 at x 350, company name
    ''' and contacts at x 610, and registration data at x 750. Titolo1, Titolo2 and Sottotitolo1 are
    ''' trimmed without a null check, so passing Nothing raises an exception that also ends in
    ''' Nothing. DBsys comes first here, while GALDANEX_Header_V takes Section first.
    ''' </summary>
    Public Function GALDANEX_Header_O(ByRef DBsys As OdbcConnection, ByRef Section As ISection, _
                                    ByVal Titolo1 As String, ByVal Titolo2 As String, _
                                    ByVal Sottotitolo1 As String, Optional ByVal Sottotitolo2 As String = "", _
                                    Optional ByVal StampaCertificato As Boolean = False) As Section.IHeader

        Try

            ' Titolo1 uses 13-point bold; Sottotitolo1, Titolo2 and Sottotitolo2 use 8-point; the
            ' company name uses 8-point bold; contact and registration lines use 5-point.
            Dim NormalBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Small As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 5), Siberix.Graphics.Brushes.Black)
            Dim TitoloStyle As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 13, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Sottotitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 9, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim Normal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            Dim PathLogo As String

            'inizializzo header
            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            'Logo azienda 
            Dim FunzioniWeb As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            ' The lookup runs before any image or text is placed, so a missing company record
            ' stops the layout, although Section.AddHeader has already run.
            IntestazioneAzienda = FunzioniWeb.RecuperaIntestazioneAzienda(DBsys, Login.Azienda)
            ' If() turns a Nothing Codice into "", so the blank check covers both cases. The
            ' exception message carries the company code for the log.
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)
            ' The file name is joined by plain concatenation, so the image is found only if the
            ' CreatePath result already ends with a path separator. A missing file just leaves the
            ' logo out.
            PathLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PicGenerici, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(PathLogo) Then
                Dim Image As New Siberix.Graphics.Image(PathLogo)
                Dim ImageOK As IImage = Header.AddImage(Image, 10, 10)
                ' The 51 by 35 logo at (10,10) ends at x 61, left of the badge at x 82 and the
                ' titles at x 150.
                ImageOK.Height = New FixedHeight(35)
                ImageOK.Width = New FixedWidth(51)
            End If

            ' The badge prints only on request here. GALDANEX_Header_V always adds it when the
            ' file exists.
            If StampaCertificato Then
                'logo certificato
                PathLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PicGenerici, "GENERIC", "", "", 0, "") & "HTPcertificato.png"
                If IO.File.Exists(PathLogo) Then
                    Dim StImgCert As New Siberix.Graphics.Image(PathLogo)
                    ' The badge spans x 82 to 122 and y 10 to 43, inside the 60-point header and
                    ' clear of the title column.
                    Dim imgCertificato As IImage = Header.AddImage(StImgCert, 82, 10)
                    imgCertificato.Width = New FixedWidth(40)
                    imgCertificato.Height = New FixedHeight(33)
                End If
            End If

            ' Text starts as Nothing because any title block may be skipped. Each AddText returns
            ' a new text object, so reassigning Text leaves earlier blocks in place.
            Dim Text As IText = Nothing
            'titolo 1
            If Not (Titolo1.Trim = "") Then
                Text = Header.AddText(150, 10)
                Text.Style = TitoloStyle
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo1)
            End If

            'sottotitolo 1
            If Not (Sottotitolo1.Trim = "") Then
                ' y 28 puts the subtitle 18 points below Titolo1 at y 10, which clears the
                ' 13-point bold title.
                Text = Header.AddText(150, 28)
                Text.Style = Normal
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Sottotitolo1)
            End If

            'titolo 2
            If Not (Titolo2.Trim = "") Then
                Text = Header.AddText(350, 10)
                Text.Style = Normal
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo2)
            End If


            'sottotitolo 2
            If Not (Sottotitolo2.Trim = "") Then
                ' Sottotitolo2 sits 13 points under Titolo2 (y 23 against 10), closer than
                ' Sottotitolo1 is to Titolo1, matching the smaller 8-point style of Titolo2.
                Text = Header.AddText(350, 23)
                Text.Style = Normal
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Sottotitolo2)
            End If

            ' titolo azienda e indirizzi
            Text = Header.AddText(610, 10)
            Text.Style = NormalBold
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(IntestazioneAzienda.RagioneSociale)

            Text = Header.AddText(610, 22)
            Text.Style = Small
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The seven contact values share one text object joined by Environment.NewLine, so
            ' they stack downward from y 22 with Recapito1 on top and Mail3 on the seventh line.
            Text.AddContent(IntestazioneAzienda.Recapito1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Recapito2)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Telefono1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Telefono2)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail2)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail3)

            Text = Header.AddText(750, 28)
            Text.Style = Small
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.CapSociale)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Cciaa)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.RegistroImp)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Rea)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.PartitaIva)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail4)

            Return Header

        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Builds a 60-point repeating header with no title parameters: the logo and certificate badge
    ''' at the left, company name and contacts at x 245, and registration data at x 470. Both images
    ''' are optional and independent of each other. The company lookup runs after them, so a blank
    ''' Codice still ends in Nothing after the image files were read.
    ''' </summary>
    Public Function GALDANEX_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection) As Section.IHeader
        Try

            Dim NormalBold As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' The contact style here is 7 points, against 5 in GALDANEX_Header_O, so the same
            ' seven lines take more height.
            Dim Small As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            Dim PathLogo As String

            'inizializzo header
            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            'Logo azienda GALDANEX (solo scritta)
            PathLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PicGenerici, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            If IO.File.Exists(PathLogo) Then
                Dim StImg As New Siberix.Graphics.Image(PathLogo)
                Dim imgLast As IImage = Header.AddImage(StImg, 10, 10)
                ' The 110 by 73 logo from (10,10) ends at x 120 and y 83, before the badge at x
                ' 132.
                imgLast.Width = New FixedWidth(110)
                imgLast.Height = New FixedHeight(73)
            End If

            'logo certificato
            PathLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PicGenerici, "GENERIC", "", "", 0, "") & "HTPcertificato.png"
            ' Unlike GALDANEX_Header_O, this variant has no flag, so only the file's existence
            ' decides whether the badge appears.
            If IO.File.Exists(PathLogo) Then
                Dim StImgCert As New Siberix.Graphics.Image(PathLogo)
                ' The badge spans x 132 to 183 and y 20 to 63, leaving a gap before the text
                ' column at x 245.
                Dim imgCertificato As IImage = Header.AddImage(StImgCert, 132, 20)
                imgCertificato.Width = New FixedWidth(51)
                imgCertificato.Height = New FixedHeight(43)
            End If

            Dim FunzioniWeb As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            IntestazioneAzienda = FunzioniWeb.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' This is the same blank-Codice guard as in GALDANEX_Header_O. Only RagioneSociale and
            ' the contact and registration fields below are read from the record.
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            ' The company name is at y 12 and the contacts start at y 22, 10 points lower, to
            ' clear the 8-point bold line.
            Dim Text As IText = Header.AddText(245, 12)
            Text.Style = NormalBold
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(IntestazioneAzienda.RagioneSociale)

            Text = Header.AddText(245, 22)
            Text.Style = Small
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(IntestazioneAzienda.Recapito1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Recapito2)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Telefono1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Telefono2)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail1)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail2)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail3)

            Text = Header.AddText(470, 30)
            Text.Style = Small
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' Unlike GALDANEX_Header_O, the first value has no leading NewLine, so the data
            ' starts right at y 30.
            Text.AddContent(IntestazioneAzienda.CapSociale)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Cciaa)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.RegistroImp)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Rea)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.PartitaIva)
            Text.AddContent(System.Environment.NewLine & IntestazioneAzienda.Mail4)

            Return Header

        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a repeating footer whose visible text goes into a section container named
    ''' "ContainerFooter". Three one-cell rows of a nested table carry the line-type legend, the
    ''' anomaly legend and a closing line with the company name, Titolo and print date and time.
    ''' Italian page numbering is then set on Section. The company name needs a non-blank Codice
    ''' from RecuperaIntestazioneAzienda; otherwise the function throws and returns Nothing.
    ''' </summary>
    Public Function Footer_O_MRP(ByRef DBSys As OdbcConnection, ByRef Section As ISection, ByVal Titolo As String) As Section.IFooter
        Try
            'inizializzo footer
            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True

            'caratteri procedura
            Dim Normal As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            ' Small (6-point) is used for both legends; Normal (8-point) is used for the closing
            ' line and the page numbers.
            Dim Small As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6), Siberix.Graphics.Brushes.Black)

            Dim FunzioniWeb As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda
            IntestazioneAzienda = FunzioniWeb.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            ' The lookup happens before the container is built, so a failure leaves the section
            ' with the added footer but none of the legend rows.
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            'contenitore del footer
            Dim Container As IContainer = Section.AddContainer("ContainerFooter")
            Dim table_riga As ITable = Container.AddTable()
            table_riga.Spacings.Top = 1
            table_riga.Spacings.Left = 20
            table_riga.Spacings.Right = 20

            Dim Row As IRow = table_riga.AddRow()
            Dim RowCell As ICell = Row.AddCell() 'imposto size = 100% per evitare andare a capo nel testo
            RowCell.Width = New RelativeWidth(100)
            RowCell.Paddings.Vertical = 5
            RowCell.Alignment.Vertical = Alignment.Middle
            Dim Table_Row As ITable = RowCell.AddTable()


            ' AddRow().AddCell() chains the row and cell because each row holds exactly one cell.
            ' Every row repeats the same width, padding and alignment setup.
            Dim TextRowCell As ICell = Table_Row.AddRow().AddCell() 'imposto size = 100% per evitare andare a capo nel testo
            TextRowCell.Width = New RelativeWidth(100)
            TextRowCell.Paddings.Vertical = 2
            TextRowCell.Paddings.Horizontal = 3
            TextRowCell.Alignment.Vertical = Alignment.Middle
            Dim Text As IText = TextRowCell.AddText
            Text.Style = Small
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The heading and the legend body are two separate text objects in the same cell, each
            ' styled on its own.
            Text.AddContent("LEGENDA TIPI RIGA:")

            Text = TextRowCell.AddText
            Text.Style = Small
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("[G] Giacenza  -  [GE] Giacenza extra  -  [GT] Giacenza transito -  [GC] Giacenza commessa")
            ' Each bare NewLine content call starts the next code group on its own line, giving
            ' three lines: the G codes, the F codes, and the A and P codes.
            Text.AddContent(System.Environment.NewLine)
            Text.AddContent("[FS] Fabbisogno Scorta  -  [FX] Fabbisogno Scorta Extra  -  [FV] Fabbisogno Vendita  -  [FP] Fabbisogno per Produzione Interna  -  [FT] Fabbisogno per Produzione Esterna  -  [FR] Fabbisogno per Punto di Riordino -  [FC] Fabbisogno per Commessa")
            Text.AddContent(System.Environment.NewLine)
            Text.AddContent("[AA] Approvvigionamento Acquisto  -  [AP] Approvvigionamento Produzione Interna  -  [AT] Approvvigionamento Produzione Esterna  -  [PA] Proposta Acquisto  -  [PP] Proposta Produzione Interna  -  [PT] Proposta Produzione Esterna")

            TextRowCell = Table_Row.AddRow().AddCell() 'imposto size = 100% per evitare andare a capo nel testo
            TextRowCell.Width = New RelativeWidth(100)
            TextRowCell.Paddings.Vertical = 2
            TextRowCell.Paddings.Horizontal = 3
            TextRowCell.Alignment.Vertical = Alignment.Middle
            Text = TextRowCell.AddText
            Text.Style = Small
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The second row repeats the first row's two-text pattern for the anomaly codes, with
            ' the same 2-point vertical padding.
            Text.AddContent("LEGENDA ANOMALIE:")

            Text = TextRowCell.AddText
            Text.Style = Small
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent("[A] anticipa  -  [P] posticipa  -  [AQ] aumenta quantità  -  [DQ] diminuisci quantità  -  [X] annulla ordine  -  [PP] pianifica produzione  -  [PA] pianifica acquisto")
            Text.AddContent(System.Environment.NewLine)
            Text.AddContent("[PT] pianifica conto lavoro  -  [OA] ordine acquisto in transito  -  [OP] ordine produzione pianificato  -  [OT] ordine conto lavoro in transito")


            'ragione sociale, titolo e data di stampa
            TextRowCell = Table_Row.AddRow().AddCell() 'imposto size = 100% per evitare andare a capo nel testo
            TextRowCell.Width = New RelativeWidth(100)
            ' The closing row uses 5-point vertical padding, against 2 in the legend rows.
            TextRowCell.Paddings.Vertical = 5
            TextRowCell.Paddings.Horizontal = 3
            TextRowCell.Alignment.Vertical = Alignment.Middle
            Text = TextRowCell.AddText
            Text.Style = Normal
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' The date and time are formatted once, when the footer is built, so every page shows
            ' the same print moment rather than the time each page is rendered.
            Text.AddContent(IntestazioneAzienda.RagioneSociale & "   " & Titolo & " -  Riservato e confidenziale -  Stampa del " & Date.Now.ToString("dd/MM/yyyy") & " Ora: " & Date.Now.ToString("HH:mm"))

            'visualizza num pagina
            Dim Paginazione As New Siberix.Report.Section.PageNumbering
            Paginazione.Template = "Pagina {0} di {1}"
            Paginazione.Style = Normal
            Paginazione.OffsetY = 9
            Paginazione.Continue = False
            Paginazione.SkipFirst = False
            Section.PageNumbering = Paginazione

            Return Footer
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "modelli Evtebex"
    ''' <summary>
    ''' Builds a 60-point repeating header from HEADER_O.png and up to two title lines, with no
    ''' database access. The image spans x 270 to 822 and y 10 to 83, and the titles sit at the left
    ''' from x 30. Blank titles are skipped; a Nothing title makes Trim throw, and the catch turns
    ''' that into Nothing.
    ''' </summary>
    Public Function Evtebex_Header_O(ByRef Section As ISection, ByVal Titolo As String, ByVal SottoTitolo As String) As Section.IHeader
        Try
            Dim _TitoloReport As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 14, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim _Sottotitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            'inizializzo header
            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            Dim PathLogo As String

            'Logo azienda EvteBex
            PathLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PicGenerici, "GENERIC", "", "", 0, "") & "HEADER_O.png"
            If IO.File.Exists(PathLogo) Then
                Dim StImg As New Siberix.Graphics.Image(PathLogo)
                Dim imgLast As IImage = Header.AddImage(StImg, 270, 10)
                imgLast.Width = New FixedWidth(552)
                imgLast.Height = New FixedHeight(73)
            End If

            'titolo e sottotitolo
            Dim Text As IText = Nothing
            'titolo report
            If Not (Titolo.Trim = "") Then
                ' The title is at y 30 and the subtitle at y 48, 18 points lower, to clear the
                ' 14-point bold title.
                Text = Header.AddText(30, 30)
                Text.Style = _TitoloReport
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(Titolo)
            End If

            'sottotitolo report
            If Not (SottoTitolo.Trim = "") Then
                Text = Header.AddText(30, 48)
                Text.Style = _Sottotitolo
                Text.Alignment = Siberix.Report.TextAlignment.Left
                Text.AddContent(SottoTitolo)
            End If

            Return Header
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a repeating header with HEADER.png across the top and the report title and subtitle
    ''' under it. Both texts are always added, even when blank, unlike Evtebex_Header_O. The company
    ''' record is fetched only to check that Codice is set; none of its fields is printed, so the
    ''' lookup only decides between returning the header and returning Nothing.
    ''' </summary>
    Public Function Evtebex_Header_V(ByRef Section As ISection, ByRef DBSys As OdbcConnection, ByVal TitoloReport As String, ByVal SottoTitolo As String) As Section.IHeader
        Try
            Dim _TitoloReport As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 12, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim _Sottotitolo As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10), Siberix.Graphics.Brushes.Black)

            'inizializzo header
            Dim Header As IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 60

            Dim PathLogo As String

            'Logo azienda EvteBex
            PathLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PicGenerici, "GENERIC", "", "", 0, "") & "HEADER.png"
            If IO.File.Exists(PathLogo) Then
                Dim StImg As New Siberix.Graphics.Image(PathLogo)
                ' The image spans x 20 to 612 and y 0 to 80, so the title placed at y 80 starts
                ' right at its lower edge.
                Dim imgLast As IImage = Header.AddImage(StImg, 20, 0)
                imgLast.Width = New FixedWidth(592)
                imgLast.Height = New FixedHeight(80)
            End If

            'recupero ragione sociale
            Dim FunzioniWeb As New FunzioniPegasoWeb(Login)
            Dim IntestazioneAzienda As FunzioniPegasoWeb.IntestazioneAzienda = FunzioniWeb.RecuperaIntestazioneAzienda(DBSys, Login.Azienda)
            If If(IntestazioneAzienda.Codice, "").Trim = "" Then Throw New Exception("er_recuperaIntestazioneAzienda_" & Login.Azienda)

            'titolo e sottotitolo
            Dim Text As IText = Header.AddText(20, 80)
            Text.Style = _TitoloReport
            Text.Alignment = Siberix.Report.TextAlignment.Left
            Text.AddContent(TitoloReport)
            ' The subtitle is at y 95, 15 points below the 12-point bold title.
            Text = Header.AddText(20, 95)
            Text.Style = _Sottotitolo
            Text.Alignment = Siberix.Report.TextAlignment.Left
            ' There is no blank check here, so an empty subtitle still creates a text object at y
            ' 95.
            Text.AddContent(SottoTitolo)

            Return Header
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a 75-point repeating footer with FOOTER.png, an optional Dicitura note in 6-point
    ''' Verdana, and page numbering stored both in Section and in the caller's Page variable. Page
    ''' is ByRef: when the caller passes Nothing, a new PageNumbering is created and handed back;
    ''' otherwise the caller's object is reconfigured in place.
    ''' </summary>
    Public Function Evtebex_Footer_V(ByRef DBSys As OdbcConnection, ByRef Section As ISection, ByRef Page As Siberix.Report.Section.PageNumbering, _
                                        ByVal CodLingua As String, _
                                        Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter
        Try
            'carattere testatina 
            Dim PicoHeader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 6), Siberix.Graphics.Brushes.Black)
            Dim Pico As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 8), Siberix.Graphics.Brushes.Black)

            'inizializzo footer
            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75

            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim PathLogo As String

            'logo footer
            PathLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PicGenerici, "GENERIC", "", "", 0, "") & "FOOTER.png"
            If IO.File.Exists(PathLogo) Then
                Dim StImg As New Siberix.Graphics.Image(PathLogo)
                ' The 631 by 120 image is placed with a negative y offset of -15; the note table
                ' below uses -20, so the note is drawn over the image area.
                Dim imgftr As IImage = Footer.AddImage(StImg, 10, -15)
                imgftr.Width = New FixedWidth(631)
                imgftr.Height = New FixedHeight(120)
            End If

            ' If() lets a Nothing Dicitura count as blank, and Trim makes whitespace-only text
            ' blank too, so the note table is added only when there is visible text.
            If If(Dicitura, "").Trim <> "" Then
                ' The table at (18,-20) is 570 wide and its single cell takes 80 percent of that,
                ' so the note wraps within about 456 points.
                Dim Table As ITable = Footer.AddTable(18, -20)
                Table.Width = New FixedWidth(570)
                Dim RowTable As IRow = Table.AddRow
                Dim CellTable As ICell = RowTable.AddCell

                CellTable.Width = New RelativeWidth(80)
                Dim Text As IText = CellTable.AddText()
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Top
                Text.Style = PicoHeader

                Text.AddContent(Dicitura)
            End If

            'visualizza num pagina
            If IsNothing(Page) Then Page = New Siberix.Report.Section.PageNumbering
            Dim Template As String = ""
            ' Only the exact, case-sensitive code "IT" gets Italian words. "it", "EN" or Nothing
            ' all give "Page" and "of", since VB compares a Nothing string as empty.
            If CodLingua <> "IT" Then
                Template += "Page"
            Else
                Template += "Pagina"
            End If
            Template += " {0} "
            ' An AnnoDefinitiva above 0 replaces the total-pages part. For example, "EN" with 0
            ' gives "Page {0} of {1} ", and "IT" with 7 gives "Pagina {0} /7". Negative values
            ' behave like 0.
            If AnnoDefinitiva > 0 Then
                Template += "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    Template += "of"
                Else
                    Template += "di"
                End If
                Template += " {1} "
            End If
            Page.Template = Template
            Page.Style = Pico
            Page.OffsetY = 9
            ' Continue and SkipFirst are forced to False on every call, so a reused Page object
            ' loses any other values the caller had set for them.
            Page.Continue = False
            Page.SkipFirst = False
            Section.PageNumbering = Page

            Return Footer
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' This repeats Evtebex_Footer_V line for line: logo, Dicitura table and numbering. A
    ''' change to one layout must be copied to the other to keep both footers matching.
    ''' </summary>
    Public Function Evtebex_Footer_O(ByRef DBSys As OdbcConnection, ByRef Section As ISection, ByRef Page As Siberix.Report.Section.PageNumbering, _
                                     ByVal CodLingua As String, _
                                     Optional ByVal Dicitura As String = "", Optional ByVal AnnoDefinitiva As Integer = 0) As Section.IFooter
        Try
            'carattere testatina 
            Dim PicoHeader As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 6), Siberix.Graphics.Brushes.Black)
            Dim Pico As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Verdana", 8), Siberix.Graphics.Brushes.Black)

            'inizializzo footer
            Dim Footer As IFooter = Section.AddFooter()
            Footer.Repeat = True
            Footer.Height = 75

            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim PathLogo As String

            'logo footer
            PathLogo = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PicGenerici, "GENERIC", "", "", 0, "") & "FOOTER.png"
            If IO.File.Exists(PathLogo) Then
                Dim StImg As New Siberix.Graphics.Image(PathLogo)
                Dim imgftr As IImage = Footer.AddImage(StImg, 10, -15)
                imgftr.Width = New FixedWidth(631)
                imgftr.Height = New FixedHeight(120)
            End If

            ' Trim makes whitespace-only Dicitura count as blank, so no empty note table is added.
            If If(Dicitura, "").Trim <> "" Then
                Dim Table As ITable = Footer.AddTable(18, -20)
                Table.Width = New FixedWidth(570)
                Dim RowTable As IRow = Table.AddRow
                Dim CellTable As ICell = RowTable.AddCell

                CellTable.Width = New RelativeWidth(80)
                Dim Text As IText = CellTable.AddText()
                Text.Alignment.Horizontal = Alignment.Left
                Text.Alignment.Vertical = Alignment.Top
                Text.Style = PicoHeader

                Text.AddContent(Dicitura)
            End If

            'visualizza num pagina
            If IsNothing(Page) Then Page = New Siberix.Report.Section.PageNumbering
            Dim Template As String = ""
            If CodLingua <> "IT" Then
                Template += "Page"
            Else
                Template += "Pagina"
            End If
            Template += " {0} "
            ' Same template rule as Evtebex_Footer_V: "IT" with 0 gives "Pagina {0} di {1} ",
            ' while any other code with 24 gives "Page {0} /24".
            If AnnoDefinitiva > 0 Then
                Template += "/" & AnnoDefinitiva
            Else
                If CodLingua <> "IT" Then
                    Template += "of"
                Else
                    Template += "di"
                End If
                Template += " {1} "
            End If
            Page.Template = Template
            Page.Style = Pico
            Page.OffsetY = 9
            Page.Continue = False
            Page.SkipFirst = False
            ' Section.PageNumbering is assigned only after every property is set, so a failure
            ' earlier in the function leaves the section's previous numbering untouched.
            Section.PageNumbering = Page

            Return Footer
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

End Class
