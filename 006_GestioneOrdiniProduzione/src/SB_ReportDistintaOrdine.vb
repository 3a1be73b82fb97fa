' Builds a landscape A4 PDF pick list for one production order and returns the path of the file it
' wrote. The constructor reads the login, the two option lists and the word dictionary once.
' StampaReportPDF then opens an ODBC connection, loads the order, builds the file name and passes
' the open connection to PDF. PDF adds a page header and footer that repeat on every page, then
' stacks three tables: order data, the order's component list and its packaging lines. Each list
' is filled by a header routine and a body routine, and the body routines query the database row
' by row over the same connection.
Imports PWKernel
Imports Siberix.Report
Imports Pens = Siberix.Graphics.Pens

''' <summary>
''' Keeps no report state between calls. Every StampaReportPDF call builds a new report object and
''' uses its own connection. The fields set in the constructor are only read after that, so one
''' instance can print several orders in turn.
''' </summary>
Public Class SB_ReportDistintaOrdine
    '---------------------------------------------------------------------
    'Gestione dell'oggetto dell'Utility e della struttura di login dell'utente
    '---------------------------------------------------------------------
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Created from the login in the constructor. It supplies the output and logo paths, the
    ''' code-to-description lookups, the word dictionary and error logging, so every other member
    ''' depends on it being set first.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Loaded once in the constructor for language "it". The only key read is htpdoc_sedelegale in
    ''' the page header, which has a fixed fallback label, so a dictionary without that key still
    ''' yields a complete header.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String) 'DIZIONARIO DELLE PAROLE
    '---------------------------------------------------------------------
    'Gestione dei parametri della funzione
    '---------------------------------------------------------------------
    Private ListaParametri As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Checked after ListaParametri for NUMERODECIMALI, so a non-blank entry here wins over the one
    ''' in the parameter list.
    ''' </summary>
    Private ListaFunzioni As Generic.Dictionary(Of String, String)
    '---------------------------------------------------------------------
    'Gestione delle Funzioni di Kernel
    '---------------------------------------------------------------------
    Private FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
    ''' <summary>
    ''' Each of these helpers is built in the constructor from the same login. The order, product,
    ''' packaging-group and shortage data are reached through calls qualified by these names.
    ''' </summary>
    Private FunzioniProdotti As FunzioniProdotti
    Private FunzioniLogistica As FunzioniLogistica
    Private FunzioniAnagrafiche As FunzioniAnagrafiche
    '---------------------------------------------------------------------
    'Gestione dei numeri decimali
    '---------------------------------------------------------------------
    Private NumeroDecimali As Integer 'QUESTA VARIABILE INDICA IL NUMERO DI DECIMALI CHE VERRANNO VISUALIZZATI

#Region "Apre la schermata"
    '---------------------------------------------------------------------
    'APRE LA SCHERMATA
    '---------------------------------------------------------------------
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal ListaParametriValue As Generic.Dictionary(Of String, String), ByVal ListaFunzioniValue As Generic.Dictionary(Of String, String), ByVal IndirizzoDictionary As String)
        'IMPOSTA LOGIN E UTILITY
        Me.Login = LoginValue
        ' Utility must exist before the dictionary is loaded at the end of the constructor,
        ' because that load goes through it.
        Me.Utility = New TelnoVan.TelnoVan(Me.Login)

        'IMPOSTA PARAMETRI
        Me.ListaParametri = ListaParametriValue
        ' Both lists must be non-null. The ContainsKey checks below are called on them directly,
        ' so passing Nothing makes the constructor throw.
        Me.ListaFunzioni = ListaFunzioniValue

        'GESTISCE IL NUMERO DEI DECIMALI
        '---------------------------------------------------------- 
        Me.NumeroDecimali = 0
        ' Appending an empty string turns a Nothing value into "", so Trim cannot fail on a
        ' missing value, and a blank value keeps the default 0. A non-blank value must be integer
        ' text, because Integer.Parse throws otherwise and the constructor fails with it.
        If Me.ListaParametri.ContainsKey("NUMERODECIMALI") = True AndAlso (Me.ListaParametri.Item("NUMERODECIMALI") & "").Trim <> "" Then
            'SI INTERCETTA LA PRESENZA DEL PARAMETRO NUMERO DECIMALI
            'IMPOSTA I DECIMALI DA VISUALIZZARE DOPO AVERE RECUPERATO IL VALORE DEL PARAMETRO
            Me.NumeroDecimali = Integer.Parse(Me.ListaParametri.Item("NUMERODECIMALI"))
        End If

        ' This check runs second, so it overrides the first. With NUMERODECIMALI = "2" in the
        ' parameters and "3" in the functions, the result is 3. With "2" in the parameters and a
        ' blank or missing function entry, the result stays 2.
        If Me.ListaFunzioni.ContainsKey("NUMERODECIMALI") = True AndAlso (Me.ListaFunzioni.Item("NUMERODECIMALI") & "").Trim <> "" Then
            'SI INTERCETTA LA PRESENZA DELLA FUNZIONE NUMERO DECIMALI
            'IMPOSTA I DECIMALI DA VISUALIZZARE DOPO AVERE RECUPERATO IL VALORE DELLA FUMZIONE
            Me.NumeroDecimali = Integer.Parse(Me.ListaFunzioni.Item("NUMERODECIMALI"))
        End If
        '----------------------------------------------------------

        ' CREA L'ISTANZA DELLE FUNZIONI DI KERNEL
        Me.FunzioniProdotti = New FunzioniProdotti(Me.Login)
        ' The four helpers all receive the same login object as Utility, so they all work against
        ' the same user context.
        Me.FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Me.Login)
        Me.FunzioniAnagrafiche = New FunzioniAnagrafiche(Me.Login)
        Me.FunzioniLogistica = New FunzioniLogistica(Me.Login)

        ' DIZIONARIO DELLE PAROLE
        Me.Language = Me.Utility.GetDictionary("it", IndirizzoDictionary, "application")

    End Sub
#End Region

#Region "Stampa il report in PDF"
    '---------------------------------------------------------------------
    ' STAMPA IL REPORT IN PDF
    '---------------------------------------------------------------------
    Public Function StampaReportPDF(ByVal ChiaveOrdineProd As String) As String
        ' Created outside the Try so that the Finally block can still check its state when opening
        ' the connection or loading the order fails.
        Dim DB As New Odbc.OdbcConnection

        Try
            ' The connection string comes from the login's company database string. This one open
            ' connection is passed to every section builder, so it must stay open until Publish
            ' has run inside PDF.
            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()

            'RECUPERA LO STORICO ORDINE
            '-------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim StoricoOrdine As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DB, CInt(ChiaveOrdineProd), False, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' A key of zero or less is treated as an invalid order. Throwing here sends control to
            ' the catch below, which logs the error and returns Nothing instead of producing an
            ' empty report. CInt on the argument also throws for non-numeric text, which ends the
            ' same way.
            If StoricoOrdine.Chiave <= 0 Then
                Throw New Exception("er_OrdineProduzione")
            End If
            '-------------------------------------------------------------------------------------------------------------------------------------------------------

            Dim NomeDocumento As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GenericFile, "GENERIC", "", "", 0, "") & "ReportDistintaOrdine_" & StoricoOrdine.NumeroOrdine & ".pdf"
            ' The name joins the path returned by CreatePath for generic files with
            ' "ReportDistintaOrdine_" and the order number. For example, order number 1234 gives
            ' ReportDistintaOrdine_1234.pdf, so printing the same order again targets the same
            ' path. PDF rethrows after logging, so a failure there skips the return below and the
            ' caller gets Nothing.
            Me.PDF(DB, NomeDocumento, StoricoOrdine)

            ' Closed before returning the path. The Finally check then finds it closed and does
            ' nothing more.
            DB.Close()
            Return NomeDocumento
        Catch ex As Exception
            ' Every failure ends here, including one rethrown by PDF. It is logged with the PWNET
            ' tag and the caller receives Nothing instead of a path, so callers must test the
            ' result for Nothing.
            Me.Utility.LogRecord(ex, "PWNET")
            ' Returning Nothing here is the only failure signal this function gives; no exception
            ' leaves it.
            Return Nothing
        Finally
            ' Runs on both the success and error paths. On the error path it closes a connection
            ' left open by a failure after Open.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the whole document and publishes it to IndirizzoFile. Any exception is logged and
    ''' passed on to the caller.
    ''' </summary>
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByVal IndirizzoFile As String, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)
        ' Only failures outside the section builders reach this handler. Each builder called below
        ' catches and logs its own exceptions, so their errors never stop Publish.
        Try
            Dim NewReport As New Siberix.Report.Report
            ' One section holds the whole report. The header and footer attached to it apply to
            ' every page it spans.
            Dim Section As Siberix.Report.Section.ISection = NewReport.AddSection

            Section.PageSize = PageSizes.A4
            ' Landscape A4 gives the width needed by the wide order table, whose rows split the
            ' full width into thirteen cells.
            Section.PageOrientation = PageOrientation.Landscape

            ' Header and footer are attached to the section before any body content. The footer
            ' routine also installs the page numbering on the section.
            Me.PDF_Header(DBData, Section, OrdineProduzione)
            Me.PDF_Footer(Section, OrdineProduzione)

            ' All three tables go into this one container in call order: order summary first, then
            ' components, then packaging. Changing the order of these three calls changes the
            ' order of the printed blocks.
            Dim ContainerDati As Siberix.Report.IContainer = Section.AddContainer("ContainerDati")
            Me.PDF_Ordine(DBData, ContainerDati, OrdineProduzione)
            Me.PDF_Distinta(DBData, ContainerDati, OrdineProduzione)
            Me.PDF_Imballo(DBData, ContainerDati, OrdineProduzione)


            ' Writing the file is the last step. If anything earlier throws out of this method,
            ' this call writes no file.
            NewReport.Publish(IndirizzoFile, FileFormat.PDF)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, "PWNET")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a footer repeated on every page with the order number and the print date and time, and
    ''' sets page numbering on the section. Errors are logged under the login's user name instead of
    ''' the fixed PWNET tag, and they are not rethrown.
    ''' </summary>
    Private Sub PDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            '-------------------------------------------------------------------------
            'DEFINIAMO IL FOOTER
            '-------------------------------------------------------------------------
            Dim Footer As Siberix.Report.Section.IFooter = Section.AddFooter
            Footer.Repeat = True
            ' The footer text is placed at offset (20, -2.5) in this 15-high footer. The page
            ' numbering below uses its own vertical offset of 10.
            Footer.Height = 15
            '-------------------------------------------------------------------------
            'SCRIVIAMO NEL FOOTER
            '-------------------------------------------------------------------------
            Dim TestoFooter As Siberix.Report.Text.IText = Footer.AddText(20, -2.5)
            TestoFooter.Style = StileTesto
            TestoFooter.Alignment = Siberix.Report.TextAlignment.Left
            ' Date and time are read when the report is built, not when it is published. They are
            ' formatted as two-digit day/month/four-digit year and as 24-hour hours:minutes.
            TestoFooter.AddContent("Ditta Esempio" & " Ordine produzione n. " & OrdineProduzione.NumeroOrdine & " -  Riservato e confidenziale -  Stampa del " & Date.Now.ToString("dd/MM/yyyy") & " Ora: " & Date.Now.ToString("HH:mm"))
            '-------------------------------------------------------------------------
            'DEFINIAMO E SCRIVIAMO IL PAGE NUMBERING
            '-------------------------------------------------------------------------
            Dim PageNumbering As New Siberix.Report.Section.PageNumbering
            ' The two placeholders take the page number and the page count, so the text reads like
            ' "Pagina 2 di 5" on the second of five pages.
            PageNumbering.Template = "Pagina {0} di {1}"
            PageNumbering.Style = StileTesto
            PageNumbering.OffsetY = 10
            PageNumbering.Continue = False
            PageNumbering.SkipFirst = False

            Section.PageNumbering = PageNumbering

        Catch ex As Exception
            ' A failure here leaves the pages without a footer or numbering, but the report is
            ' still published.
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a 50-high header repeated on every page. It holds an optional logo at the top left, the
    ''' report title next to it and a company block near the right edge. Errors are logged under the
    ''' user name and not rethrown.
    ''' </summary>
    Private Sub PDF_Header(ByRef DBData As Odbc.OdbcConnection, ByRef Section As Siberix.Report.Section.ISection, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTitolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 16, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' Italic is set on the font after construction, so the title prints bold and italic at
            ' size 16.
            StileTitolo.Font.Italic = True
            Dim StileSottoTitolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 6, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            ' This size-4 style is used only for the company address block, which runs to five
            ' lines inside the 50-high header.
            Dim StilePicolo As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 4), Siberix.Graphics.Brushes.Black)
            '-------------------------------------------------------------------------
            'DEFINIAMO L'HEADER
            '-------------------------------------------------------------------------
            Dim Header As Siberix.Report.Section.IHeader = Section.AddHeader()
            Header.Repeat = True
            Header.Height = 50
            '-------------------------------------------------------------------------
            'SCRIVIAMO IL LOGO ED I TITOLI
            '-------------------------------------------------------------------------
            'AGGIUNGE IL LOGO
            Dim IndirizzoLogo As String = Me.Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GenericImage, "GENERIC", "", "", 0, "") & "LogoAzienda.png"
            ' The logo is optional. When the file is missing, the header is drawn without it and
            ' no error is raised.
            If IO.File.Exists(IndirizzoLogo) = True Then
                Dim Img As Siberix.Graphics.Image = New Siberix.Graphics.Image(IndirizzoLogo)
                ' The logo is placed at (10, 10) and forced to 63 by 35, whatever the image's own
                ' proportions, so it spans x 10 to 73.
                Dim CImg As Siberix.Report.IImage = Header.AddImage(Img, 10, 10)
                CImg.Width = New Siberix.Report.FixedWidth(63)
                CImg.Height = New Siberix.Report.FixedHeight(35)
            End If
            'AGGIUNGE IL TITOLO
            Dim Titolo As Siberix.Report.Text.IText = Header.AddText(120, 20)
            ' The title starts at x 120, clear of the logo that ends at x 73.
            Titolo.Style = StileTitolo
            Titolo.Alignment = Siberix.Report.TextAlignment.Left
            Titolo.AddContent("Ordine produzione: Distinta di prelievo ")
            'AGGIUNGE IL NOME DELLA NOSTRA AZIENDA
            Titolo = Header.AddText(700, 12)
            Titolo.Style = StileSottoTitolo
            Titolo.Alignment = Siberix.Report.TextAlignment.Left
            Titolo.AddContent("Ditta Esempio")
            Titolo = Header.AddText(700, 22)
            Titolo.Style = StilePicolo
            Titolo.Alignment = Siberix.Report.TextAlignment.Left
            ' Built as five lines joined with Environment.NewLine. Only the legal-seat label is
            ' translated, through the dictionary key htpdoc_sedelegale. When that key is absent
            ' the fixed Italian label is used instead.
            Dim DatiAzienda As String = ""
            If Me.Language.ContainsKey("htpdoc_sedelegale") Then DatiAzienda &= Me.Language.Item("htpdoc_sedelegale") Else DatiAzienda &= "Sede Legale"
            DatiAzienda &= ": Via Esempio, 1 00000 Città"
            DatiAzienda &= Environment.NewLine & "C.F. e P.IVA: 00000000000"
            DatiAzienda &= Environment.NewLine & "Tel:  +39/000/0000000"
            DatiAzienda &= Environment.NewLine & "Fax:  +39/000/0000001"
            DatiAzienda &= Environment.NewLine & "Mail: amministrazione@ditta.example"
            ' The whole five-line block goes into one text element, so its line spacing comes from
            ' the size-4 style alone.
            Titolo.AddContent(DatiAzienda)

        Catch ex As Exception
            ' A failure here, for example an image that cannot be loaded, leaves the header partly
            ' filled while the rest of the report is still built and published.
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the order summary as a two-row table whose cells alternate a label and its value. The
    ''' relative widths in each row add up to 100. Errors are logged and not rethrown, so a failed
    ''' lookup leaves the summary incomplete while the component and packaging blocks are still
    ''' added.
    ''' </summary>
    Private Sub PDF_Ordine(ByRef DBData As Odbc.OdbcConnection, ByRef Container As Siberix.Report.IContainer, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' DEFINIAMO LA TABELLA DOVE METTEREMO LE INFORMAZIONI SULL'ORDINE PRODUZIONE
            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim Table1 As Siberix.Report.Table.ITable = Container.AddTable
            ' Relative width 100 makes the table span the full container. Cell widths below are
            ' relative units that fill this width.
            Table1.Width = New Siberix.Report.RelativeWidth(100)
            Table1.Spacings.Horizontal = 15
            Table1.Spacings.Top = 10
            ' Cells draw only their top and left or right edges. This bottom border on the table
            ' closes the last row.
            Table1.Borders.Bottom = New Siberix.Report.Border(Pens.LightGray)

            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' PRIMA RIGA DELLA TABELLA
            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim Riga1 As Siberix.Report.Table.IRow = Table1.AddRow

            ' Row 1 widths are 7+7+7+7+7+28+7+30 = 100: four short label and value cells, then the
            ' product label with its 28-wide value and the production line label with its 30-wide
            ' value. Labels carry a left border and values at most a right one, so vertical lines
            ' separate label and value pairs rather than a label from its value.
            Dim Cella1_1 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_1.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_1.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_1.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_1.Paddings.Vertical = 3
            Cella1_1.Paddings.Horizontal = 3
            Dim Testo1_1 As Siberix.Report.Text.IText = Cella1_1.AddText
            Testo1_1.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_1.Style = StileTesto
            Testo1_1.AddContent("Ordinde n.")

            Dim Cella1_2 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_2.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_2.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_2.Paddings.Vertical = 3
            Cella1_2.Paddings.Horizontal = 3
            Dim Testo1_2 As Siberix.Report.Text.IText = Cella1_2.AddText
            Testo1_2.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_2.Style = StileTesto
            ' The order number goes straight into the cell with no formatting of its own.
            Testo1_2.AddContent(OrdineProduzione.NumeroOrdine)

            Dim Cella1_3 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_3.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_3.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_3.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_3.Paddings.Vertical = 3
            Cella1_3.Paddings.Horizontal = 3
            Dim Testo1_3 As Siberix.Report.Text.IText = Cella1_3.AddText
            Testo1_3.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_3.Style = StileTesto
            Testo1_3.AddContent("Data: ")

            Dim Cella1_4 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_4.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_4.Borders.Right = New Siberix.Report.Border(Pens.LightGray)
            Cella1_4.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_4.Paddings.Vertical = 3
            Cella1_4.Paddings.Horizontal = 3
            Dim Testo1_4 As Siberix.Report.Text.IText = Cella1_4.AddText
            Testo1_4.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_4.Style = StileTesto
            Testo1_4.AddContent(OrdineProduzione.DataOrdine)

            Dim Cella1_5 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_5.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_5.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_5.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_5.Paddings.Vertical = 3
            Cella1_5.Paddings.Horizontal = 3
            Dim Testo1_5 As Siberix.Report.Text.IText = Cella1_5.AddText
            Testo1_5.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_5.Style = StileTesto
            Testo1_5.AddContent("Prodotto: ")

            Dim Cella1_6 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_6.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_6.Borders.Right = New Siberix.Report.Border(Pens.LightGray)
            Cella1_6.Width = New Siberix.Report.RelativeWidth(28)
            Cella1_6.Paddings.Vertical = 3
            Cella1_6.Paddings.Horizontal = 3
            Dim Testo1_6 As Siberix.Report.Text.IText = Cella1_6.AddText
            Testo1_6.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_6.Style = StileTesto
            ' The product shows as its code, " - ", then the description held on the order record.
            ' No lookup is made here.
            Dim DescrizioneProdotto As String = OrdineProduzione.CodiceProdotto & " - " & OrdineProduzione.DescProd
            Testo1_6.AddContent(DescrizioneProdotto)

            Dim Cella1_7 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_7.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_7.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_7.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_7.Paddings.Vertical = 3
            Cella1_7.Paddings.Horizontal = 3
            Dim Testo1_7 As Siberix.Report.Text.IText = Cella1_7.AddText
            Testo1_7.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_7.Style = StileTesto
            Testo1_7.AddContent("Linea prod: ")

            Dim Cella1_8 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_8.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_8.Borders.Right = New Siberix.Report.Border(Pens.LightGray)
            Cella1_8.Width = New Siberix.Report.RelativeWidth(30)
            Cella1_8.Paddings.Vertical = 3
            Cella1_8.Paddings.Horizontal = 3
            Dim Testo1_8 As Siberix.Report.Text.IText = Cella1_8.AddText
            Testo1_8.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_8.Style = StileTesto
            ' The line's description is looked up in an_prz_linee, from CODICE to DESCRIZIONE,
            ' over the report's connection. A Nothing result prints as empty text, so the cell
            ' then shows only the code followed by " - ".
            Dim DescrizioneLinea As String = OrdineProduzione.LineaProduzione & " - " & Utility.GetCodeValue(DBData, "an_prz_linee", OrdineProduzione.LineaProduzione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            Testo1_8.AddContent(DescrizioneLinea)

            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' SECONDA RIGA DELLA TABELLA
            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Riga1 = Table1.AddRow

            ' Row 2 reuses the variables from row 1 for new cells. It has thirteen cells: twelve
            ' of width 7 plus a 16-wide empty spacer, which again totals 84 + 16 = 100.
            Cella1_1 = Riga1.AddCell()
            Cella1_1.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_1.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_1.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_1.Paddings.Vertical = 3
            Cella1_1.Paddings.Horizontal = 3
            Testo1_1 = Cella1_1.AddText
            Testo1_1.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_1.Style = StileTesto
            Testo1_1.AddContent("Magazzino")

            Cella1_2 = Riga1.AddCell()
            Cella1_2.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_2.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_2.Paddings.Vertical = 3
            Cella1_2.Paddings.Horizontal = 3
            Testo1_2 = Cella1_2.AddText
            Testo1_2.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_2.Style = StileTesto
            Testo1_2.AddContent(OrdineProduzione.Magazzino)

            Cella1_3 = Riga1.AddCell()
            Cella1_3.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_3.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_3.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_3.Paddings.Vertical = 3
            Cella1_3.Paddings.Horizontal = 3
            Testo1_3 = Cella1_3.AddText
            Testo1_3.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_3.Style = StileTesto
            Testo1_3.AddContent("Data inizio")

            Cella1_4 = Riga1.AddCell()
            Cella1_4.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_4.Borders.Right = New Siberix.Report.Border(Pens.LightGray)
            Cella1_4.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_4.Paddings.Vertical = 3
            Cella1_4.Paddings.Horizontal = 3
            Testo1_4 = Cella1_4.AddText
            Testo1_4.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_4.Style = StileTesto
            ' Start and end dates are the planned production dates of the order, added as they are
            ' without a format string.
            Testo1_4.AddContent(OrdineProduzione.DataInizioProdPrevista)

            Cella1_5 = Riga1.AddCell()
            Cella1_5.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_5.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_5.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_5.Paddings.Vertical = 3
            Cella1_5.Paddings.Horizontal = 3
            Testo1_5 = Cella1_5.AddText
            Testo1_5.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_5.Style = StileTesto
            Testo1_5.AddContent("Data fine: ")

            Cella1_6 = Riga1.AddCell()
            Cella1_6.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_6.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_6.Paddings.Vertical = 3
            Cella1_6.Paddings.Horizontal = 3
            Testo1_6 = Cella1_6.AddText
            Testo1_6.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_6.Style = StileTesto
            Testo1_6.AddContent(OrdineProduzione.DataFineProdPrevista)

            ' Spacer that separates the dates from the quantities. It gets an empty text with no
            ' content, and Testo1_7 is then reused for the next cell's label.
            Cella1_7 = Riga1.AddCell()
            Cella1_7.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_7.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_7.Width = New Siberix.Report.RelativeWidth(16)
            Cella1_7.Paddings.Vertical = 3
            Cella1_7.Paddings.Horizontal = 3
            Testo1_7 = Cella1_7.AddText()
            Testo1_7.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_7.Style = StileTesto

            Cella1_8 = Riga1.AddCell()
            Cella1_8.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_8.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_8.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_8.Paddings.Vertical = 3
            Cella1_8.Paddings.Horizontal = 3
            Testo1_7 = Cella1_8.AddText
            Testo1_7.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_7.Style = StileTesto
            Testo1_7.AddContent("Quantita")

            Dim Cella1_9 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_9.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_9.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_9.Paddings.Vertical = 3
            Cella1_9.Paddings.Horizontal = 3
            Testo1_8 = Cella1_9.AddText
            Testo1_8.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_8.Style = StileTesto
            ' The ordered quantity is added without a format string, unlike the component rows,
            ' which use N2.
            Testo1_8.AddContent(OrdineProduzione.Quantita)

            Dim Cella1_10 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_10.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_10.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_10.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_10.Paddings.Vertical = 3
            Cella1_10.Paddings.Horizontal = 3
            Dim Testo1_9 As Siberix.Report.Text.IText = Cella1_10.AddText
            Testo1_9.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_9.Style = StileTesto
            Testo1_9.AddContent("Qtà Versata")

            Dim Cella1_11 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_11.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_11.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_11.Paddings.Vertical = 3
            Cella1_11.Paddings.Horizontal = 3
            Dim Testo1_10 As Siberix.Report.Text.IText = Cella1_11.AddText
            Testo1_10.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_10.Style = StileTesto
            Testo1_10.AddContent(OrdineProduzione.QuantitaVersata)

            Dim Cella1_12 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_12.Borders.Left = New Siberix.Report.Border(Pens.LightGray)
            Cella1_12.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_12.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_12.Paddings.Vertical = 3
            Cella1_12.Paddings.Horizontal = 3
            Dim Testo1_11 As Siberix.Report.Text.IText = Cella1_12.AddText
            Testo1_11.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_11.Style = StileTesto
            Testo1_11.AddContent("Qtà Residua: ")

            Dim Cella1_13 As Siberix.Report.Table.ICell = Riga1.AddCell()
            Cella1_13.Borders.Top = New Siberix.Report.Border(Pens.LightGray)
            Cella1_13.Borders.Right = New Siberix.Report.Border(Pens.LightGray)
            Cella1_13.Width = New Siberix.Report.RelativeWidth(7)
            Cella1_13.Paddings.Vertical = 3
            Cella1_13.Paddings.Horizontal = 3
            Dim Testo1_12 As Siberix.Report.Text.IText = Cella1_13.AddText
            Testo1_12.Alignment.Horizontal = Siberix.Report.Alignment.Near
            Testo1_12.Style = StileTesto
            ' Residual = Quantita - QuantitaVersata, printed without clamping. With 100 ordered
            ' and 40 delivered it shows 60; with 120 delivered it shows -20. The component and
            ' packaging rows instead leave their residual blank when it is not positive.
            Testo1_12.AddContent(OrdineProduzione.Quantita - OrdineProduzione.QuantitaVersata)


        Catch ex As Exception
            ' Logged under the user name. The summary may stop after the last cell added before
            ' the failure.
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the component list in a one-cell outer table at full width and builds the actual list
    ''' as a nested table, which receives the header and the rows. The outer table only provides the
    ''' 10 vertical and 15 horizontal spacing around the block.
    ''' </summary>
    Private Sub PDF_Distinta(ByRef DBData As Odbc.OdbcConnection, ByRef Container As Siberix.Report.IContainer, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileDati As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)


            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' PARTE DELLA DISTINTA DI PRELIEVO 

            ' DEFINIAMO LA TABELLA DOVE METTEREMO LO SCORPORO DELLA DISTINTA
            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim Table_DistintaPrinc As Siberix.Report.Table.ITable = Container.AddTable
            ' This spacing separates the component block from the order summary above it and from
            ' the packaging block below it.
            Table_DistintaPrinc.Spacings.Vertical = 10
            Table_DistintaPrinc.Spacings.Horizontal = 15

            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' TITOLO DELLA PARTE DELLA DISTINTA
            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim Riga_Apertura As Siberix.Report.Table.IRow = Table_DistintaPrinc.AddRow
            Dim Riga_ApCella As Siberix.Report.Table.ICell = Riga_Apertura.AddCell
            Riga_ApCella.Width = New Siberix.Report.RelativeWidth(100)
            ' The inner table is the one passed to the header and body routines. Its columns are
            ' defined entirely by the cells those routines add.
            Dim Table_Distinta As Siberix.Report.Table.ITable = Riga_ApCella.AddTable()
            ' Header and body cells draw only top and left borders. These bottom and right borders
            ' on the inner table complete the grid.
            Table_Distinta.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Table_Distinta.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ' The divider is 15 high, drawn inside the table with a full black border, and carries
            ' centred text saying the list continues on the next page.
            Dim DividerTabella As Siberix.Report.Table.IDivider = Table_Distinta.Divider
            DividerTabella.Height = New Siberix.Report.FixedHeight(15)
            DividerTabella.Inner = True
            Dim CellaDivider As Siberix.Report.Table.ICell = DividerTabella.AddCell()
            CellaDivider.Borders.All = New Siberix.Report.Border(Pens.Black)
            CellaDivider.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TestoDivider As Siberix.Report.Text.IText = CellaDivider.AddText()
            TestoDivider.Style = StileDati
            TestoDivider.Alignment = TextAlignment.Center
            TestoDivider.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            ' INSERISCE LA TESTATA DELLA PRIMA TABELLA
            Me.PDF_Distinta_Header(Table_Distinta)

            ' INSERISCE IL CORPO DELLA TABELLA
            Me.PDF_Distinta_Body(DBData, Table_Distinta, OrdineProduzione)


        Catch ex As Exception
            ' Logged with the fixed PWNET tag. A failure here leaves the component block missing
            ' or partial, but the packaging block is still added after it.
            Me.Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the inner table's repeating header with one row of seven shaded column titles. The
    ''' title widths 50+8+8+10+8+8+8 = 100 must line up with the eight cells the body adds for each
    ''' component.
    ''' </summary>
    Private Sub PDF_Distinta_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try

            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim BrushTitolo As Siberix.Graphics.SolidColorBrush = New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(217, 152, 152))

            ' Repeat makes the title row appear again at the top of each page the list spans.
            TablePrincipale.Header.Repeat = True

            ' The header is a single cell holding its own one-row table, so its column widths are
            ' set separately from the body's and must be kept in step with them by hand.
            Dim CellaPrinc As Siberix.Report.Table.ICell = TablePrincipale.Header.AddCell
            Dim TableIntestazione As Siberix.Report.Table.ITable = CellaPrinc.AddTable

            Dim Riga1 As Siberix.Report.Table.IRow = TableIntestazione.AddRow
            ' Fixed 20-high row. Middle vertical alignment on each cell centres the titles in it.
            Riga1.Height = New Siberix.Report.FixedHeight(20)

            ' Adesso aggiungiamo le diverse celle nella riga
            ' metti una cella con un titolo vuoto per contenere tutti i suoi componenti
            Dim CellaFinta As Siberix.Report.Table.ICell = Riga1.AddCell
            ' Every title cell uses the same shaded brush and black top and left borders; the
            ' table's own right border closes the last one.
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(50)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TestoTitolo As Siberix.Report.Text.IText = CellaFinta.AddText
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("COMPONENTI DISTINTA ORDINE")

            ' Adesso aggiungiamo le diverse celle nella riga
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("MAGAZZINO")

            ' Adesso aggiungiamo le diverse celle nella riga
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("COEFFICIENTE")

            ' Adesso aggiungiamo le diverse celle nella riga
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            ' This 10-wide title covers two body cells: the 2-wide unit of measure and the 8-wide
            ' quantity. The quantity cell has no left border, so unit and quantity read as one
            ' column under this title.
            CellaFinta.Width = New Siberix.Report.RelativeWidth(10)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("QUANTITA'")

            ' Adesso aggiungiamo le diverse celle nella riga
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("PRELEVATA")

            ' Adesso aggiungiamo le diverse celle nella riga
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("RESIDUA")

            ' Adesso aggiungiamo le diverse celle nella riga
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("MANCANTE")


        Catch ex As Exception
            ' A failure here leaves the list without titles, but the body is still added by the
            ' caller.
            Me.Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row per component returned for the order key, each with eight cells of widths
    ''' 50+8+8+2+8+8+8+8 = 100. It looks up a description and a shortage for every row over the same
    ''' connection, so the number of queries grows with the number of components. An empty list
    ''' leaves only the header.
    ''' </summary>
    Private Sub PDF_Distinta_Body(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            '-------------------------------------------------------------------------
            'DEFINIAMO I COLORI DI SFONDO
            '-------------------------------------------------------------------------
            Dim BrushBianco As Siberix.Graphics.SolidColorBrush = New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim BrushCeleste As Siberix.Graphics.SolidColorBrush = New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.Bisque)
            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            '----------------------------
            ' RECUPERO DELLA DISTINTA
            '----------------------------
            Dim listaDistinta As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, OrdineProduzione.Chiave, "")


            ' CICLO PER OGNI ELEMENTO DELLA DISTINTA
            For Each DistintaElenco As FunzioniOrdiniProduzione.DistintaOrdine In listaDistinta

                ' Any exception inside the loop ends the whole list at that element. Rows already
                ' added stay in the report, and the error is only logged.
                Dim Riga1 As Siberix.Report.Table.IRow = Table.AddRow

                Dim Cella1_1 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_1.Width = New Siberix.Report.RelativeWidth(50)
                Cella1_1.Paddings.Vertical = 1
                Cella1_1.Paddings.Horizontal = 1
                Cella1_1.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_1.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_1 As Siberix.Report.Text.IText = Cella1_1.AddText
                Testo1_1.Style = StileTesto
                ' Component text is the code followed by its description looked up in an_prod,
                ' from CODICE to DESCRIZIONE. A Nothing description prints as empty text after " -
                ' ".
                Testo1_1.AddContent((DistintaElenco.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", DistintaElenco.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "").ToString)

                Dim Cella1_2 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_2.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_2.Paddings.Vertical = 1
                Cella1_2.Paddings.Horizontal = 1
                Cella1_2.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_2.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_2 As Siberix.Report.Text.IText = Cella1_2.AddText
                Testo1_2.Style = StileTesto
                ' The component's own warehouse code, which may differ from the order's warehouse
                ' shown in the summary.
                Testo1_2.AddContent(DistintaElenco.Magazzino)

                Dim Cella1_3 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_3.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_3.Paddings.Vertical = 1
                Cella1_3.Paddings.Horizontal = 1
                Cella1_3.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_3.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_3 As Siberix.Report.Text.IText = Cella1_3.AddText
                Testo1_3.Style = StileTesto
                Testo1_3.Alignment.Horizontal = Siberix.Report.Alignment.Far
                ' The coefficient uses four decimals (N4), so 0.25 prints with four decimal
                ' places. Quantities below use N2. Both follow the current culture's group and
                ' decimal separators.
                Testo1_3.AddContent(DistintaElenco.Coefficiente.ToString("N4"))

                Dim Cella1_4 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_4.Width = New Siberix.Report.RelativeWidth(2)
                Cella1_4.Paddings.Vertical = 1
                Cella1_4.Paddings.Horizontal = 1
                Cella1_4.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_4.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_4 As Siberix.Report.Text.IText = Cella1_4.AddText
                Testo1_4.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo1_4.Style = StileTesto
                ' This 2-wide unit cell carries the left border for the unit and quantity pair
                ' under the 10-wide QUANTITA' title.
                Testo1_4.AddContent(DistintaElenco.UnitaMisura)

                Dim Cella1_5 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_5.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_5.Paddings.Vertical = 1
                Cella1_5.Paddings.Horizontal = 1
                Cella1_5.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_5 As Siberix.Report.Text.IText = Cella1_5.AddText
                Testo1_5.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_5.Style = StileTesto
                ' No left border here, so the quantity joins the unit cell before it.
                Testo1_5.AddContent(DistintaElenco.Quantita.ToString("N2"))

                Dim Cella1_6 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_6.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_6.Paddings.Vertical = 1
                Cella1_6.Paddings.Horizontal = 1
                Cella1_6.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_6.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_6 As Siberix.Report.Text.IText = Cella1_6.AddText
                Testo1_6.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_6.Style = StileTesto
                ' A zero or negative picked quantity leaves the cell blank instead of printing
                ' 0.00.
                If DistintaElenco.QuantitaPrelevata > 0 Then
                    Testo1_6.AddContent(DistintaElenco.QuantitaPrelevata.ToString("N2"))
                End If

                Dim Cella1_7 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_7.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_7.Paddings.Vertical = 1
                Cella1_7.Paddings.Horizontal = 1
                Cella1_7.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_7.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_7 As Siberix.Report.Text.IText = Cella1_7.AddText
                Testo1_7.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_7.Style = StileTesto
                ' Residual = Quantita - QuantitaPrelevata, shown only when positive. With 10
                ' required and 4 picked it prints 6.00; with 10 required and 12 picked the cell
                ' stays blank.
                If DistintaElenco.Quantita - DistintaElenco.QuantitaPrelevata > 0 Then Testo1_7.AddContent((DistintaElenco.Quantita - DistintaElenco.QuantitaPrelevata).ToString("N2"))

                ' 4 - Mancante qtà su ordine
                '-------------------------------------
                Dim MancanteComponente As FunzioniLogistica.Mancante = FunzioniLogistica.RecuperaMancanteComponenteOrdine(DBData, TelnoVan.TelnoVan.TipoOrdine.ProdottoFinito, DistintaElenco.Chiave, FunzioniLogistica.TipoComponenteImpegno.Distinta, 0, DistintaElenco.ChiaveOrdine)

                ' The shortage fetched just above is requested for a finished-product order, with
                ' this component's key, the component-list kind and the row's own order key. Only
                ' a positive QuantitaMancanteSuOrdine is printed in this last cell.
                Dim Cella1_8 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_8.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_8.Paddings.Vertical = 1
                Cella1_8.Paddings.Horizontal = 1
                Cella1_8.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_8.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_8 As Siberix.Report.Text.IText = Cella1_8.AddText
                Testo1_8.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_8.Style = StileTesto
                If MancanteComponente.QuantitaMancanteSuOrdine > 0 Then Testo1_8.AddContent(MancanteComponente.QuantitaMancanteSuOrdine.ToString("N2"))


            Next


        Catch ex As Exception
            ' Logged with PWNET. The packaging block is still built afterwards.
            Me.Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same structure as the component block, for packaging: a full-width one-cell outer
    ''' table holding a nested table that PDF_Imballo_Header and PDF_Imballo_Body fill. It is added
    ''' to the container after the component list, so it prints below it.
    ''' </summary>
    Private Sub PDF_Imballo(ByRef DBData As Odbc.OdbcConnection, ByRef Container As Siberix.Report.IContainer, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileDati As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' PARTE DEGLI IMBALLI 

            ' DEFINIAMO LA TABELLA DOVE METTEREMO LO SCORPORO DEGLI IMBALLI NELLA DISTINTA
            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim Table_ImballiPrinc As Siberix.Report.Table.ITable = Container.AddTable
            Table_ImballiPrinc.Spacings.Vertical = 10
            Table_ImballiPrinc.Spacings.Horizontal = 15

            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' TITOLO DELLA PARTE DEGLI IMBALLI NELLA DISTINTA
            '--------------------------------------------------------------------------------------------------------------------------------------------------------------------
            Dim Riga_Apertura As Siberix.Report.Table.IRow = Table_ImballiPrinc.AddRow
            Dim Riga_ApCella As Siberix.Report.Table.ICell = Riga_Apertura.AddCell
            Riga_ApCella.Width = New Siberix.Report.RelativeWidth(100)
            ' The inner table receives the packaging header and rows. Its bottom and right borders
            ' close the grid drawn by the cells' top and left borders.
            Dim Table_Imballi As Siberix.Report.Table.ITable = Riga_ApCella.AddTable()
            Table_Imballi.Borders.Bottom = New Siberix.Report.Border(Pens.Black)
            Table_Imballi.Borders.Right = New Siberix.Report.Border(Pens.Black)

            ' Same 15-high continuation divider and text as the component list.
            Dim DividerTabella As Siberix.Report.Table.IDivider = Table_Imballi.Divider
            DividerTabella.Height = New Siberix.Report.FixedHeight(15)
            DividerTabella.Inner = True
            Dim CellaDivider As Siberix.Report.Table.ICell = DividerTabella.AddCell()
            CellaDivider.Borders.All = New Siberix.Report.Border(Pens.Black)
            CellaDivider.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TestoDivider As Siberix.Report.Text.IText = CellaDivider.AddText()
            TestoDivider.Style = StileDati
            TestoDivider.Alignment = Siberix.Report.TextAlignment.Center
            TestoDivider.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

            ' INSERISCE LA TESTATA DELLA PRIMA TABELLA
            Me.PDF_Imballo_Header(Table_Imballi)

            ' INSERISCE IL CORPO DELLA TABELLA
            Me.PDF_Imballo_Body(DBData, Table_Imballi, OrdineProduzione)


        Catch ex As Exception
            ' A failure here is logged and not rethrown. Since this is the last block, Publish
            ' still runs with whatever was built.
            Me.Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the component header's widths 50+8+8+10+8+8+8 = 100, so both blocks share one column
    ''' grid. Here the third column holds the packaging capacity, and the picked column is fed from
    ''' QuantitaUtilizzata in the body.
    ''' </summary>
    Private Sub PDF_Imballo_Header(ByRef TablePrincipale As Siberix.Report.Table.ITable)
        Try
            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim BrushTitolo As Siberix.Graphics.SolidColorBrush = New Siberix.Graphics.SolidColorBrush(New Siberix.Graphics.Color(217, 152, 152))

            ' Repeat makes the packaging titles appear again on each page the packaging list
            ' spans.
            TablePrincipale.Header.Repeat = True

            Dim CellaPrinc As Siberix.Report.Table.ICell = TablePrincipale.Header.AddCell
            Dim TableIntestazione As Siberix.Report.Table.ITable = CellaPrinc.AddTable

            Dim Riga1 As Siberix.Report.Table.IRow = TableIntestazione.AddRow
            Riga1.Height = New Siberix.Report.FixedHeight(20)

            ' Primo titolo 
            Dim CellaFinta As Siberix.Report.Table.ICell = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(50)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            Dim TestoTitolo As Siberix.Report.Text.IText = CellaFinta.AddText
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("COMPONENTI IMBALLO ORDINE")

            ' magazzino
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("MAGAZZINO")

            ' capacità
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("CAPACITA'")

            ' quantità imballi
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            ' This 10-wide title sits over the 2-wide unit cell and the 8-wide packaging quantity
            ' cell of each body row.
            CellaFinta.Width = New Siberix.Report.RelativeWidth(10)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("QUANTITA'")

            ' Adesso aggiungiamo le diverse celle nella riga
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("PRELEVATA")

            ' Adesso aggiungiamo le diverse celle nella riga
            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("RESIDUA")

            CellaFinta = Riga1.AddCell
            CellaFinta.Background.Brush = BrushTitolo
            CellaFinta.Width = New Siberix.Report.RelativeWidth(8)
            CellaFinta.Paddings.Vertical = 1
            CellaFinta.Paddings.Horizontal = 1
            CellaFinta.Borders.Top = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Borders.Left = New Siberix.Report.Border(Pens.Black)
            CellaFinta.Alignment.Vertical = Siberix.Report.Alignment.Middle
            TestoTitolo = CellaFinta.AddText
            TestoTitolo.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TestoTitolo.Style = StileTesto
            TestoTitolo.AddContent("MANCANTE")

        Catch ex As Exception
            ' A failure here leaves the packaging list without titles. Its rows are still added by
            ' the caller.
            Me.Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row per packaging line of the order. A line with a blank component code is a
    ''' packaging group, described from the group record; any other line is a single product,
    ''' described from the product record. Both branches fill exactly 50 units of width, either one
    ''' 50 cell or a blank 3 cell plus a 47 cell, so the seven cells after them line up with the
    ''' header.
    ''' </summary>
    Private Sub PDF_Imballo_Body(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Siberix.Report.Table.ITable, ByVal OrdineProduzione As FunzioniOrdiniProduzione.OrdineProduzione)
        Try
            '-------------------------------------------------------------------------
            'DEFINIAMO I COLORI DI SFONDO
            '-------------------------------------------------------------------------
            Dim BrushBianco As Siberix.Graphics.SolidColorBrush = New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.LightGray)
            Dim BrushCeleste As Siberix.Graphics.SolidColorBrush = New Siberix.Graphics.SolidColorBrush(Siberix.Graphics.Colors.Bisque)
            '-------------------------------------------------------------------------
            'DEFINIAMO LO STILE PER I DIVERSI TESTI
            '-------------------------------------------------------------------------
            Dim StileTesto As Siberix.Report.Text.Style = New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            ' Recuperare gli imballi
            '-------------------------
            Dim listaImballi As ArrayList = FunzioniOrdiniProduzione.RecuperaImballiOrdine(DBData, OrdineProduzione.Chiave, "")

            ' Ciclo per ogni imballo
            For Each ImballoElenco As FunzioniOrdiniProduzione.ImballoOrdine In listaImballi

                ' Recupero delle informazioni dell'imballo
                '-------------------------------------------
                Dim Riga1 As Siberix.Report.Table.IRow = Table.AddRow

                ' Appending "" lets a Nothing code count as blank, which selects the group branch.
                If (ImballoElenco.CodiceComponente & "").Trim = "" Then
                    ' imballo di gruppo

                    ' recupero delle informazioni sul gruppo imballo
                    Dim GruppoImballi As FunzioniAnagrafiche.GruppoImballi = FunzioniAnagrafiche.RecuperaGruppoImballi(DBData, ImballoElenco.CodiceGruppoImballi)

                    ' A group lookup that returns a blank code counts as a failure. The exception
                    ' ends the loop, so this line and all later packaging lines are not printed,
                    ' and the error is only logged below.
                    If (GruppoImballi.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGruppoImballi")

                    Dim Cella1_1 As Siberix.Report.Table.ICell = Riga1.AddCell()
                    Cella1_1.Width = New Siberix.Report.RelativeWidth(50)
                    Cella1_1.Paddings.Vertical = 1
                    Cella1_1.Paddings.Horizontal = 1
                    Cella1_1.Borders.Top = New Siberix.Report.Border(Pens.Black)
                    Cella1_1.Borders.Left = New Siberix.Report.Border(Pens.Black)
                    Dim Testo1_1 As Siberix.Report.Text.IText = Cella1_1.AddText
                    Testo1_1.Style = StileTesto
                    ' Group lines show the group code and description in a single 50-wide cell,
                    ' with no indent.
                    Testo1_1.AddContent(GruppoImballi.Codice & " - " & GruppoImballi.Descrizione)

                Else
                    ' imballo puntuale
                    Dim Prodotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoElenco.CodiceComponente, False, False)

                    ' Same rule for single products: a blank product code from the lookup stops
                    ' the remaining packaging rows.
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                    ' The empty 3-wide cell indents single products inside the 50-wide description
                    ' column, which sets them apart from group lines: 3 + 47 = 50.
                    Dim Cella1_1 As Siberix.Report.Table.ICell = Riga1.AddCell()
                    Cella1_1.Width = New Siberix.Report.RelativeWidth(3)
                    Cella1_1.Paddings.Vertical = 1
                    Cella1_1.Paddings.Horizontal = 1
                    Cella1_1.Borders.Top = New Siberix.Report.Border(Pens.Black)
                    Cella1_1.Borders.Left = New Siberix.Report.Border(Pens.Black)
                    Dim Testo1_1 As Siberix.Report.Text.IText = Cella1_1.AddText
                    Testo1_1.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Testo1_1.Style = StileTesto
                    Testo1_1.AddContent("")

                    Dim Cella1_2 As Siberix.Report.Table.ICell = Riga1.AddCell()
                    ' No left border on this cell, so the indent and the product text read as one
                    ' description cell.
                    Cella1_2.Width = New Siberix.Report.RelativeWidth(47)
                    Cella1_2.Paddings.Vertical = 1
                    Cella1_2.Paddings.Horizontal = 1
                    Cella1_2.Borders.Top = New Siberix.Report.Border(Pens.Black)
                    Dim Testo1_2 As Siberix.Report.Text.IText = Cella1_2.AddText
                    Testo1_2.Style = StileTesto
                    Testo1_2.AddContent(Prodotto.Codice & " - " & Prodotto.Descrizione & "")

                End If


                Dim Cella1_3 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_3.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_3.Paddings.Vertical = 1
                Cella1_3.Paddings.Horizontal = 1
                Cella1_3.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_3.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_3 As Siberix.Report.Text.IText = Cella1_3.AddText
                Testo1_3.Style = StileTesto
                ' The packaging line's own warehouse code.
                Testo1_3.AddContent(ImballoElenco.Magazzino)

                Dim Cella1_4 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_4.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_4.Paddings.Vertical = 1
                Cella1_4.Paddings.Horizontal = 1
                Cella1_4.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_4.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_4 As Siberix.Report.Text.IText = Cella1_4.AddText
                Testo1_4.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_4.Style = StileTesto
                ' Capacity uses four decimals like the component coefficient. Quantities use two.
                Testo1_4.AddContent(ImballoElenco.CapacitaImballo.ToString("N4"))

                Dim Cella1_5 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_5.Width = New Siberix.Report.RelativeWidth(2)
                Cella1_5.Paddings.Vertical = 1
                Cella1_5.Paddings.Horizontal = 1
                Cella1_5.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_5.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_5 As Siberix.Report.Text.IText = Cella1_5.AddText
                Testo1_5.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Testo1_5.Style = StileTesto
                ' This 2-wide unit cell starts the unit and quantity pair under the 10-wide
                ' QUANTITA' title.
                Testo1_5.AddContent(ImballoElenco.UM)

                ' No left border, so the packaging quantity joins the unit cell before it.
                Dim Cella1_6 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_6.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_6.Paddings.Vertical = 1
                Cella1_6.Paddings.Horizontal = 1
                Cella1_6.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_6 As Siberix.Report.Text.IText = Cella1_6.AddText
                Testo1_6.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_6.Style = StileTesto
                Testo1_6.AddContent(ImballoElenco.QuantitaImballi.ToString("N2"))

                Dim Cella1_7 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_7.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_7.Paddings.Vertical = 1
                Cella1_7.Paddings.Horizontal = 1
                Cella1_7.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_7.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_7 As Siberix.Report.Text.IText = Cella1_7.AddText
                Testo1_7.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_7.Style = StileTesto
                ' The used quantity is printed only when positive; otherwise the cell stays blank.
                If ImballoElenco.QuantitaUtilizzata > 0 Then
                    Testo1_7.AddContent(ImballoElenco.QuantitaUtilizzata.ToString("N2"))
                End If

                Dim Cella1_8 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_8.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_8.Paddings.Vertical = 1
                Cella1_8.Paddings.Horizontal = 1
                Cella1_8.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_8.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_8 As Siberix.Report.Text.IText = Cella1_8.AddText
                Testo1_8.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_8.Style = StileTesto
                ' Residual = QuantitaImballi - QuantitaUtilizzata, shown only when positive. With
                ' 5 packages and 2 used it prints 3.00; with 5 and 5 the cell stays blank.
                If ImballoElenco.QuantitaImballi - ImballoElenco.QuantitaUtilizzata > 0 Then Testo1_8.AddContent((ImballoElenco.QuantitaImballi - ImballoElenco.QuantitaUtilizzata).ToString("N2"))

                ' 4 - Mancante qtà su ordine
                '-------------------------------------
                Dim MancanteComponente As FunzioniLogistica.Mancante = FunzioniLogistica.RecuperaMancanteComponenteOrdine(DBData, TelnoVan.TelnoVan.TipoOrdine.ProdottoFinito, ImballoElenco.Chiave, FunzioniLogistica.TipoComponenteImpegno.Imballo, 0, ImballoElenco.ChiaveOrdine)

                ' The shortage is requested per packaging line with the packaging component kind,
                ' the line's key and its own order key. Only a positive value is printed, so a
                ' line with no shortage shows an empty last cell.
                Dim Cella1_9 As Siberix.Report.Table.ICell = Riga1.AddCell()
                Cella1_9.Width = New Siberix.Report.RelativeWidth(8)
                Cella1_9.Paddings.Vertical = 1
                Cella1_9.Paddings.Horizontal = 1
                Cella1_9.Borders.Top = New Siberix.Report.Border(Pens.Black)
                Cella1_9.Borders.Left = New Siberix.Report.Border(Pens.Black)
                Dim Testo1_9 As Siberix.Report.Text.IText = Cella1_9.AddText
                Testo1_9.Alignment.Horizontal = Siberix.Report.Alignment.Far
                Testo1_9.Style = StileTesto
                If MancanteComponente.QuantitaMancanteSuOrdine > 0 Then Testo1_9.AddContent(MancanteComponente.QuantitaMancanteSuOrdine.ToString("N2"))
            Next

        Catch ex As Exception
            ' Logged with PWNET. Packaging rows added before the failure stay in the report.
            Me.Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub

#End Region


End Class
