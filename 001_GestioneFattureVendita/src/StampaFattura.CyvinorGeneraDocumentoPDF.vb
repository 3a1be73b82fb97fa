Imports System.Data.Odbc

Partial Public Class StampaFattura

#Region "Variabili"

#End Region

#Region "Funzioni Scammionate"

    ''' <summary>
    ''' Genera il PDF della fattura
    ''' </summary>
    ''' <param name="DBData">Connessione al DB da utilizzare</param>
    ''' <param name="Report">Report in cui "inserire" il documento generato</param>
    ''' <param name="TestataFatturaVendita">Testata del documento</param>
    ''' <remarks></remarks>
    Private Sub Cyvinor_GeneraDocumentoPDF(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report, ByVal TestataFatturaVendita As PWKernel.FunzioniFattureVendita.TestataFatturaVendita)
        ' This method and the ones that build the body log their exception and rethrow it, so the
        ' caller gets the error instead of a partly built PDF. The header and footer methods only
        ' log it.
        Try
            'Vado a creare la sezione del documento
            Dim Sezione As Siberix.Report.Section.ISection = Report.AddSection
            'Vado ad impostare la dimensione del foglio e l'orientamento della pagina
            Sezione.PageSize = Siberix.Report.PageSizes.A4
            ' Page size and orientation must be set on the section before the header, the footer
            ' and the container are added to it.
            Sezione.PageOrientation = Siberix.Report.PageOrientation.Portrait

            'Richiamo la funzione che vado a impostare l'intestazione
            Cyvinor_GeneraDocumentoPDF_Header(Sezione)

            Dim FirmaNonValida As Siberix.Graphics.Image = Nothing
            Dim Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi
            'Vado a prelevare i dati dell'intestatario
            Intestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFatturaVendita.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Fatturazione, False, True, False, False, False)
            ' An empty Codice means the customer lookup found nothing. Throwing here skips the
            ' footer and the body, and the Catch below logs it and passes it on to the caller.
            If Trim(Intestatario.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            'Vado a creare il footer
            Cyvinor_GeneraDocumentoPDF_Footer(Sezione, TestataFatturaVendita, Intestatario)

            'Vado ad impostare il container nella sezione
            Dim ContainerDati As Siberix.Report.IContainer = Sezione.AddContainer("ContainerDati")

            'Vado a creare il corpo del documento
            Cyvinor_GeneraDocumentoPDF_DatiDoc(DBData, ContainerDati, TestataFatturaVendita, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Vado a creare l'header del report
    ''' </summary>
    ''' <param name="Section">Sezione in cui inserire l'header</param>
    ''' <remarks></remarks>
    Private Sub Cyvinor_GeneraDocumentoPDF_Header(ByRef Section As Siberix.Report.Section.ISection)
        Try
            'Vado ad impostare gli stili da utilizzare
            Dim StileAzienda As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim StileSede As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 7), Siberix.Graphics.Brushes.Black)

            'Vado a definire l'area di intestazione
            Dim IntestazioneDocumento As Siberix.Report.Section.IHeader = Section.AddHeader()
            ' Repeat puts the letterhead on every page, not only the first.
            IntestazioneDocumento.Repeat = True
            IntestazioneDocumento.Height = 60

            'Vado a ricostruire il percorso del file
            Dim PathHeader As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaCondivisa, "GENERIC", "", "", 0, "") & "Header.png"
            'Vado a controllare se il file esiste
            If System.IO.File.Exists(PathHeader) = True Then
                'Vado a leggere l'immagine
                Dim ImmagineHeader As New Siberix.Graphics.Image(PathHeader)
                'Vado ad inserire l'immagine
                Dim ImmagineInserita As Siberix.Report.IImage = IntestazioneDocumento.AddImage(ImmagineHeader, 0, 0)
                'Vado a impostare le dimensioni
                ImmagineInserita.Height = New Siberix.Report.FixedHeight(85)
                ' When the image file is missing, the header keeps its height but stays blank, and
                ' no error is logged.
                ImmagineInserita.Width = New Siberix.Report.FixedWidth(647)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Vado ad inserire il footer del documento
    ''' </summary>
    ''' <param name="Section">Sezione del documento</param>
    ''' <param name="TestataFattura">Testata del documento</param>
    ''' <param name="Intestatario">Anagrafica dell'intestatario del documento</param>
    ''' <remarks></remarks>
    Private Sub Cyvinor_GeneraDocumentoPDF_Footer(ByRef Section As Siberix.Report.Section.ISection, ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try

            'Vado ad impostare gli stili da utilizzare
            Dim StileFooter As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)

            'Imposto il footer del documento
            Dim FooterPDF As Siberix.Report.Section.IFooter = Section.AddFooter()
            ' Repeat puts the footer image, the notice and the page number on every page.
            FooterPDF.Repeat = True
            FooterPDF.Height = 70

            'Vado a creare un record composto da una singola cella che vado a utilizzare per inserire
            'l'immagine del footer sulla parte bassa della pagina
            Dim TableDatiAziende As Siberix.Report.Table.ITable = FooterPDF.AddTable(10, 0)
            ' The fixed width keeps the footer table and its top rule the same on every page,
            ' whatever the footer text is.
            TableDatiAziende.Width = New Siberix.Report.FixedWidth(575)
            ' The light grey top border is the line that separates the footer from the body.
            TableDatiAziende.Borders.Top = New Siberix.Report.Border(Siberix.Graphics.Pens.LightGray)
            Dim RigaInserimento As Siberix.Report.Table.IRow = TableDatiAziende.AddRow
            Dim CellaFooter As Siberix.Report.Table.ICell = RigaInserimento.AddCell()
            'Vado a ricostruire il percorso del file
            Dim PathFooter As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.CartellaCondivisa, "GENERIC", "", "", 0, "") & "Footer.png"
            'Vado a controllare se il file esiste
            If System.IO.File.Exists(PathFooter) = True Then
                'Vado a leggere l'immagine
                Dim ImmagineFooter As New Siberix.Graphics.Image(PathFooter)
                'Vado ad inserire l'immagine
                Dim ImmagineInserita As Siberix.Report.IImage = CellaFooter.AddImage(ImmagineFooter)
                'Vado a impostare le dimensioni
                ImmagineInserita.Height = New Siberix.Report.FixedHeight(85)
                ImmagineInserita.Width = New Siberix.Report.FixedWidth(647)
            End If

            ' The notice row is added only when both the nation code and the invoice date match.
            ' DataFattura is compared as a plain number, so the date test holds only if dates are
            ' stored as yyyymmdd integers. The row is added after the image row, so it prints
            ' below the footer image.
            If Intestatario.Nazione = 82 AndAlso TestataFattura.DataFattura >= 20190101 Then
                'Aggiungo la stringa delle fatture in Italia
                RigaInserimento = TableDatiAziende.AddRow()
                'Vado a richiamare la cella dove inserire le informazioni
                CellaFooter = RigaInserimento.AddCell()
                'Vado a impostare la tabella come tipo percentuale
                CellaFooter.Width = New Siberix.Report.RelativeWidth(80)

                'Inserisco il testo.
                Dim TextCopiaConforme As Siberix.Report.Text.IText = CellaFooter.AddText()
                TextCopiaConforme.Alignment.Horizontal = Siberix.Report.Alignment.Left
                TextCopiaConforme.Alignment.Vertical = Siberix.Report.Alignment.Bottom
                TextCopiaConforme.Style = StileFooter
                TextCopiaConforme.AddContent(" COPIA CONFORME NON VALIDA A FINI FISCALI ")
            End If

            'Vado a inserire in numerazione delle pagine
            Dim ImpPagina As Siberix.Report.Section.PageNumbering = New Siberix.Report.Section.PageNumbering()
            ' {0} is filled with the current page and {1} with the total page count.
            ImpPagina.Template = "Pagina {0} di {1}"
            ImpPagina.Style = StileFooter
            ImpPagina.OffsetY = 14
            ' With Continue off, this section's numbering does not carry on from earlier sections
            ' of the same report. With SkipFirst off, the first page is numbered too.
            ImpPagina.Continue = False
            ImpPagina.SkipFirst = False
            Section.PageNumbering = ImpPagina

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Vado a generare il corpo del documento.
    ''' </summary>
    ''' <param name="DBData">Connessione al DB da utilizzare.</param>
    ''' <param name="Container">Riferimento al container.</param>
    ''' <param name="TestataFatturaVendita">Testata del documento.</param>
    ''' <param name="Intestatario">Anagrafica dell'intestatario del documento.</param>
    ''' <remarks></remarks>
    Private Sub Cyvinor_GeneraDocumentoPDF_DatiDoc(ByRef DBData As OdbcConnection, ByVal Container As Siberix.Report.IContainer, ByVal TestataFatturaVendita As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Vado a creare la tabella in cui vado a inserire le informazioni dei documenti
            Dim Tabella As Siberix.Report.Table.ITable = Container.AddTable()
            'Vado a definire la larghezza della tabella
            Tabella.Width = New Siberix.Report.RelativeWidth(100)

            'Vado a impostare i paddings
            Tabella.Spacings.Top = 20
            ' These spacings keep the invoice table 20 points from the top, left and right edges
            ' of the container.
            Tabella.Spacings.Left = 20
            Tabella.Spacings.Right = 20

            'Vado a creare il contenuto della tabella
            Dim ElencoImponibili As New Hashtable
            ' The tax list starts empty and is filled while the lines are written. The tax summary
            ' is built from it afterwards, so these two calls must stay in this order.
            Cyvinor_GeneraDocumentoPDF_Dati(DBData, Tabella, TestataFatturaVendita, ElencoImponibili, Intestatario)

            'Vado a creare la tabella principale
            Cyvinor_GeneraDocumentoPDF_TabellaFooter(Tabella, DBData, TestataFatturaVendita, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Genero il corpo del documento
    ''' </summary>
    ''' <param name="DBData">Connessione al DB da utilizzare</param>
    ''' <param name="TablePrincipale">Tabella in cui inserire le informazioni</param>
    ''' <param name="TestataFatturaVendita">Testata del documento</param>
    ''' <param name="ElencoImponibili">Hashtable contenernete gli imponibili per la gestione dell'IVA</param>
    ''' <param name="Intestatario">Anagrafica dell'intestatario del documento</param>
    ''' <remarks></remarks>
    Private Sub Cyvinor_GeneraDocumentoPDF_Dati(ByRef DBData As OdbcConnection, ByVal TablePrincipale As Siberix.Report.Table.ITable, ByVal TestataFatturaVendita As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByRef ElencoImponibili As Hashtable, ByVal Intestatario As PWKernel.FunzioniElementi.AnagraficaElementi)
        Try
            'Aggiungo la divisione delle sezioni in numero di colonne in cui mi interessa dividere ogni singola riga
            Dim DefinizioneRiga As Siberix.Report.Table.IRow = TablePrincipale.AddRow()
            'Vado a definire cosa vado a inserire all'interno della prima colonna
            Dim DefinizioneColonna As Siberix.Report.Table.ICell = DefinizioneRiga.AddCell()

            'dichiaro subito i tbl che contengono intestazione e cliente
            'Vado a inserire il tbl che contiene la sezione documento
            Dim tblInterno As Siberix.Report.Table.ITable = DefinizioneColonna.AddTable()
            ' This padding adds space between the customer heading and the material above it in
            ' the cell.
            tblInterno.Paddings.Top = 15

            'invoco le funzioni che si occupano di stampare l'intestazione, cliente ecc. nel body del doc
            Cyvinor_GeneraDocumentoPDF_DatiDoc_Intestazione(DBData, tblInterno, TestataFatturaVendita, Intestatario)

            'invoco le funzioni che si occupano di stampare i dati del documento
            Cyvinor_GeneraDocumentoPDF_DatiDoc_RigheDoc(DBData, tblInterno, TestataFatturaVendita, ElencoImponibili, Intestatario)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

#End Region

End Class
