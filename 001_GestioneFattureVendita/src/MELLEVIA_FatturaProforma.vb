' Builds a proforma invoice, or a credit note when the reason's type is N, as an A4 portrait PDF
' with the Siberix report library, and returns the saved path after passing it through
' Utility.CryptData. GeneraStampa opens the company and system ODBC connections, loads the invoice
' header and its holder, loads the Italian or English label dictionary into the Language field,
' and then calls PDF. PDF adds the company header chosen by print mode, a page-number footer and
' the body. PDF_Body nests the address block and the line grid inside one cell of an outer table
' and puts the totals block below it. The line routine fills a Hashtable of taxable amounts per
' VAT code that the totals block reads afterwards, so the lines must be built first. Failures in
' the main chain reach GeneraStampa, which logs them and returns an empty string, while several
' layout helpers only log and carry on, leaving their part of the page incomplete.
Imports Siberix.Report
Imports PWKernel
Imports Siberix
Imports System.IO

''' <summary>
''' One instance keeps the login, the helper objects, the decimal settings and the customs-weight
''' table set up by its constructor. GeneraStampa can be called more than once on it. Each call
''' reloads Language, but HashTariffaPeso is never reset, so its weights keep growing from one call
''' to the next.
''' </summary>
Public Class MELLEVIA_FatturaProforma

#Region "Variabili Globali"

    ''' <summary>
    ''' Caller's settings, read only by the constructor for the NUMERODECIMALI keys. It must not be
    ''' Nothing, because ContainsKey is called on it directly.
    ''' </summary>
    Private ListaParametri As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Settings of the CICLOATTIVO group loaded in the constructor. Only
    ''' ASPETTOESTERIOREBENITABELLATO is read from them, in PDF_Body_Intestazione, to choose between
    ''' coded and free-text goods appearance.
    ''' </summary>
    Private ListaParametriPegasoWeb As Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Login supplies both connection strings, the user for log records, the company code for the
    ''' bank lookup and the print mode. It is handed to every helper built in the constructor.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Shared utility used for code-to-description lookups, parameter and dictionary loading, path
    ''' building, logging and the final CryptData on the output path.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    Private FunzioniLingue As FunzioniLingue

    ''' <summary>
    ''' Label dictionary for the current print. GeneraStampa fills it before PDF runs, and nearly
    ''' every layout method indexes it, so the PDF methods depend on GeneraStampa having set it
    ''' first.
    ''' </summary>
    Private Language As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Location handed to Utility.GetDictionary together with the language code when Language is
    ''' loaded.
    ''' </summary>
    Private IndirizzoDictionary As String

    ''' <summary>
    ''' Helpers built once in the constructor with the same Login. FunzioniFattureProforma supplies
    ''' the header, lines, notes, stored due dates and discounted prices. FunzioniElementi supplies
    ''' the holder and addresses, and FunzioniProdotti the product checks.
    ''' </summary>
    Private FunzioniFattureProforma As FunzioniFattureProforma
    Private FunzioniElementi As FunzioniElementi
    Private FunzioniProdotti As FunzioniProdotti

    ''' <summary>
    ''' Decimal places for prices, quantities and discounts, used as the digit count of an "N"
    ''' format string. With NumeroDecimaliQuantita = 3, a quantity of 4 prints as 4.000, with
    ''' separators that follow the current culture.
    ''' </summary>
    Private NumeroDecimaliValori As Integer
    Private NumeroDecimaliQuantita As Integer
    Private NumeroDecimaliSconti As Integer
    Private NumeroDecimaliTotali As Integer

    ''' <summary>
    ''' Customs tariff code mapped to the summed line weight, filled by
    ''' PDF_Body_RigheDoc_Dati_TariffaDoganale. It is created once in the constructor and nothing
    ''' clears it, so its totals last as long as the instance.
    ''' </summary>
    Private HashTariffaPeso As Hashtable

#End Region

#Region "Costruttore"

    ' Costruttore della Classe
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, _
            ByVal IndirizzoDictionaryValue As String, _
            ByVal ListaParametriValue As Generic.Dictionary(Of String, String))

        ' Login has to be stored first, because Utility and every helper below are built from it.
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)

        IndirizzoDictionary = IndirizzoDictionaryValue

        ' All four helpers share the caller's Login, so every lookup they make runs with the same
        ' user and company.
        FunzioniFattureProforma = New FunzioniFattureProforma(Login)
        FunzioniElementi = New FunzioniElementi(Login)
        FunzioniLingue = New FunzioniLingue(Login)
        FunzioniProdotti = New FunzioniProdotti(Login)

        ' Every decimal setting starts at 2 and is replaced only when its key exists and holds
        ' non-blank text. Appending "" turns a Nothing value into an empty string before Trim.
        NumeroDecimaliValori = 2

        ListaParametri = ListaParametriValue
        ListaParametriPegasoWeb = Utility.GetParameters("GestionePegasoweb", "CICLOATTIVO", True)

        If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
            ' Integer.Parse needs a plain whole number here. A value such as "2,5" or "two"
            ' throws, and the constructor fails instead of falling back to 2.
            NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
        End If

        NumeroDecimaliQuantita = 2
        ' Quantities follow the same rule: default 2, replaced by a non-blank
        ' NUMERODECIMALIQUANTITA.
        If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
            NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
        End If

        NumeroDecimaliSconti = 2
        ' NUMERODECIMALISCONTI sets the digits in each discount percentage, so a value of 3 makes
        ' a 10 discount print as 10.000%.
        If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
            NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
        End If

        ' The totals digit count is fixed at 2 and is not read from the settings.
        NumeroDecimaliTotali = 2

        ' New, empty weight table for this instance.
        HashTariffaPeso = New Hashtable

    End Sub

#End Region

#Region "Funzioni Pubbliche"

    ' Genera Fattura Proforma PDF
    Public Function GeneraStampa(ByVal ChiaveFattura As Integer) As String
        ' Both connections are created outside the Try, so the Finally can test and close them
        ' even when opening or a later step throws. DBData points at the company database and
        ' serves every invoice, line and code lookup. Dbsys points at the system database and is
        ' used only by the company header builders.
        Dim DBData As New Odbc.OdbcConnection
        Dim Dbsys As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dbsys.ConnectionString = Login.DBString
            Dbsys.Open()

            ' Recupero Testata Fattura
            Dim TestataFattura As FunzioniFattureProforma.TestataFatturaProforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(DBData, ChiaveFattura)
            ' A key of zero or less means no header was found. The thrown message is a
            ' resource-style key, which the Catch below logs before returning an empty string.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma")
            End If

            ' Recupero l'Intestatario dell'Ordine
            Dim Intestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoDiDefault, True, True, False, False, False)
            ' The holder is fetched by IntestatarioOriginale with the default address mode. A
            ' blank Codice means the lookup found nothing, and the print stops here.
            If (Intestatario.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            ' Recupero Lingua
            If Intestatario.Nazione <> 0 AndAlso Intestatario.Nazione <> 82 Then
                ' Holders whose Nazione is neither 0 nor 82 get the "en" dictionary, and 0 or 82
                ' get "it". The dictionary drives nearly every label in the document, but the
                ' credit-note title, the deposit lines, the page-number template and the
                ' continuation text are literal strings and do not follow it.
                Language = Utility.GetDictionary("en", IndirizzoDictionary, "application")
            Else
                Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            End If

            ' The file name joins the invoice number, with every "/" turned into "_" so it cannot
            ' act as a folder separator, and the raw DataFattura text. Invoice number 15/A gives
            ' FTP_15_A_, then the stored date text, then .pdf. Two prints of the same invoice
            ' therefore target the same file name.
            Dim NomeFile As String = "FTP_" & TestataFattura.NumeroFattura.Replace("/", "_") & "_" & TestataFattura.DataFattura & ".pdf"
            ' The name is appended directly to the folder returned by Utility.CreatePath for the
            ' generic path type, so that folder text has to end with a separator.
            Dim FullPath As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Generic, "GENERIC", "", "", 0, "") & NomeFile

            ' PDF fills the report before it is published. If PDF throws, Publish is skipped and
            ' this call writes no file.
            Dim Report As New Siberix.Report.Report

            ' Genero il file PDF
            PDF(DBData, Dbsys, Report, TestataFattura, Intestatario)

            ' Salvo il Report
            Report.Publish(FullPath, Siberix.Report.FileFormat.Pdf)

            ' On the success path the connections are closed before the result is built. The
            ' Finally then finds them already closed and does nothing.
            DBData.Close()
            Dbsys.Close()

            ' The caller gets the full path passed through Utility.CryptData, not the plain path.
            Return Utility.CryptData(FullPath)


        Catch Err As Exception
            ' Any exception from the steps above, including those rethrown by PDF and its body
            ' methods, is logged under the current user. It becomes an empty-string result, which
            ' is the only failure signal the caller gets.
            Utility.LogRecord(Err, Login.Utente)
            Return ""
        Finally
            ' State 0 is ConnectionState.Closed, so each connection is closed here only if it is
            ' still open. This covers failures that happen after Open succeeded.
            If DBData.State <> 0 Then
                DBData.Close()
            End If
            If Dbsys.State <> 0 Then
                Dbsys.Close()
            End If

        End Try



    End Function

#End Region

#Region "Funzioni Private"

#Region "PDF"

    ' Riempie il report
    Private Sub PDF(ByRef DBData As Odbc.OdbcConnection, ByRef Dbsys As Odbc.OdbcConnection, ByRef Report As Siberix.Report.Report, _
                    ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        ' Adds one section to the report and fills it in a fixed order: company header, page
        ' footer, then the body container. The header builders come from PWKernel.Report and use
        ' the system connection, while the body uses only the company connection. Exceptions are
        ' logged here and rethrown so GeneraStampa can return an empty string.
        Try

            ' Crea la pagina
            Dim Page As Section.ISection = Report.AddSection

            ' Settaggio Pagina A4 Verticale
            Page.PageSize = Siberix.Report.PageSizes.A4
            ' The whole document is this one A4 portrait section, and every later table is added
            ' to it.
            Page.PageOrientation = PageOrientation.Portrait

            ' A PWKernel.Report built from the same Login draws the company header. MODALITASTAMPA
            ' below picks which of its header builders runs.
            Dim oReport As New PWKernel.Report(Login)

            ' Costruisco l'intestazione della pagina
            Select Case Login.ParametriAziendali("MODALITASTAMPA")
                ' The value is read with the indexer, so the MODALITASTAMPA key must exist in
                ' ParametriAziendali. A missing key throws, and the Catch below passes it on.
                Case "MELLEVIA"
                    ' MELLEVIA and OLMOEC differ only in which builder draws the page top. Footer
                    ' and body are the same for both.
                    oReport.Mellevia_Header_V(Page, Dbsys)

                Case "OLMOEC"
                    oReport.MelleviaEC_Header_V(Page, Dbsys)

                Case Else
                    ' A print mode other than MELLEVIA or OLMOEC leaves the section with no
                    ' header, footer or body. The empty report is still published, and
                    ' GeneraStampa returns its path.
                    Exit Sub
            End Select

            ' Costruisco il footer
            PDF_Footer(Page)

            ' Crea il contenitore per i dati
            Dim Container As IContainer = Page.AddContainer("ContainerDati")

            ' Riempie il container con il contenuto
            PDF_Body(DBData, Container, TestataFattura, Intestatario)

        Catch Err As Exception
            ' The exception is logged here and again by GeneraStampa, so one failure produces two
            ' log records.
            Utility.LogRecord(Err, Login.Utente)
            Throw
        End Try
    End Sub

    ' Riempie il footer
    Private Sub PDF_Footer(ByRef Section As Section.ISection)
        ' Sets up the repeating page footer and the page-number line. Errors are logged and not
        ' rethrown, so a failure here leaves the section without page numbers while the print goes
        ' on.
        Try
            Dim DefaultStyleFooter As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

            ' Costruzione Footer
            Dim Footer As Section.IFooter = Section.AddFooter()
            ' Repeat makes the 10-unit footer appear on every page, which leaves room for the page
            ' numbers.
            Footer.Repeat = True
            Footer.Height = 10

            ' Costruzione PageNumber
            Dim oNumbering As New Section.PageNumbering()
            ' {0} is filled with the current page and {1} with the page count, giving "Pagina 2 di
            ' 5" on the second of five pages. The template is Italian whatever Language holds.
            oNumbering.Template = "Pagina {0} di {1}"
            oNumbering.Style = DefaultStyleFooter
            ' The negative offset lifts the numbers by 3 units. Continue = False and SkipFirst =
            ' False make numbering start fresh in this section and show on the first page too.
            oNumbering.OffsetY = -3
            oNumbering.Continue = False
            oNumbering.SkipFirst = False
            Section.PageNumbering = oNumbering

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ' Riempie il body
    Private Sub PDF_Body(ByRef DBData As Odbc.OdbcConnection, ByVal Container As IContainer, _
                         ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, _
                         ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        ' Creates the outer table in the data container and builds it in three steps that share
        ' one Hashtable. The address block and line grid go into the first cell of row 1, then the
        ' totals rows are appended to the outer table itself. The order matters: PDF_Body_RigheDoc
        ' fills ElencoImponibili and PDF_Body_TabellaFooter reads it, so swapping them would print
        ' an empty VAT summary and no tax in the total.
        Try

            ' Tabella Principale del Report
            Dim TablePrincipale As Table.ITable = Container.AddTable

            ' Costruzione Tabella Principale
            TablePrincipale.Width = New RelativeWidth(100)
            ' Spacings of 20 at the top, left and right and 5 at the bottom keep the outer table
            ' away from the edges of the section.
            TablePrincipale.Spacings.Top = 20
            TablePrincipale.Spacings.Right = 20
            TablePrincipale.Spacings.Left = 20
            TablePrincipale.Spacings.Bottom = 5

            ' Hashtable (Elenco Imponibili)
            Dim ElencoImponibili As New Hashtable

            ' Riga 1 Tabella Principale
            ' Cella
            Dim Row As Table.IRow = TablePrincipale.AddRow
            ' Row 1 has a single cell holding a nested table. The address block becomes that
            ' nested table's repeating header and the line grid its first row, so the address
            ' block comes back on each page the grid spans.
            Dim Cell As Table.ICell = Row.AddCell

            ' Tabella per l'intestatario
            Dim TableGenerica As Table.ITable = Cell.AddTable
            ' Zero spacing lets the nested tables sit flush, so the grey borders of the address
            ' block and the grid meet.
            TableGenerica.Spacings.All = 0

            ' Sezione Intestazione
            PDF_Body_Intestazione(DBData, TableGenerica, TestataFattura, Intestatario)

            ' Sezione RigheDoc
            PDF_Body_RigheDoc(DBData, TableGenerica, TestataFattura, ElencoImponibili, Intestatario)

            ' Sezione Footer
            PDF_Body_TabellaFooter(DBData, TablePrincipale, TestataFattura, ElencoImponibili, Intestatario)


        Catch Err As Exception
            ' Logged and rethrown, so a failure in the lines ends the whole print with an empty
            ' result.
            Utility.LogRecord(Err, Login.Utente)
            Throw
        End Try
    End Sub

    ' Riempie il body > Intestazione
    Private Sub PDF_Body_Intestazione(ByRef DBData As Odbc.OdbcConnection, ByRef TablePrincipale As Table.ITable, _
                                      ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, _
                                      ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        ' Fills the nested table's header with the document block. Title, number and date go on
        ' the left, and billing and shipping addresses on the right. Below them come four bands,
        ' each a label row over a value row: customer, reason and payment terms; carrier, delivery
        ' and shipping terms; then weights, packages, pallets, goods appearance and VAT number.
        ' Any exception is only logged, so whatever was added before it stays in the PDF, the rest
        ' of the block is missing, and the print continues.
        Try
            ' Costruzione Intestazione
            Dim DefaultStyle As New Text.Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            ' Labels use the 8 and 5 point styles and values the plain 8 point style, so each
            ' label sits smaller above its value.
            Dim DefaultStyleHeader As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim DefaultStyleData As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
            Dim DefaultStyleDataSmall As New Text.Style(New Graphics.Font("Arial", 5), Graphics.Brushes.Black)

            ' Costruisco l'header dati della Riga Documento
            Dim Header As Table.IHeader = TablePrincipale.Header()
            ' Repeat = True brings this header back at the top of the nested table on each page.
            Header.Repeat = True

            '--------------------------
            ' Inizio Header Cella Testata Fattura

            ' Header Cella
            Dim CellHeader As Table.ICell = Header.AddCell
            Dim TextHeader As Text.IText

            ' Reused for each language lookup below. It is overwritten before every read, so no
            ' value carries over from one field to the next.
            Dim DescrizioneInLingua As String = ""

            ' Recupera il tipo Causale
            Dim TipoCausale As String = Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "TIPOCAUSALE", True, Nothing, "", -1) & ""

            ' Se è nota di accredito aggiunge il testo sull'intestazione
            Dim TableGenerica As Table.ITable = CellHeader.AddTable

            ' The top band is a two-cell row: 40 % for title, number and date, and 60 % for the
            ' two addresses.
            Dim RowTestata As Table.IRow = TableGenerica.AddRow
            Dim CellaTestata As Table.ICell = RowTestata.AddCell
            CellaTestata.Width = New RelativeWidth(40)
            CellaTestata.Alignment.Vertical = Siberix.Report.Alignment.Bottom

            Dim Tabella3 As Table.ITable = CellaTestata.AddTable

            Dim RowTabella3 As Table.IRow = Tabella3.AddRow
            Dim CellaTabella3 As Table.ICell = RowTabella3.AddCell
            CellaTabella3.Width = New RelativeWidth(100)
            CellaTabella3.Paddings.Left = 3

            TextHeader = CellaTabella3.AddText

            TextHeader.Spacings.Bottom = 3
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyle
            ' A reason whose TIPOCAUSALE is "N" prints the fixed title NOTA ACCREDITO. Every other
            ' reason, including a blank or unknown one, prints the dictionary's proforma title, or
            ' the fixed Italian title when that key is absent.
            If TipoCausale = "N" Then
                TextHeader.AddContent("NOTA ACCREDITO")
            Else
                If Language.ContainsKey("jalvevio_fatturaproforma") Then
                    TextHeader.AddContent(Language("jalvevio_fatturaproforma"))
                Else
                    TextHeader.AddContent("FATTURA PROFORMA")
                End If

            End If

            ' Inserimento Numero Fattura
            RowTabella3 = Tabella3.AddRow
            ' The number and date labels share one row of two 50 % cells. The value row below uses
            ' the same split, so each value sits under its label.
            CellaTabella3 = RowTabella3.AddCell
            CellaTabella3.Paddings.Vertical = 2
            CellaTabella3.Paddings.Horizontal = 3
            CellaTabella3.Width = New RelativeWidth(50)
            CellaTabella3.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTabella3.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellaTabella3.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTabella3.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            ' Labels other than jalvevio_fatturaproforma and jalvevio_totale are read from Language
            ' without ContainsKey. Each key must exist in both the Italian and the English
            ' dictionary, or the indexer throws and the rest of this section is skipped.
            TextHeader.AddContent(Language("jalvevio_numerofattura"))

            ' Inserimento Data Fattura
            CellaTabella3 = RowTabella3.AddCell
            CellaTabella3.Paddings.Vertical = 2
            CellaTabella3.Paddings.Horizontal = 3
            CellaTabella3.Width = New RelativeWidth(50)
            CellaTabella3.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTabella3.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_datafattura"))

            ' Aggiorna i dati della Fattura
            RowTabella3 = Tabella3.AddRow
            CellaTabella3 = RowTabella3.AddCell
            CellaTabella3.Paddings.Vertical = 2
            CellaTabella3.Paddings.Horizontal = 3
            CellaTabella3.Width = New RelativeWidth(50)
            CellaTabella3.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTabella3.Borders.Right = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTabella3.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData
            TextHeader.AddContent(TestataFattura.NumeroFattura)

            CellaTabella3 = RowTabella3.AddCell
            CellaTabella3.Paddings.Vertical = 2
            CellaTabella3.Paddings.Horizontal = 3
            CellaTabella3.Width = New RelativeWidth(50)

            TextHeader = CellaTabella3.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData
            ' The stored date is expected as yyyyMMdd text and is reprinted as dd/MM/yyyy. When
            ' Utility.IsDate rejects it, a single space is printed instead so ParseExact is never
            ' reached with bad text.
            If Utility.IsDate(TestataFattura.DataFattura) Then
                TextHeader.AddContent(Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy"))
            Else
                TextHeader.AddContent(" ")
            End If

            ' Costruisco la colonna dell'Intestatario e della spedizione
            CellaTestata = RowTestata.AddCell
            ' The address column takes the remaining 60 % and holds its own table: a label row
            ' over a row with the billing and shipping text side by side.
            CellaTestata.Width = New RelativeWidth(60)

            Tabella3 = CellaTestata.AddTable

            ' Costruisco la prima parte dell'Intestatario
            RowTabella3 = Tabella3.AddRow
            CellaTabella3 = RowTabella3.AddCell
            CellaTabella3.Paddings.Vertical = 2
            CellaTabella3.Paddings.Horizontal = 3
            CellaTabella3.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTabella3.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellaTabella3.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellaTabella3.Width = New RelativeWidth(50)

            TextHeader = CellaTabella3.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_intestatario"))

            ' Costruisco la seconda parte dell'Intestatario
            CellaTabella3 = RowTabella3.AddCell
            CellaTabella3.Paddings.Vertical = 2
            CellaTabella3.Paddings.Horizontal = 3
            CellaTabella3.Width = New RelativeWidth(50)
            CellaTabella3.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellaTabella3.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTabella3.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("htpdoc_indirizzospedizione"))

            ' Popola l'Intestazione
            RowTabella3 = Tabella3.AddRow
            CellaTabella3 = RowTabella3.AddCell
            CellaTabella3.Paddings.Vertical = 2
            CellaTabella3.Paddings.Horizontal = 5
            CellaTabella3.Width = New RelativeWidth(50)
            CellaTabella3.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellaTabella3.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTabella3.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData

            ' Recupero l'indirizzo dell'Intestatario
            Dim oIntestazione As FunzioniElementi.AnagraficaIndirizzo
            If Intestatario.Indirizzi.Count > 0 Then
                ' Only the first address in the holder's list is used. With an empty list a new
                ' blank address object is used, so the lines below still build and print little
                ' more than separators such as ", ".
                oIntestazione = Intestatario.Indirizzi.Item(0)
            Else
                oIntestazione = New FunzioniElementi.AnagraficaIndirizzo
            End If

            Dim Indirizzo As String = ""
            ' The address description wins over the holder's company name when it is not empty.
            If oIntestazione.Descrizione <> "" Then
                Indirizzo = oIntestazione.Descrizione
            Else
                Indirizzo = Intestatario.RagioneSociale
            End If

            ' The block has four lines: name; street and number; postcode, town and province; and
            ' the country description looked up in an_nazioni by code. A street X with number 5
            ' gives the second line "X, 5".
            Indirizzo &= Environment.NewLine & oIntestazione.Via & ", " & oIntestazione.Civico
            Indirizzo &= Environment.NewLine & oIntestazione.CAP & " " & oIntestazione.Localita & " " & oIntestazione.Provincia
            Indirizzo &= Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", oIntestazione.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

            TextHeader.AddContent(Indirizzo)

            ' Popola la spedizione
            CellaTabella3 = RowTabella3.AddCell
            CellaTabella3.Paddings.Vertical = 2
            CellaTabella3.Paddings.Horizontal = 5
            CellaTabella3.Width = New RelativeWidth(50)
            CellaTabella3.Borders.Right = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTabella3.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData
            ' The shipping cell shows the alternative address only when IndirizzoAlternativo is
            ' non-blank and greater than zero. In every other case it repeats the billing text
            ' built above.
            If (TestataFattura.IndirizzoAlternativo & "").Trim <> "" Then
                If TestataFattura.IndirizzoAlternativo > 0 Then

                    ' The alternative address is fetched by its own key and formatted in the same
                    ' four lines. It also falls back to the holder's company name when its
                    ' description is empty.
                    Dim oIntestazioneAlternativa As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(TestataFattura.IndirizzoAlternativo)

                    Dim IndirizzoAlternativo As String = ""
                    If oIntestazioneAlternativa.Descrizione <> "" Then
                        IndirizzoAlternativo = oIntestazioneAlternativa.Descrizione
                    Else
                        IndirizzoAlternativo = Intestatario.RagioneSociale
                    End If

                    IndirizzoAlternativo &= Environment.NewLine & oIntestazioneAlternativa.Via & ", " & oIntestazioneAlternativa.Civico
                    IndirizzoAlternativo &= Environment.NewLine & oIntestazioneAlternativa.CAP & " " & oIntestazioneAlternativa.Localita & " " & oIntestazioneAlternativa.Provincia
                    IndirizzoAlternativo &= Environment.NewLine & Utility.GetCodeValue(DBData, "an_nazioni", oIntestazioneAlternativa.Nazione, "CODICE", "DESCRIZIONE", False, Nothing, "", -1) & ""

                    TextHeader.AddContent(IndirizzoAlternativo)

                Else
                    TextHeader.AddContent(Indirizzo)
                End If
            Else
                TextHeader.AddContent(Indirizzo)
            End If

            ' A second table in the same header cell holds the banded rows below. In each band the
            ' widths of the label row and the value row match, so borders line up vertically.
            TableGenerica = CellHeader.AddTable

            ' Popola le Label del Cliente
            RowTestata = TableGenerica.AddRow
            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(20)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_cliente"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(20)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_causale"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(60)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_modalitapagamento"))

            ' Popola i dati del cliente
            RowTestata = TableGenerica.AddRow
            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(20)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData
            ' The customer cell prints the holder code stored on the invoice, not a description.
            TextHeader.AddContent(TestataFattura.IntestatarioOriginale)

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(20)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData
            ' Coded fields follow one pattern. A blank code prints a space. Otherwise the
            ' description in the holder's language from CalcolaDescrizioneInLingua is preferred,
            ' and when that comes back empty the table's DESCRIZIONE is looked up by CODICE.
            If (TestataFattura.Causale & "").Trim <> "" Then
                ' Prova a recuperare la descrizione in lingua
                DescrizioneInLingua = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_causaliven", TestataFattura.Causale, Intestatario.Lingua, True) & "").Trim
                If DescrizioneInLingua <> "" Then
                    TextHeader.AddContent(DescrizioneInLingua)
                Else
                    TextHeader.AddContent(Utility.GetCodeValue(DBData, "an_causaliven", TestataFattura.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
            Else
                TextHeader.AddContent(" ")
            End If

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(60)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Right = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData

            If (TestataFattura.ModalitaPagamento & "").Trim <> "" Then
                ' Prova a recuperare la descrizione in lingua
                DescrizioneInLingua = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modpag", TestataFattura.ModalitaPagamento, Intestatario.Lingua, True) & "").Trim
                ' Payment terms use the same language-first lookup against an_modpag.
                If DescrizioneInLingua <> "" Then
                    TextHeader.AddContent(DescrizioneInLingua)
                Else
                    TextHeader.AddContent(Utility.GetCodeValue(DBData, "an_modpag", TestataFattura.ModalitaPagamento, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
            Else
                TextHeader.AddContent(" ")
            End If

            ' Popola le Label del Vettore
            RowTestata = TableGenerica.AddRow
            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(40)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_vettore"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(30)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_modalitaconsegna"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(30)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_modalitaspedizione"))

            ' Popola il Vettore
            RowTestata = TableGenerica.AddRow
            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(40)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData
            ' The carrier is looked up in an_enti, first in the holder's language, then by plain
            ' description.
            If (TestataFattura.Vettore & "").Trim <> "" Then
                ' Prova a recuperare la descrizione in lingua
                DescrizioneInLingua = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_enti", TestataFattura.Vettore, Intestatario.Lingua, True) & "").Trim
                If DescrizioneInLingua <> "" Then
                    TextHeader.AddContent(DescrizioneInLingua)
                Else
                    TextHeader.AddContent(Utility.GetCodeValue(DBData, "an_enti", TestataFattura.Vettore, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
            Else
                TextHeader.AddContent(" ")
            End If

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(30)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData
            ' Delivery terms come from an_modcons by the same two-step lookup.
            If (TestataFattura.ModalitaConsegna & "").Trim <> "" Then
                ' Prova a recuperare la descrizione in lingua
                DescrizioneInLingua = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modcons", TestataFattura.ModalitaConsegna, Intestatario.Lingua, True) & "").Trim
                If DescrizioneInLingua <> "" Then
                    TextHeader.AddContent(DescrizioneInLingua)
                Else
                    TextHeader.AddContent(Utility.GetCodeValue(DBData, "an_modcons", TestataFattura.ModalitaConsegna, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
            Else
                TextHeader.AddContent(" ")
            End If

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(30)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Right = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleData
            ' Shipping terms come from an_modsped by the same two-step lookup.
            If (TestataFattura.ModalitaSpedizione & "").Trim <> "" Then
                ' Prova a recuperare la descrizione in lingua
                DescrizioneInLingua = (FunzioniLingue.CalcolaDescrizioneInLingua(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, Intestatario.Lingua, True) & "").Trim
                If DescrizioneInLingua <> "" Then
                    TextHeader.AddContent(DescrizioneInLingua)
                Else
                    TextHeader.AddContent(Utility.GetCodeValue(DBData, "an_modsped", TestataFattura.ModalitaSpedizione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
            Else
                TextHeader.AddContent(" ")
            End If

            ' Popola le Label del Peso, del Pallet, Descrizione e P.IVA
            RowTestata = TableGenerica.AddRow
            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(9)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("report_pesonetto"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(9)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("report_pesolordo"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(6)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("mellevia_colli"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(5)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("mellevia_pallet"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(54)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("mellevia_aspettoesteriore"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(12)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Right = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            TextHeader.Style = DefaultStyleDataSmall
            TextHeader.AddContent(Language("jalvevio_partitaiva"))


            ' Popola i dati del Peso, del Pallet, Descrizione e P.IVA
            RowTestata = TableGenerica.AddRow
            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(9)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Bottom = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextHeader.Style = DefaultStyleData
            ' Sistemo il peso netto se 0=" "
            If TestataFattura.PesoNetto <> 0 Then
                ' A zero net weight leaves the cell empty. Any other value prints with two
                ' decimals and KG, so 12.5 becomes 12.50 KG.
                TextHeader.AddContent(TestataFattura.PesoNetto.ToString("N2") & " " & "KG")
            End If

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(9)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Bottom = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextHeader.Style = DefaultStyleData
            ' Gross weight follows the same rule as net weight: empty when zero, otherwise two
            ' decimals and KG.
            If TestataFattura.PesoLordo <> 0 Then
                TextHeader.AddContent(TestataFattura.PesoLordo.ToString("N2") & " " & "KG")
            End If

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(6)
            CellaTestata.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextHeader.Style = DefaultStyleData
            ' Colli is parsed with Decimal.Parse and printed with no decimals, so "3" prints 3. A
            ' blank or non-numeric value throws, and the Catch at the end skips the pallet,
            ' appearance and VAT-number cells.
            TextHeader.AddContent(Decimal.Parse(TestataFattura.Colli).ToString("N0"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(5)
            CellaTestata.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Right
            TextHeader.Style = DefaultStyleData
            ' Pallet follows the same parse-and-round rule. A failure here loses the appearance
            ' and VAT-number cells.
            TextHeader.AddContent(Decimal.Parse(TestataFattura.Pallet).ToString("N0"))

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(54)
            CellaTestata.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Left
            ' The coded-appearance setting must read True or False, in any letter case. Any other
            ' text makes Boolean.Parse throw, and the remaining header cells are lost.
            TextHeader.Style = DefaultStyleData

            ' Recupero il Parametro
            If ListaParametriPegasoWeb.ContainsKey("ASPETTOESTERIOREBENITABELLATO") AndAlso Boolean.Parse(ListaParametriPegasoWeb("ASPETTOESTERIOREBENITABELLATO")) = True Then
                ' Se la valorizzazione avviene tramite Tabella

                ' Se presente il codice Aspetto1, lo stampa, altrimenti lo tralascia
                If TestataFattura.AspettoEsterioreDeiBeni1 <> "" Then
                    ' With the coded setting on, each appearance code is shown by its an_aspbeni
                    ' description: first code, a line break, then the second code. The break is
                    ' added even when the first code is empty.
                    TextHeader.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni1, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If
                ' Va a Capo
                TextHeader.AddContent(Environment.NewLine)

                ' Inserisce sulla riga successiva il codice Aspetto2
                If (TestataFattura.AspettoEsterioreDeiBeni2 & "").Trim <> "" Then
                    TextHeader.AddContent(Utility.GetCodeValue(DBData, "an_aspbeni", TestataFattura.AspettoEsterioreDeiBeni2, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & "")
                End If

            Else
                ' Without the coded setting, the first appearance field is printed as free text
                ' and the second field is not shown.
                If (TestataFattura.AspettoEsterioreDeiBeni1 & "").Trim <> "" Then
                    TextHeader.AddContent(TestataFattura.AspettoEsterioreDeiBeni1 & "")
                Else
                    TextHeader.AddContent(" ")
                End If
            End If

            CellaTestata = RowTestata.AddCell
            CellaTestata.Paddings.Vertical = 2
            CellaTestata.Paddings.Horizontal = 3
            CellaTestata.Width = New RelativeWidth(12)
            CellaTestata.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellaTestata.Borders.Right = New Border(Graphics.Pens.LightGray)

            TextHeader = CellaTestata.AddText
            TextHeader.Alignment.Horizontal = Siberix.Report.Alignment.Center
            TextHeader.Style = DefaultStyleData
            ' PartitaIVA is printed unless its text is empty or "0", which also covers a numeric
            ' field left at zero.
            If Intestatario.PartitaIVA.ToString <> "" AndAlso Intestatario.PartitaIVA.ToString <> "0" Then
                TextHeader.AddContent(Intestatario.PartitaIVA)
            Else
                TextHeader.AddContent(" ")
            End If

        Catch Err As Exception
            ' Logged only. A missing dictionary key or a bad Colli value stops this block
            ' part-way, but the lines and totals are still built.
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ' Riempie il body > Righe Documento
    Private Sub PDF_Body_RigheDoc(ByRef DBData As Odbc.OdbcConnection, ByVal TablePrincipale As Table.ITable, _
                                  ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, _
                                  ByRef ListaImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)

        ' Adds a row with a nested table to the document table and builds the line grid in it:
        ' repeating column heading, data rows, page-break divider, then a closing row. The closing
        ' row reuses the seven widths 50, 5, 10, 10, 10, 10, 5, which total 100, and draws the
        ' bottom borders that close the column grid. Exceptions are logged and rethrown.
        Try

            ' TableGenerica
            Dim RowTable As Table.IRow
            Dim CellTable As Table.ICell

            ' Cella
            Dim Row As Table.IRow = TablePrincipale.AddRow
            Dim Cell As Table.ICell = Row.AddCell

            ' Tabella Interna Iniziale
            Dim TableGenerica As Table.ITable = Cell.AddTable
            TableGenerica.Spacings.Vertical = 3
            ' The top border joins the grid to the address block above.
            TableGenerica.Borders.Top = New Border(Graphics.Pens.LightGray)

            ' Costruzione Header
            PDF_Body_RigheDoc_Header(TableGenerica)

            ' Costruzione Dati
            PDF_Body_RigheDoc_Dati(DBData, TableGenerica, TestataFattura, ListaImponibili, Intestatario)

            ' Costruzione Divider
            PDF_Body_Divider(TableGenerica, TestataFattura)

            ' Costruzione Footer
            RowTable = TableGenerica.AddRow

            ' Colonne per allargare le Table alla pagina di dimensioni A4 
            ' oppure bisogna modificare le dimensioni delle colonne
            CellTable = RowTable.AddCell
            CellTable.Width = New RelativeWidth(50)
            CellTable.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTable.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellTable.Borders.Bottom = New Border(Graphics.Pens.LightGray)

            ' The description cell of the closing row holds a group with a stretcher whose
            ' Clearance is 100. The other six cells carry only right and bottom borders, which
            ' finish the vertical column rules.
            Dim Gruppo As IGroup = CellTable.AddGroup
            Dim Strecher As Siberix.Report.IStretcher = Gruppo.AddStretcher
            Strecher.Clearance = 100

            CellTable = RowTable.AddCell
            CellTable.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTable.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTable.Width = New RelativeWidth(5)

            CellTable = RowTable.AddCell
            CellTable.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTable.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTable.Width = New RelativeWidth(10)

            CellTable = RowTable.AddCell
            CellTable.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTable.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTable.Width = New RelativeWidth(10)

            CellTable = RowTable.AddCell
            CellTable.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellTable.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTable.Width = New RelativeWidth(10)

            CellTable = RowTable.AddCell
            CellTable.Width = New RelativeWidth(10)
            CellTable.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTable.Borders.Right = New Border(Graphics.Pens.LightGray)

            CellTable = RowTable.AddCell
            CellTable.Width = New RelativeWidth(5)
            CellTable.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellTable.Borders.Right = New Border(Graphics.Pens.LightGray)

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Throw
        End Try
    End Sub

    ' Riempie il body > Righe Documento > Header
    Private Sub PDF_Body_RigheDoc_Header(ByRef TablePrincipale As Table.ITable)
        ' Builds the grey heading row as the repeating header of the line grid, using the same
        ' seven widths as the data rows. Any column added here needs a cell of matching width in
        ' every row builder below. Failures are only logged, so a missing label leaves a partial
        ' heading while the lines are still printed.
        Try
            ' Costruzione Tabella Dati
            Dim DefaultStyleHeader As New Text.Style(New Graphics.Font("Arial", 8, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            ' RGB 242, 242, 242 gives the light grey heading background.
            Dim BrushHeader As New Graphics.SolidColorBrush(New Graphics.Color(242, 242, 242))

            ' Costruzione Header
            Dim HeaderTabella As Table.IHeader = TablePrincipale.Header()
            HeaderTabella.Repeat = True

            ' Costruisco l'header dati della Riga Documento
            Dim CellHead As Table.ICell = HeaderTabella.AddCell()

            Dim TableGenerica As Table.ITable = CellHead.AddTable

            ' The heading sits in a nested table with zero spacing, so its cells align with the
            ' data rows added directly to the grid.
            TableGenerica.Spacings.All = 0

            Dim RowTabella As Table.IRow = TableGenerica.AddRow
            Dim Cella As Table.ICell = RowTabella.AddCell
            Dim Text As Text.IText

            ' Descrizione
            Cella.Background.Brush = BrushHeader
            Cella.Width = New RelativeWidth(50)
            Cella.Borders.Right = New Border(Graphics.Pens.LightGray)
            Cella.Borders.Left = New Border(Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Costruzione Descrizione
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = DefaultStyleHeader
            Text.AddContent(Language("jalvevio_articolo"))


            ' Um
            Cella = RowTabella.AddCell
            Cella.Background.Brush = BrushHeader

            Cella.Borders.Right = New Border(Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            Cella.Width = New RelativeWidth(5)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Costruzione Descrizione
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = DefaultStyleHeader
            ' The unit heading is the literal "um" and does not come from Language.
            Text.AddContent("um")

            ' Quantità Ordine
            Cella = RowTabella.AddCell
            Cella.Background.Brush = BrushHeader

            Cella.Borders.Right = New Border(Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Costruzione Descrizione
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = DefaultStyleHeader
            Text.AddContent(Language("jalvevio_quantordine"))


            ' Prezzo
            Cella = RowTabella.AddCell
            Cella.Background.Brush = BrushHeader

            Cella.Borders.Right = New Border(Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Costruzione Descrizione
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = DefaultStyleHeader
            Text.AddContent(Language("jalvevio_prezzo"))

            ' Sconti 1+2+3
            Cella = RowTabella.AddCell
            Cella.Background.Brush = BrushHeader

            Cella.Borders.Right = New Border(Graphics.Pens.LightGray)
            Cella.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Costruzione Descrizione
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = DefaultStyleHeader
            Text.AddContent(Language("jalvevio_sconti"))


            ' Importo
            Cella = RowTabella.AddCell
            Cella.Background.Brush = BrushHeader

            Cella.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            Cella.Borders.Right = New Border(Graphics.Pens.LightGray)
            Cella.Width = New RelativeWidth(10)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Costruzione Descrizione
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = DefaultStyleHeader
            Text.AddContent(Language("jalvevio_importonetto"))


            ' Iva
            Cella = RowTabella.AddCell
            Cella.Background.Brush = BrushHeader

            Cella.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            Cella.Borders.Right = New Border(Graphics.Pens.LightGray)
            Cella.Width = New RelativeWidth(5)
            Cella.Paddings.Vertical = 3
            Cella.Paddings.Horizontal = 3
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            ' Costruzione Descrizione
            Text = Cella.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = DefaultStyleHeader
            Text.AddContent(Language("jalvevio_iva"))

            ' Repeat is set a second time after the cells are added. The first assignment has
            ' already made it True.
            HeaderTabella.Repeat = True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ' Riempie il body > Righe Documento > Dati 
    Private Sub PDF_Body_RigheDoc_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, _
                                       ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, _
                                       ByRef ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)
        ' Writes the grid's data rows in this order: header notes, invoice lines with their notes
        ' and customs rows, footer notes, deposits already paid, then the VAT exemption
        ' declaration. While printing the lines it sums taxable amounts per VAT code into
        ' ElencoImponibili, which PDF_Body_TabellaFooter later turns into the VAT summary and
        ' total tax. Every row added here has seven cells of widths 50, 5, 10, 10, 10, 10, 5,
        ' matching the heading. Errors are logged and rethrown.
        Try
            ' Recupera gli stili
            Dim NormalText As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

            ' Costruzione Fatture
            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            ' QUI VANNO AGGIUNTE LE EVENTUALI RIGHE NOTE
            Dim ListaNote As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, TestataFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Matrice, 1)

            ' The notes are fetched once and scanned twice. This pass prints notes whose POSIZIONE
            ' field is exactly TESTATA and whose FATTURA field is the text "true". The pass after
            ' the lines prints FONDO notes, and notes with other positions, or with "True" in
            ' another letter case, are not printed.
            For Each oNotaTestata As FunzioniCommenti.Nota In ListaNote
                If (oNotaTestata.CampiCodice("POSIZIONE") & "").Trim = "TESTATA" AndAlso (oNotaTestata.CampiCodice("FATTURA") & "").Trim = "true" Then
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New RelativeWidth(50)
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = NormalText
                    ' The note text goes in the description column, and the six cells after it
                    ' stay empty but keep the grid borders.
                    Text.AddContent(oNotaTestata.Nota)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Width = New RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(10)
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)


                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(5)
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)

                End If
            Next

            Dim ListaRighe As ArrayList = FunzioniFattureProforma.RecuperaRigheFatturaProforma(DBData, TestataFattura.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, "")

            ' Each line adds one grid row, then its notes flagged for the invoice, then a customs
            ' row when one applies. Lines print in the order the fetch returns them.
            For Each oRigaFattura As FunzioniFattureProforma.RigaFatturaProforma In ListaRighe

                ' QUI VANNO AGGIUNTE LE EVENTUALI RIGHE NOTE
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = NormalText
                ' ARTICOLO and COMMENTO rows show code and description joined by " - ", and NOTA,
                ' TITOLO and CORPO rows show only the description. Any other type leaves the
                ' description cell empty.
                Select Case oRigaFattura.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.ARTICOLO, TelnoVan.TelnoVan.TipoRigaCicloAttivo.COMMENTO
                        Text.AddContent(oRigaFattura.Prodotto & " - " & oRigaFattura.DescrizioneProdotto)

                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.NOTA, TelnoVan.TelnoVan.TipoRigaCicloAttivo.TITOLO, TelnoVan.TelnoVan.TipoRigaCicloAttivo.CORPO
                        Text.AddContent(oRigaFattura.DescrizioneProdotto)

                End Select


                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' Unit and quantity are printed only for ARTICOLO and CORPO rows. The quantity
                ' uses NumeroDecimaliQuantita digits, so 4 with 2 digits prints 4.00.
                If oRigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ARTICOLO OrElse oRigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CORPO Then
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                    Text.Style = NormalText
                    Text.AddContent(oRigaFattura.UnitaMisura)
                End If

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                If oRigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ARTICOLO OrElse oRigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CORPO Then
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = NormalText
                    Text.AddContent(oRigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita))
                End If

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle
                ' Every type except TITOLO shows its list price with NumeroDecimaliValori digits.
                ' The discounts cell below is filled for every type.
                If oRigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TITOLO Then
                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = NormalText
                    Text.AddContent(oRigaFattura.Prezzo.ToString("N" & NumeroDecimaliValori))
                End If

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = NormalText

                ' The discounts print as one comma-joined string, and a zero discount is left
                ' out. Sconto1 = 10 and Sconto3 = 5 give "10.00%,5.00%". A row with only
                ' Sconto2 = 5 gives "5.00%". The "N" format uses the current culture, so the
                ' decimal separator follows the server culture.
                Dim Sconti As String = ""
                If oRigaFattura.Sconto1 <> 0 Then
                    Sconti &= oRigaFattura.Sconto1.ToString("N" & NumeroDecimaliSconti) & "%"
                End If

                If oRigaFattura.Sconto2 <> 0 Then
                    Sconti &= If(Sconti = "", "", ",") & oRigaFattura.Sconto2.ToString("N" & NumeroDecimaliSconti) & "%"
                End If

                If oRigaFattura.Sconto3 <> 0 Then
                    Sconti &= If(Sconti = "", "", ",") & oRigaFattura.Sconto3.ToString("N" & NumeroDecimaliSconti) & "%"
                End If


                ' A row with all three discounts at zero gets an empty discounts cell.
                Text.AddContent(Sconti)

                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(10)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = NormalText
                If oRigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TITOLO Then
                    ' The amount column multiplies the discounted price by the quantity for
                    ' every row type except TITOLO. The taxable amounts further down follow
                    ' the same rule, so the printed line amounts and the VAT summary agree.
                    ' Each call to
                    ' CalcolaPrezzoScontatoRigaFatturaProforma is a separate lookup by row
                    ' key.
                    Text.AddContent((FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, oRigaFattura.Chiave) * oRigaFattura.Quantita).ToString("N"))
                End If

                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(5)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = NormalText

                ' Aggiornamento Campi gestiti dalla chiave
                Dim Esenzione As String = ""
                ' The VAT column shows the ESENZIONE text from an_assogiva for the line's code
                ' when there is one, and the code itself otherwise. A blank code is not looked up.
                If (oRigaFattura.CodiceIva & "").Trim <> "" Then
                    Esenzione = Utility.GetCodeValue(DBData, "an_assogiva", oRigaFattura.CodiceIva, "CODICE", "ESENZIONE", True, Nothing, "", -1)
                End If

                If (Esenzione & "").ToString.Trim <> "" Then
                    Text.AddContent(Esenzione)
                Else
                    Text.AddContent(oRigaFattura.CodiceIva)
                End If

                ' Carica Imponibili Iva
                If ElencoImponibili.ContainsKey(oRigaFattura.CodiceIva) Then
                    ' Totals are keyed by the raw CodiceIva, so codes that differ only in spacing
                    ' or letter case make separate summary rows.
                    Dim NuovoImponibile As Decimal = ElencoImponibili.Item(oRigaFattura.CodiceIva)
                    ' Every row type except TITOLO adds discounted price × quantity to the
                    ' taxable amount, as in the amount column. A TITOLO row with a VAT code
                    ' adds its discounted price once. Example: an ARTICOLO or NOTA row at
                    ' 12.50 with quantity 4 adds 50.00 to its code.
                    If oRigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TITOLO Then
                        NuovoImponibile += (FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, oRigaFattura.Chiave) * oRigaFattura.Quantita)
                    Else
                        NuovoImponibile += FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, oRigaFattura.Chiave)
                    End If

                    ' Two ARTICOLO rows on code A, discounted 10 × quantity 2 and 5 × quantity 3,
                    ' leave A at 20 + 15 = 35.
                    ElencoImponibili(oRigaFattura.CodiceIva) = NuovoImponibile
                Else
                    ' A line whose CodiceIva is an empty string is printed but adds nothing to any
                    ' VAT total.
                    If oRigaFattura.CodiceIva <> "" Then
                        Dim NuovoImponibile As Decimal = 0
                        If oRigaFattura.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.TITOLO Then
                            NuovoImponibile = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, oRigaFattura.Chiave) * oRigaFattura.Quantita
                        Else
                            NuovoImponibile = FunzioniFattureProforma.CalcolaPrezzoScontatoRigaFatturaProforma(DBData, oRigaFattura.Chiave)
                        End If

                        ' Add creates the entry for the first line on a code. A TITOLO row on code
                        ' B with discounted price 30 starts B at 30, whatever its quantity.
                        ElencoImponibili.Add(oRigaFattura.CodiceIva, NuovoImponibile)
                    End If
                End If

                ' Stampo le note dettagliate
                PDF_Body_RigheDoc_Dati_RigaDettagliata(Table, oRigaFattura)

                ' Rilevazione righe Tariffe Doganali
                If oRigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ARTICOLO AndAlso Intestatario.Nazione <> 82 Then
                    ' Recupera il dato del Prodotto
                    If (FunzioniProdotti.PrelevaProdotto(DBData, oRigaFattura.Prodotto, False, False).Codice & "").Trim = "" Then
                        ' A line item whose product code is not found throws here. The Catch
                        ' at the end of this sub logs it and passes it on, so the print fails
                        ' and no PDF with only the rows read so far is published.
                        Throw New Exception("er_Prodotto")
                    End If

                    ' Customs rows are added only for ARTICOLO lines whose holder's Nazione is not
                    ' 82, and only after the product code has been confirmed to exist. The row
                    ' appears only if the line has a tariff code, and it comes after that line's
                    ' printed notes.
                    PDF_Body_RigheDoc_Dati_TariffaDoganale(Table, oRigaFattura)

                End If

            Next

            ' Second pass over the same note list, for FONDO notes, which are printed after all
            ' lines and before the deposits.
            For Each oNotaTestata As FunzioniCommenti.Nota In ListaNote
                If (oNotaTestata.CampiCodice("POSIZIONE") & "").Trim = "FONDO" AndAlso (oNotaTestata.CampiCodice("FATTURA") & "").Trim = "true" Then
                    Row = Table.AddRow
                    Cell = Row.AddCell
                    Cell.Width = New RelativeWidth(50)
                    Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Paddings.Horizontal = 3
                    Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                    Text = Cell.AddText()
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = NormalText
                    Text.AddContent(oNotaTestata.Nota)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Width = New RelativeWidth(5)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Paddings.Vertical = 3
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(10)

                    Cell = Row.AddCell
                    Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                    Cell.Paddings.Vertical = 3
                    Cell.Width = New RelativeWidth(5)

                End If
            Next

            ' Qua aggiungere le righe "Già pagato con acconto in data __/__/____   _.___,__"
            Dim sql As String = "SELECT * FROM dt_fatven_acco WHERE CHIAVEFATTURA = " & TestataFattura.Chiave
            ' The invoice key is an Integer, so it is joined into the SQL text as a number.
            ' Each deposit row must have DATA in yyyyMMdd form and a numeric VALORE. An
            ' unparsable row throws, and the print fails.
            Dim Comando As New Odbc.OdbcCommand(sql, DBData)
            Dim Adattatore As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Comando)
            Dim DatiDt_fatven_acco As New DataTable
            ' The deposits are read into a DataTable through a data adapter. An invoice with no
            ' deposits adds no rows.
            Adattatore.Fill(DatiDt_fatven_acco)

            For Each Rigaa In DatiDt_fatven_acco.Rows
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = NormalText
                ' Each deposit prints as fixed Italian text, with the date turned from yyyyMMdd
                ' into dd/MM/yyyy and the value in "N" format. A VALORE of 250 prints as 250.00,
                ' with the default two decimals of the current culture.
                Text.AddContent("Già pagato con acconto in data " & Date.ParseExact(Rigaa("DATA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "  " & Decimal.Parse(Rigaa("VALORE")).ToString("N"))

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(5)
            Next

            ' Dichiarazione di Esenzione
            Row = Table.AddRow
            Dim MioEsenzione As New FunzioniElementi.DichiarazioneEsenzione
            Dim oEsenzione As New FunzioniElementi(Login)

            ' Genera Esenzione
            If TestataFattura.EsenzioneIVA > 0 Then
                ' A declaration is fetched only when EsenzioneIVA is above zero. Its row is
                ' printed only when the fetched object's Codice is above zero.
                MioEsenzione = oEsenzione.PrelevaDichiarazioneEsenzione(DBData, TestataFattura.EsenzioneIVA)
            ElseIf TestataFattura.EsenzioneIVA = -1 Then
            End If

            ' The declaration note goes in the description column with the other six cells empty.
            ' It comes after an empty row that is always added just above this check.
            If MioEsenzione.Codice > 0 Then
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText()
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = NormalText
                Text.AddContent(MioEsenzione.Nota)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(10)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(5)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
            End If


        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Throw
        End Try
    End Sub

    ' Riempie il body > Righe Documento > Dati > Tariffe Doganali
    Private Sub PDF_Body_RigheDoc_Dati_TariffaDoganale(ByRef Table As Table.ITable, ByVal RigaFattura As FunzioniFattureProforma.RigaFatturaProforma)
        ' Adds an indented row "customs tariff: " followed by the code under the line, and adds
        ' the line's Peso to HashTariffaPeso for that tariff. A line with a blank tariff adds
        ' nothing. Failures are only logged.
        Try
            ' Recupera Tariffa Doganale
            If (RigaFattura.TariffaDoganale & "").Trim <> "" Then

                ' Recupera gli stili
                Dim NormalText As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

                ' Costruzione Fatture
                Dim Row As Table.IRow
                Dim Cell As Table.ICell
                Dim Text As Text.IText

                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Top = 10
                Cell.Paddings.Right = 3
                Cell.Paddings.Left = 10
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = NormalText
                ' The label is fixed English text whatever Language holds.
                Text.AddContent("customs tariff: " & RigaFattura.TariffaDoganale)

                ' Carica il valore sulla Hashtable
                If HashTariffaPeso.ContainsKey(RigaFattura.TariffaDoganale) Then
                    ' An existing total is read back through Decimal.Parse and increased. Two
                    ' lines on tariff T weighing 1.5 and 2 leave T at 3.5.
                    Dim NuovoPeso As Decimal = Decimal.Parse(HashTariffaPeso.Item(RigaFattura.TariffaDoganale))
                    NuovoPeso += RigaFattura.Peso

                    HashTariffaPeso(RigaFattura.TariffaDoganale) = NuovoPeso
                Else
                    ' The first line on a tariff stores its Peso directly as the starting total.
                    HashTariffaPeso.Add(RigaFattura.TariffaDoganale, RigaFattura.Peso)
                End If

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)


                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)


            End If

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ' Aggiunge le Righe Dettagliate
    Private Sub PDF_Body_RigheDoc_Dati_RigaDettagliata(ByRef Table As Table.ITable, ByVal RigaFattura As FunzioniFattureProforma.RigaFatturaProforma)
        ' Prints each note of a line whose RIPORTASUFATTURA field is the text "true" as a small
        ' italic, indented row under that line, and skips the other notes. Failures are only
        ' logged, so a bad note loses only the notes after it.
        Try
            ' Recupera gli stili
            Dim SmallText As New Text.Style(New Graphics.Font("Arial", 7, Graphics.FontStyle.Italic), Graphics.Brushes.Black)

            ' Costruzione Fatture
            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            For Each Nota As FunzioniCommenti.Nota In RigaFattura.ListaNote

                If (Nota.CampiCodice("RIPORTASUFATTURA") & "").Trim <> "true" Then Continue For

                ' Stampo le note
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 2
                Cell.Paddings.Right = 3
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = SmallText
                ' AddRichContent is used here, unlike the plain AddContent of the header notes, so
                ' the note text is handed to the library as rich text.
                Text.AddRichContent(Nota.Nota)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 2
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)


                Cell = Row.AddCell
                Cell.Paddings.Vertical = 2
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 2
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 2
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 2
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 2
                Cell.Width = New RelativeWidth(5)
            Next

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ' Riempie il body > Righe Documento > Dati > Esplodi Distinte
    Private Sub PDF_Body_RigheDoc_Dati_EsplodiDistinta(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, ByVal RigaFattura As FunzioniFattureProforma.RigaFatturaProforma)
        ' Lists the components of a line's product under a "compostoda" heading row, fetched by
        ' product, invoice date and holder with level 1. Each component row shows code and
        ' description, unit, and coefficient × line quantity with two decimals, so a coefficient
        ' of 2.5 on a quantity of 4 prints 10.00. With no components nothing is added. Failures
        ' are only logged.
        Try
            ' Recupera gli stili
            Dim SmallText As New Text.Style(New Graphics.Font("Arial", 7, Graphics.FontStyle.Italic), Graphics.Brushes.Black)

            ' Costruzione Fatture
            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Text As Text.IText

            ' Recupera la Distinta
            Dim myDistinte As New FunzioniDistintaBase(Login)
            Dim ListaFigli As ArrayList = myDistinte.RecuperaFigli(DBData, RigaFattura.Prodotto, RigaFattura.DataFattura, RigaFattura.CodiceIntestatario, 1, False)
            If ListaFigli.Count > 0 Then
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Right = 3
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = SmallText
                Text.AddContent(Language("compostoda"))

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)


                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(5)

            End If

            For Each Figlio As FunzioniDistintaBase.DistintaBase In ListaFigli
                Dim myProdotto As String = ""

                ' Recupera la descrizione del prodotto
                Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Figlio.Codice, True, True)

                ' The component's description and unit both come from PrelevaProdotto on the
                ' component code.
                myProdotto = Prodotto.Descrizione

                ' Stampo le note
                Row = Table.AddRow
                Cell = Row.AddCell
                Cell.Width = New RelativeWidth(50)
                Cell.Borders.Left = New Border(Graphics.Pens.LightGray)
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Right = 3
                Cell.Paddings.Left = 8
                Cell.Alignment.Vertical = Siberix.Report.Alignment.Middle

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                Text.Style = SmallText
                Text.AddContent(Figlio.Codice.ToString & " - " & myProdotto)


                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(5)

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = SmallText
                Text.AddContent(Prodotto.UnitaMisura)


                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Paddings.Horizontal = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Text = Cell.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = SmallText
                Text.AddContent((Figlio.Coefficiente * RigaFattura.Quantita).ToString("N2"))

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Paddings.Vertical = 3
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(10)

                Cell = Row.AddCell
                Cell.Borders.Right = New Border(Graphics.Pens.LightGray)
                Cell.Paddings.Vertical = 3
                Cell.Width = New RelativeWidth(5)

            Next

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ' Riempie il body > Righe Documento > Divider
    Private Sub PDF_Body_Divider(ByRef TablePrincipale As Table.ITable, ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma)
        ' Sets the line grid's divider: a fixed 20-unit row with a top rule and centred Italian
        ' text saying the list continues on the next page. Inner is set to True. Failures are only
        ' logged.
        Try
            Dim DefaultStyle As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)

            Dim Divider As Table.IDivider = TablePrincipale.Divider()
            Divider.Height = New FixedHeight(20)
            Divider.Inner = True

            Dim Cell As Table.ICell = Divider.AddCell

            Dim TableGenerica As Table.ITable = Cell.AddTable
            TableGenerica.Spacings.All = 0
            TableGenerica.Paddings.All = 0

            Dim Row As Table.IRow = TableGenerica.AddRow
            Dim Cella As Table.ICell = Row.AddCell

            Cella.Borders.Top = New Border(Graphics.Pens.LightGray)
            Cella.Alignment.Vertical = Siberix.Report.Alignment.Middle

            Dim TestoDivider = Cella.AddText
            TestoDivider.Style = DefaultStyle
            TestoDivider.Alignment = Siberix.Report.TextAlignment.Center
            TestoDivider.AddContent("--------------- CONTINUA ALLA PROSSIMA PAGINA ---------------")

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ' Riempie il body > Footer Totali
    Private Sub PDF_Body_TabellaFooter(ByRef DBData As Odbc.OdbcConnection, ByRef Table As Table.ITable, _
                                       ByVal TestataFattura As FunzioniFattureProforma.TestataFatturaProforma, _
                                       ByVal ElencoImponibili As Hashtable, ByVal Intestatario As FunzioniElementi.AnagraficaElementi)

        ' Appends two rows to the document table under the line grid. The first, 40 units high,
        ' holds the VAT summary (45 %), the due dates (30 %) and the total (10 % label, 15 %
        ' value). The second holds the bank details. TotaleImpostaIva is summed in the VAT part
        ' and then used by both the computed due dates and the printed total, so that part must
        ' run first. Failures are only logged, leaving whatever cells were added.
        Try

            Dim DefaultStyleHeader As New Text.Style(New Graphics.Font("Arial", 9, Graphics.FontStyle.Bold), Graphics.Brushes.Black)
            Dim DefaultStyleData As New Text.Style(New Graphics.Font("Arial", 8), Graphics.Brushes.Black)
            Dim DefaultStyleTotal As New Text.Style(New Graphics.Font("Arial", 6), Graphics.Brushes.Black)

            Dim RowFooter As Table.IRow
            Dim CellFooter As Table.ICell
            Dim Row As Table.IRow
            Dim Cell As Table.ICell
            Dim Content As Table.ITable
            Dim Text As Text.IText

            ' Costruzione Footer

            RowFooter = Table.AddRow
            RowFooter.Height = New FixedHeight(40)

            CellFooter = RowFooter.AddCell
            CellFooter.Width = New RelativeWidth(45)
            CellFooter.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellFooter.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellFooter.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFooter.Paddings.Vertical = 1
            CellFooter.Paddings.Horizontal = 1
            CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

            Content = CellFooter.AddTable()

            Row = Content.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(50)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = DefaultStyleTotal

            ' The VAT heading reuses the jalvevio_iva label in upper case.
            Text.AddContent(Language("jalvevio_iva").ToUpper)

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(25)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = DefaultStyleTotal
            Text.AddContent(Language("jalvevio_imponibile"))

            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(25)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
            Text.Style = DefaultStyleTotal
            Text.AddContent(Language("jalvevio_imposta"))

            Dim TotaleImpostaIva As Decimal = 0

            'Riepilogo iva
            If Not ElencoImponibili Is Nothing Then

                ' Hashtable enumeration does not follow the order in which codes were added, so
                ' the summary rows can appear in any order.
                Dim MyEnumerator As IDictionaryEnumerator = ElencoImponibili.GetEnumerator()

                While (MyEnumerator.MoveNext())
                    Row = Content.AddRow()
                    Cell = Row.AddCell()
                    Cell.Paddings.Vertical = 1
                    Cell.Paddings.Horizontal = 1
                    Cell.Width = New RelativeWidth(60)

                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                    Text.Style = DefaultStyleData

                    ' When the code has a DESCRIZIONEAGGIUNTIVA, the row is rich text: code, that
                    ' extra text, a line break, then DESCRIZIONE. Otherwise it is plain code and
                    ' DESCRIZIONE, or a space for an empty key.
                    Dim DescrizioneEsenzione As String = (Utility.GetCodeValue(DBData, "an_assogiva", MyEnumerator.Key.ToString, "CODICE", "DESCRIZIONEAGGIUNTIVA", True, Nothing, "", -1) & "")
                    If (DescrizioneEsenzione & "").Trim <> "" Then
                        Text.AddRichContent(MyEnumerator.Key.ToString & " - " & DescrizioneEsenzione & "<br>" & Utility.GetCodeValue(DBData, "an_assogiva", MyEnumerator.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                    Else
                        If MyEnumerator.Key.ToString <> "" Then
                            Text.AddContent(MyEnumerator.Key.ToString & " - " & Utility.GetCodeValue(DBData, "an_assogiva", MyEnumerator.Key, "CODICE", "DESCRIZIONE", True, Nothing, "", -1).ToString)
                        Else
                            Text.AddContent(" ")
                        End If
                    End If

                    Dim AssImponibile As Decimal = MyEnumerator.Value
                    ' The rate comes from ALIQUOTA for the same code and is assigned to a Decimal.
                    Dim AliquotaIva As Decimal = Utility.GetCodeValue(DBData, "an_assogiva", MyEnumerator.Key, "CODICE", "ALIQUOTA", True, Nothing, "", -1)
                    ' Tax per code is taxable / 100 × rate, rounded to two places with halves away
                    ' from zero. 10.25 at 10 gives 1.025, which rounds to 1.03, and 50.00 at 22
                    ' gives 11.00. The rounded values are summed, so the total tax is the sum of
                    ' per-code taxes.
                    Dim Imposta As Decimal = Math.Round(((AssImponibile / 100) * AliquotaIva), 2, MidpointRounding.AwayFromZero)

                    ' Aggiorna il Totale
                    TotaleImpostaIva += Imposta

                    Cell = Row.AddCell()
                    Cell.Paddings.Vertical = 1
                    Cell.Paddings.Horizontal = 1
                    Cell.Width = New RelativeWidth(20)

                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = DefaultStyleData
                    Text.AddContent(AssImponibile.ToString("N"))

                    Cell = Row.AddCell()
                    Cell.Paddings.Vertical = 1
                    Cell.Paddings.Horizontal = 1
                    Cell.Width = New RelativeWidth(20)

                    Text = Cell.AddText
                    Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                    Text.Style = DefaultStyleData
                    Text.AddContent(Imposta.ToString("N"))

                End While

            End If

            ' The due-dates cell is 30 % wide and holds its own table: a label row, then up to
            ' three rows of two 50 % cells.
            CellFooter = RowFooter.AddCell
            CellFooter.Width = New RelativeWidth(30)
            CellFooter.Borders.Top = New Border(Graphics.Pens.LightGray)
            CellFooter.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellFooter.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFooter.Paddings.Vertical = 1
            CellFooter.Paddings.Horizontal = 1
            CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

            ' Cella delle scadenze
            Dim DivScadenze As Table.ITable = CellFooter.AddTable()

            Row = DivScadenze.AddRow()
            Cell = Row.AddCell()
            Cell.Paddings.Vertical = 1
            Cell.Paddings.Horizontal = 1
            Cell.Width = New RelativeWidth(100)

            Text = Cell.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = DefaultStyleTotal
            Text.AddContent(Language("jalvevio_scadenze"))

            ' Mi Recupero le scadenze !!!!!
            Dim ScadenzeModalitaPagamento As New FunzioniModalitaPagamento(Login)

            Dim Personalizzato As Integer = 1

            ' Due dates are filled only for an invoice with a positive key. Otherwise the cell
            ' shows just its label.
            If TestataFattura.Chiave > 0 Then
                Dim sql As String = "SELECT SUM(VALORE) FROM dt_fatven_acco WHERE CHIAVEFATTURA='" & TestataFattura.Chiave & "'"
                Dim Comando As New Odbc.OdbcCommand(sql, DBData)
                Dim TotaleImporti As Object = Comando.ExecuteScalar

                Dim ControvaloreEuro As Decimal = 0
                ' SUM over no deposit rows returns NULL, which arrives as DBNull and leaves
                ' ControvaloreEuro at 0.
                If TotaleImporti Is DBNull.Value = False Then
                    ControvaloreEuro = TotaleImporti
                End If

                ' Stored due dates take precedence. The payment-term calculation below is used
                ' only when none are stored.
                Dim myScadenze As ArrayList = FunzioniFattureProforma.RecuperaListaScadenzeFatturaProforma(DBData, TestataFattura.Chiave)

                ' Determina quante scadenze devono essere aggiunte
                If Not myScadenze Is Nothing AndAlso myScadenze.Count > 0 Then
                    ' MELLEVIA-MODIFICA: STAMPA SU PIU' RIGHE DELLE SCADENZE
                    Dim oScadenzaFat As FunzioniFattureProforma.ScadenzaFatturaProforma

                    ' Up to six due dates print in two columns over three rows: row 1 holds the
                    ' 1st and 4th, row 2 the 2nd and 5th, row 3 the 3rd and 6th. With four dates,
                    ' row 1 shows the 1st and 4th, and rows 2 and 3 show the 2nd and 3rd beside a
                    ' blank cell. A seventh or later date is not printed.
                    If myScadenze.Count >= 1 Then
                        ' Carica le Righe
                        Row = DivScadenze.AddRow

                        ' Aggiungi la prima scadenza dalla Fattura
                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New RelativeWidth(50)

                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = DefaultStyleData
                        oScadenzaFat = myScadenze(0)
                        ' Stored dates print as dd/MM/yyyy followed by the amount in "N" format.
                        ' The date text must be yyyyMMdd, or ParseExact throws and the rest of the
                        ' footer is lost.
                        Text.AddContent(Date.ParseExact(oScadenzaFat.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & oScadenzaFat.Importo.ToString("N"))

                        If myScadenze.Count >= 4 Then
                            ' Aggiungi la quarta scadenza dalla Fattura
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData
                            oScadenzaFat = myScadenze(3)
                            Text.AddContent(Date.ParseExact(oScadenzaFat.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & oScadenzaFat.Importo.ToString("N"))
                        Else
                            ' Aggiungi le restanti scadenze vuote
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData

                            Text.AddContent(" ")
                        End If
                    End If

                    ' The second row exists only when there are at least two dates, so one date
                    ' gives one row.
                    If myScadenze.Count >= 2 Then
                        ' Aggiungi la scadenza 2
                        Row = DivScadenze.AddRow

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New RelativeWidth(50)

                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = DefaultStyleData
                        oScadenzaFat = myScadenze(1)
                        Text.AddContent(Date.ParseExact(oScadenzaFat.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & oScadenzaFat.Importo.ToString("N"))

                        If myScadenze.Count >= 5 Then
                            ' Aggiungi la quinta scadenza dalla Fattura
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData
                            oScadenzaFat = myScadenze(4)
                            Text.AddContent(Date.ParseExact(oScadenzaFat.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & oScadenzaFat.Importo.ToString("N"))
                        Else
                            ' Aggiungi le restanti scadenze vuote
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData

                            Text.AddContent(" ")
                        End If
                    End If

                    If myScadenze.Count >= 3 Then
                        ' Aggiungi la scadenza 3
                        Row = DivScadenze.AddRow

                        Cell = Row.AddCell()
                        Cell.Paddings.Vertical = 1
                        Cell.Paddings.Horizontal = 1
                        Cell.Width = New RelativeWidth(50)

                        Text = Cell.AddText
                        Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                        Text.Style = DefaultStyleData
                        oScadenzaFat = myScadenze(2)
                        Text.AddContent(Date.ParseExact(oScadenzaFat.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & oScadenzaFat.Importo.ToString("N"))

                        If myScadenze.Count >= 6 Then
                            ' Aggiungi la sesta scadenza dalla Fattura
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData
                            oScadenzaFat = myScadenze(5)
                            Text.AddContent(Date.ParseExact(oScadenzaFat.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & oScadenzaFat.Importo.ToString("N"))
                        Else
                            ' Aggiungi le restanti scadenze vuote
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData

                            Text.AddContent(" ")
                        End If
                    End If

                Else
                    ' Computed dates start from the invoice date and payment terms. The amount
                    ' passed is Totale minus deposits, so Totale 1000 with 200 paid passes 800,
                    ' and the tax total and the holder's financial attributes are passed as
                    ' separate arguments.
                    Dim ListaScadenzeCalcolate As ArrayList = ScadenzeModalitaPagamento.CalcoloScadenze(TestataFattura.DataFattura, TestataFattura.ModalitaPagamento, TestataFattura.Totale - ControvaloreEuro, TotaleImpostaIva, Intestatario.AttributiFinanziari, 0, 0)

                    If Not ListaScadenzeCalcolate Is Nothing AndAlso ListaScadenzeCalcolate.Count > 0 Then
                        ' MELLEVIA-MODIFICA: STAMPA SU PIU' RIGHE DELLE SCADENZE
                        Dim oScadenzaEX As FunzioniModalitaPagamento.Scadenza

                        If ListaScadenzeCalcolate.Count >= 1 Then
                            ' Carica le Righe
                            Row = DivScadenze.AddRow

                            ' Aggiungi la prima scadenza
                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData
                            oScadenzaEX = ListaScadenzeCalcolate(0)
                            ' A computed date's amount is its instalment plus its VAT share. The
                            ' same three-row, two-column layout as for stored dates applies.
                            Text.AddContent(Date.ParseExact(oScadenzaEX.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (oScadenzaEX.ValoreRata + oScadenzaEX.ValoreIva).ToString("N"))

                            If ListaScadenzeCalcolate.Count >= 4 Then
                                ' Aggiungi la quarta scadenza
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New RelativeWidth(50)

                                Text = Cell.AddText
                                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Text.Style = DefaultStyleData
                                oScadenzaEX = ListaScadenzeCalcolate(3)
                                Text.AddContent(Date.ParseExact(oScadenzaEX.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (oScadenzaEX.ValoreRata + oScadenzaEX.ValoreIva).ToString("N"))
                            Else
                                ' Aggiungi le restanti scadenze vuote
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New RelativeWidth(50)

                                Text = Cell.AddText
                                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Text.Style = DefaultStyleData

                                Text.AddContent(" ")
                            End If
                        End If

                        If ListaScadenzeCalcolate.Count >= 2 Then
                            ' Aggiungi la scadenza 2
                            Row = DivScadenze.AddRow

                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData
                            oScadenzaEX = ListaScadenzeCalcolate(1)
                            Text.AddContent(Date.ParseExact(oScadenzaEX.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (oScadenzaEX.ValoreRata + oScadenzaEX.ValoreIva).ToString("N"))

                            If ListaScadenzeCalcolate.Count >= 5 Then
                                ' Aggiungi la quinta scadenza
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New RelativeWidth(50)

                                Text = Cell.AddText
                                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Text.Style = DefaultStyleData
                                oScadenzaEX = ListaScadenzeCalcolate(4)
                                Text.AddContent(Date.ParseExact(oScadenzaEX.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (oScadenzaEX.ValoreRata + oScadenzaEX.ValoreIva).ToString("N"))
                            Else
                                ' Aggiungi le restanti scadenze vuote
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New RelativeWidth(50)

                                Text = Cell.AddText
                                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Text.Style = DefaultStyleData

                                Text.AddContent(" ")
                            End If
                        End If

                        If ListaScadenzeCalcolate.Count >= 3 Then
                            ' Aggiungi la scadenza 3
                            Row = DivScadenze.AddRow

                            Cell = Row.AddCell()
                            Cell.Paddings.Vertical = 1
                            Cell.Paddings.Horizontal = 1
                            Cell.Width = New RelativeWidth(50)

                            Text = Cell.AddText
                            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                            Text.Style = DefaultStyleData
                            oScadenzaEX = ListaScadenzeCalcolate(2)
                            Text.AddContent(Date.ParseExact(oScadenzaEX.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (oScadenzaEX.ValoreRata + oScadenzaEX.ValoreIva).ToString("N"))

                            If ListaScadenzeCalcolate.Count >= 6 Then
                                ' Aggiungi la sesta scadenza
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New RelativeWidth(50)

                                Text = Cell.AddText
                                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Text.Style = DefaultStyleData
                                oScadenzaEX = ListaScadenzeCalcolate(5)
                                Text.AddContent(Date.ParseExact(oScadenzaEX.DataScadenza, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy") & "   " & (oScadenzaEX.ValoreRata + oScadenzaEX.ValoreIva).ToString("N"))
                            Else
                                ' Aggiungi le restanti scadenze vuote
                                Cell = Row.AddCell()
                                Cell.Paddings.Vertical = 1
                                Cell.Paddings.Horizontal = 1
                                Cell.Width = New RelativeWidth(50)

                                Text = Cell.AddText
                                Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
                                Text.Style = DefaultStyleData

                                Text.AddContent(" ")
                            End If
                        End If

                    End If

                End If

            End If

            ' Ultima Cella

            If TestataFattura.Chiave > 0 Then
                ' The total takes two cells, a right-aligned label at 10 % and the value at 15 %.
                CellFooter = RowFooter.AddCell
                CellFooter.Width = New RelativeWidth(10)
                CellFooter.Borders.Top = New Border(Graphics.Pens.LightGray)
                CellFooter.Borders.Left = New Border(Graphics.Pens.LightGray)
                CellFooter.Borders.Bottom = New Border(Graphics.Pens.LightGray)
                CellFooter.Paddings.Vertical = 3
                CellFooter.Paddings.Horizontal = 3
                CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = CellFooter.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = DefaultStyleHeader
                ' With no jalvevio_totale key the key name itself is printed, so the document
                ' still has a label.
                If Language.ContainsKey("jalvevio_totale") Then
                    Text.AddContent(Language("jalvevio_totale"))
                Else
                    Text.AddContent("jalvevio_totale")
                End If

                Text.AddContent(": ")

                CellFooter = RowFooter.AddCell
                CellFooter.Width = New RelativeWidth(15)
                CellFooter.Borders.Top = New Border(Graphics.Pens.LightGray)
                CellFooter.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellFooter.Borders.Bottom = New Border(Graphics.Pens.LightGray)
                CellFooter.Paddings.Vertical = 3
                CellFooter.Paddings.Horizontal = 3
                CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = CellFooter.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = DefaultStyleData
                ' The total is Totale plus the rounded tax sum, shown with two decimals after the
                ' currency code. Totale 800 with tax 176 prints as the currency code followed by
                ' 976.00, and deposits are not deducted here.
                Text.AddContent(TestataFattura.Valuta & " " & Decimal.Parse(TestataFattura.Totale + TotaleImpostaIva).ToString("N2"))
            Else
                ' Without a positive key, the label and value cells are still added, each holding
                ' a space, so the row keeps its four cells.
                CellFooter = RowFooter.AddCell
                CellFooter.Width = New RelativeWidth(10)
                CellFooter.Borders.Top = New Border(Graphics.Pens.LightGray)
                CellFooter.Borders.Left = New Border(Graphics.Pens.LightGray)
                CellFooter.Borders.Bottom = New Border(Graphics.Pens.LightGray)
                CellFooter.Paddings.Vertical = 3
                CellFooter.Paddings.Horizontal = 3
                CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = CellFooter.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Right
                Text.Style = DefaultStyleHeader
                Text.AddContent(" ")

                CellFooter = RowFooter.AddCell
                CellFooter.Width = New RelativeWidth(15)
                CellFooter.Borders.Top = New Border(Graphics.Pens.LightGray)
                CellFooter.Borders.Right = New Border(Graphics.Pens.LightGray)
                CellFooter.Borders.Bottom = New Border(Graphics.Pens.LightGray)
                CellFooter.Paddings.Vertical = 3
                CellFooter.Paddings.Horizontal = 3
                CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

                Text = CellFooter.AddText
                Text.Alignment.Horizontal = Siberix.Report.Alignment.Center
                Text.Style = DefaultStyleData
                Text.AddContent(" ")
            End If

            ' The second footer row spans the full width and holds the bank details.
            RowFooter = Table.AddRow
            CellFooter = RowFooter.AddCell
            CellFooter.Width = New RelativeWidth(100)
            CellFooter.Borders.Left = New Border(Graphics.Pens.LightGray)
            CellFooter.Borders.Right = New Border(Graphics.Pens.LightGray)
            CellFooter.Borders.Bottom = New Border(Graphics.Pens.LightGray)
            CellFooter.Paddings.Vertical = 3
            CellFooter.Paddings.Horizontal = 3
            CellFooter.Alignment.Vertical = Siberix.Report.Alignment.Top

            Text = CellFooter.AddText
            Text.Alignment.Horizontal = Siberix.Report.Alignment.Left
            Text.Style = DefaultStyleData

            If (TestataFattura.BancaAppoggio & "").Trim <> "" Then
                Dim FiltriAnbank As New Collections.Specialized.StringCollection
                ' Bank data are read from an_aziende_bank in the system database through
                ' Login.DBString, not DBData. The filter limits them to the logged-in company, so
                ' the same bank code of another company is not matched.
                FiltriAnbank.Add("CODICEAZIENDA='" & Login.Azienda & "'")
                Text.AddContent(Environment.NewLine)
                ' IBAN, bank description and BIC are three separate lookups on the same bank code,
                ' printed on one line after a line break.
                Text.AddContent("IBAN : " & Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "IBAN", False, FiltriAnbank, "") & "")
                Text.AddContent("               BANCA: " & Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "DESCRIZIONE", False, FiltriAnbank, "") & "")
                Text.AddContent("               BIC-SWIFT: " & Utility.GetCodeValue(Login.DBString, "an_aziende_bank", TestataFattura.BancaAppoggio, "CODICEBANCA", "BIC", False, FiltriAnbank, "") & "")
            Else
                ' Without a bank on the invoice, a fixed line of text is printed in its place.
                Text.AddContent(Environment.NewLine & "IBAN : IT00A0000000000000000000000         BANCA : BANCA ESEMPIO SPA Sede di Esempio                     BIC-SWIFT: XXXXITXXXXX")
            End If

        Catch Err As Exception
            ' Logged only. An exception in the VAT, due-date or bank part leaves the totals block
            ' incomplete, but the PDF is still published.
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

#End Region

#End Region

End Class
